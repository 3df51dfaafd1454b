Imports System.Runtime.InteropServices

''' <remarks>Not meant for use by any CreateObject to that reason with ComVisible(False)</remarks>
<ComVisible(False)>
Public Class FenraTraFunctionSet

  ''' <summary>
  ''' Initializes a new instance of the <see cref="FenraTraFunctionSet"/> class.
  ''' </summary>
  ''' <param name="definition">The definition used for a set of FenraTra-functions</param>
  Public Sub New(ByVal definition As String)
    ' Each "|"-separated part is parsed as one function, so "Add,1,2|Neg,5" yields two functions.
    For Each func As String In Me.SecureSplit(definition, "|")
      Dim myfunc As New FenraTraFunction(func)
      Me.MyFunctionList.Add(myfunc)
    Next
  End Sub

  ''' <summary>
  ''' Field initializers run before the constructor body, so the list already exists when New adds
  ''' to it despite being declared below.
  ''' </summary>
  Dim MyFunctionList As New ArrayList


  ''' <summary>
  ''' Gets the count of functions within the set
  ''' </summary>
  ''' <returns>The count of functions</returns>
  Public Function GetFunctionCount() As Integer
    Return Me.MyFunctionList.Count
  End Function

  ''' <summary>
  ''' Gets a function at a specific index
  ''' </summary>
  ''' <param name="index">The index starting with zero</param>
  ''' <returns>The function</returns>
  Public Function GetFunction(ByVal index As Integer) As FenraTraFunction
    Return CType(Me.MyFunctionList(index), FenraTraFunction)
  End Function

  ''' <summary>
  ''' Checks whether one of the functions has an exception
  ''' </summary>
  ''' <returns>true if one of the functions has an exception</returns>
  Public Function HasExceptions() As Boolean
    ' Starts as False, so an empty set reports no exceptions.
    Dim hasException As Boolean
    For Each myfunc As FenraTraFunction In Me.MyFunctionList
      If myfunc.HasException Then
        hasException = True
      End If
    Next
    Return hasException
  End Function

  ''' <summary>
  ''' Splits a string into components, with respect to escape character \\ and \,
  ''' </summary>
  ''' <param name="s">The string to split</param>
  ''' <param name="c">The char array containing delimiting characters</param>
  ''' <returns>List containing the substrings</returns>
  Private Function SecureSplit(ByVal s As String, ByVal c As Char()) As ArrayList
    Dim col As New ArrayList()
    Dim collector As String = ""
    For Each item As String In s.Split(c, StringSplitOptions.None)
      ' An odd count of trailing backslashes means the delimiter was escaped. A piece ending in
      ' "\\" is a real split point, and "\\" pairs stay in place for the function's own split to
      ' unescape.
      If item.EndsWith("\") And ((item.Length - item.TrimEnd("\"c).Length) Mod 2) <> 0 Then
        collector &= item.Substring(0, item.Length - 1) + New String(c)
      Else
        col.Add(collector & item)
        collector = ""
      End If
    Next
    Return col
  End Function

End Class
