Imports System.Runtime.InteropServices

''' <remarks>Not meant for use by any CreateObject to that reason with ComVisible(False)</remarks>
<ComVisible(False)>
Public Class FenraTraFunction

  ''' <summary>
  ''' ParameterList holds the parameters already unescaped, without the function name.
  ''' </summary>
  Private FunctionName As String
  Private ParameterList As List(Of String)
  Private DefinitionText As String
  Private ResultText As String
  Private FunctionException As Exception

  ''' <summary>
  ''' Initializes a new instance of the <see cref="FenraTraFunction"/> class.
  ''' </summary>
  ''' <param name="definition">The definition used for a FenraTra-function</param>
  Public Sub New(ByVal definition As String)
    ' The first split item is the function name and the rest are parameters. "Add,1,2\,5" gives
    ' name "Add" and parameters "1" and "2,5". An empty definition gives name "" and no
    ' parameters, while Nothing throws.
    Me.ParameterList = SecureSplit(definition, ",")
    Me.FunctionName = ParameterList(0)
    Me.ParameterList.RemoveAt(0)
    Me.DefinitionText = definition
  End Sub

  ''' <summary>
  ''' Checks whether the parameter count conforms to the fixed parameter count
  ''' </summary>
  ''' <param name="count">The fixed parameter count</param>
  ''' <returns>true if the expected parameter count is equel to the provided definition</returns>
  ''' <exception cref="ArgumentException">Will be thrown if a different number of parameters is provided</exception>
  Public Function CheckParameterCount(ByVal count As Integer) As Boolean
    ' A fixed count is a range with equal bounds, which selects the shorter message.
    Return CheckParameterCount(count, count)
  End Function
  ''' <summary>
  ''' Checks whether the parameter count conforms to a parameter count range
  ''' </summary>
  ''' <param name="minCount">The minimum parameter count</param>
  ''' <param name="maxCount">The maximum parameter count</param>
  ''' <returns>true if the expected parameter count is equel to the provided definition</returns>
  ''' <exception cref="ArgumentException">Will be thrown if a number of parameters is provided which is out of the expected range</exception>
  Public Function CheckParameterCount(ByVal minCount As Integer, ByVal maxCount As Integer) As Boolean
    ' Returns True or throws; it never returns False.
    Dim cnt As Integer = Me.ParameterList.Count
    Dim msg As String = ""
    If cnt < minCount Or cnt > maxCount Then
      If minCount = maxCount Then
        msg = String.Format("Function '{0}' expects {1} parameter(s), but {2} have been used.", _
                            Me.FunctionName, minCount, cnt)
      Else
        msg = String.Format("Function '{0}' expects a minimum of {1} parameter(s) up to {2} parameter(s), but {3} have been used.", _
                            Me.FunctionName, minCount, maxCount, cnt)
      End If
      Throw New ArgumentException(msg)
    End If
    Return True
  End Function

  ''' <summary>
  ''' Gets the name of the FenraTra-function
  ''' </summary>
  ''' <returns>The name</returns>
  Public Function GetName() As String
    Return Me.FunctionName
  End Function

  ''' <summary>
  ''' Gets a specific parameter of a FenraTra-function
  ''' </summary>
  ''' <param name="index">The index of the parameter beginning with zero</param>
  ''' <returns>The parameter</returns>
  Public Function GetParameter(ByVal index As Integer) As String
    Return Me.ParameterList(index)
  End Function
  ''' <summary>
  ''' Gets a specific parameter of a FenraTra-function as a double (IEEE 754)
  ''' </summary>
  ''' <param name="index">The index of the parameter beginning with zero</param>
  ''' <returns>The parameter as double</returns>
  ''' <exception cref="InvalidCastException">Will be thrown if the parameter cannot be converted to double</exception>
  Public Function GetParameterAsDouble(ByVal index As Integer) As Double
    ' CDbl parses with the current culture, so "1.5" and "1,5" depend on the machine settings. A
    ' bad index throws ArgumentOutOfRangeException.
    Return CDbl(Me.ParameterList(index))
  End Function

  Public Function GetParameterAsInteger(ByVal index As Integer) As Integer
    ' CInt rounds halves to even: "2.5" gives 2 and "3.5" gives 4.
    Return CInt(Me.ParameterList(index))
  End Function

  ''' <summary>
  ''' Gets the count of the parameters for the FenraTra-function
  ''' </summary>
  ''' <returns>The count of parameters</returns>
  Public Function GetParameterCount() As Integer
    Return Me.ParameterList.Count
  End Function

  ''' <summary>
  ''' Sets the string representation of the result
  ''' </summary>
  ''' <param name="text">The result</param>
  Public Sub SetResult(ByVal text As String)
    Me.ResultText = text
  End Sub
  ''' <summary>
  ''' Gets the string representation of the result
  ''' </summary>
  ''' <returns>The result</returns>
  Public Function GetResult() As String
    Return Me.ResultText
  End Function

  ''' <summary>
  ''' Returns a string representation of the FenraTra-function
  ''' </summary>
  Public Overrides Function ToString() As String
    Dim text As String
    If Me.GetParameterCount > 0 Then
      Me.DefinitionText.Remove(0, Me.FunctionName.Length + 1).Replace("\\", "\").Replace("\,", ",")
      ' Name Add, parameters 1 and 2 and result 3 give "Add ('1', '2'): 3".
      text = String.Format("{0} ({1}): {2}", _
                          Me.FunctionName, _
                          "'" & String.Join("', '", Me.ParameterList.ToArray()) & "'", _
                          Me.ResultText)
    Else
      text = String.Format("{0}: {1}", _
                          Me.FunctionName, _
                          Me.ResultText)
    End If

    If Me.HasException() Then
      ' Exception.ToString includes the stack trace, so the text can span several lines.
      text = String.Format("{0} [{1}]", text, Me.FunctionException.ToString())
    End If

    Return text
  End Function

  ''' <summary>
  ''' Sets an exception which has occured for this function
  ''' </summary>
  ''' <param name="e">The exeption occured</param>
  Public Sub SetException(ByVal e As Exception)
    Me.FunctionException = e
  End Sub
  ''' <summary>
  ''' Checks whether the function has an exception
  ''' </summary>
  ''' <returns>True if the function has an excaption</returns>
  Public Function HasException() As Boolean
    If Me.FunctionException Is Nothing Then
      Return False
    Else
      Return True
    End If
  End Function

  ''' <summary>
  ''' Splits a string into components, with respect to escape character \\ and \,
  ''' </summary>
  ''' <param name="s">The string to split</param>
  ''' <param name="c">The char array containing delimiting characters</param>
  ''' <returns>List containing the substrings</returns>
  Private Function SecureSplit(ByVal s As String, ByVal c As Char()) As List(Of String)
    Dim col As New List(Of String)()
    Dim collector As String = ""
    For Each item As String In s.Split(c, StringSplitOptions.None)
      ' An odd count of trailing backslashes means the delimiter was escaped. One backslash is
      ' dropped, the delimiter restored, and the piece joined with the next one. "a\\" ends in an
      ' even count, so it is a real split point.
      If item.EndsWith("\") And ((item.Length - item.TrimEnd("\"c).Length) Mod 2) <> 0 Then
        collector &= item.Substring(0, item.Length - 1) + New String(c)
      Else
        ' An odd backslash count inside a piece is recorded rather than thrown, so construction
        ' completes and callers must check HasException. "a\b" triggers it.
        If ((item.Length - item.Replace("\", "").Length) Mod 2) <> 0 Then
          Me.SetException(New ArgumentException("There is a single backslash inside the parameter (use '\\' instead od '\')!"))
        End If
        col.Add((collector & item).Replace("\\", "\"))
        collector = ""
      End If
    Next
    Return col
  End Function

End Class
