' Applies a caller-supplied chain of named string conversions to one input string and exposes the
' same helpers as a COM-visible class. InvokeConvert parses a function string into a
' FenraTraFunctionSet and passes each function, in order, to the private Convert dispatcher. Each
' successful result becomes the input of the next step. The shared InputCulture and OutputCulture
' fields are reset at the start of every call, and a SetLanguages step changes them only for the
' steps after it, so step order matters. A failing step stores its exception on its function
' object and the chain carries on.
#Region "Option(s)"
Option Explicit On
Option Strict On
#End Region

#Region "Import(s)"
Imports System.Globalization
Imports System.Net
Imports System.Text.RegularExpressions
#End Region

#Region "Namespace(s)"
#End Region

#Region "Using"
#End Region

#Region "Class(es)"
''' <summary>
''' The three constants below supply the COM class, interface and events identifiers; changing them
''' gives registered COM clients a different identity.
''' </summary>
<ComClass(CXPlmFormatUtilities.ClassId, CXPlmFormatUtilities.InterfaceId, CXPlmFormatUtilities.EventsId)>
Public Class CXPlmFormatUtilities
#Region "Constructor(s)"
	Public Sub New()
	End Sub
#End Region

#Region "[Const][ant](s)"
	Public Const ClassId As String = "049B08A5-A408-470f-9840-CA58CCAB4098"
	Public Const InterfaceId As String = "C15D9850-F3C0-446c-8738-7065F8C051E9"
	Public Const EventsId As String = "861F1941-4683-416e-B6FB-39F11D407F22"
#End Region

#Region "Dim(s)"
	''' <summary>
	''' Culture used to parse incoming dates and numbers; OutputCulture is used for formatting and
	''' case conversion.
	''' </summary>
	Private InputCulture As CultureInfo = CultureInfo.CurrentUICulture
	Private OutputCulture As CultureInfo = CultureInfo.CurrentUICulture
	''' <summary>
	''' Holds the set parsed by the latest InvokeConvert call so that GetConversionSet can hand back
	''' the per-function results and exceptions.
	''' </summary>
	Private m_conversions As FenraTraFunctionSet
#End Region

#Region "Function(s)/Sub(s)"
    ''' <summary>
    ''' Dispatches on the function's name with a case-sensitive string match and returns the
    ''' converted text. Any exception, including the one for an unknown name, propagates to
    ''' InvokeConvert, which records it on the function object.
    ''' </summary>
    Private Function Convert(ByVal S As String, ByRef Conversion As FenraTraFunction) As String
        Dim result As String = ""
        Select Case Conversion.GetName()
            Case "SetLanguages"
                Conversion.CheckParameterCount(2)
                ' Passing False ignores the user's local overrides of the culture settings, so
                ' parsing and formatting follow the culture's defaults; an unknown culture name
                ' throws here.
                InputCulture = New CultureInfo(Conversion.GetParameter(0), False)
                OutputCulture = New CultureInfo(Conversion.GetParameter(1), False)
                result = S
                '
            Case "GetSystemLanguage"
                ' Ignores the input and reads CurrentCulture, not the UI culture that the culture
                ' fields default to.
                result = CultureInfo.CurrentCulture.Name
                '
            Case "ToLower"
                result = S.ToLower(OutputCulture)
                '
            Case "ToUpper"
                result = S.ToUpper(OutputCulture)
                '
            Case "Prefix"
                Conversion.CheckParameterCount(1)
                result = Conversion.GetParameter(0) & S
                '
            Case "Postfix"
                Conversion.CheckParameterCount(1)
                result = S & Conversion.GetParameter(0)
                '
            Case "Substring"
                ' The start index passes through CStr only to fit the public Substring signature,
                ' which converts it back with CDbl and CInt.
                result = Substring(S, CStr(Conversion.GetParameterAsInteger(0)), Conversion.GetParameterAsInteger(1))
                '
            Case "Left"
                Conversion.CheckParameterCount(1)
                ' Binds to this class's Left method, which returns the whole string when it is
                ' shorter than the requested length.
                result = Left(S, Conversion.GetParameterAsInteger(0))
                '
            Case "Right"
                Conversion.CheckParameterCount(1)
                result = Right(S, Conversion.GetParameterAsInteger(0))
                '
            Case "Replace"
                Conversion.CheckParameterCount(2)
                result = S.Replace(Conversion.GetParameter(0), Conversion.GetParameter(1))
                '
            Case "ReplaceRegexp"
                Conversion.CheckParameterCount(2)
                ' Parameter 0 is the regular expression and parameter 1 is the replacement, which
                ' can refer to groups with $ substitutions.
                result = Regex.Replace(S, Conversion.GetParameter(0), Conversion.GetParameter(1))
                '
            Case "Translate"
                Conversion.CheckParameterCount(2)
                result = Translate(S, Conversion.GetParameter(0), Conversion.GetParameter(1))
                '
            Case "Insert"
                Conversion.CheckParameterCount(2)
                result = Insert(S, Conversion.GetParameterAsInteger(0), Conversion.GetParameter(1))
                '
                ' --- date functions ---
                '
            Case "Now"
                Conversion.CheckParameterCount(1)
                ' Ignores the input and formats the current local time with the given format in
                ' OutputCulture.
                result = DateTime.Now.ToString(Conversion.GetParameter(0), OutputCulture)
                '
            Case "DateFormat"
                Conversion.CheckParameterCount(1)
                result = DateFormat(S, Conversion.GetParameter(0))
                '
            Case "DateAddMilliseconds"
                Conversion.CheckParameterCount(2)
                result = DateAddMilliseconds(S, Conversion.GetParameter(0), Conversion.GetParameter(1))
                '
            Case "DateAddSeconds"
                Conversion.CheckParameterCount(2)
                result = DateAddSeconds(S, Conversion.GetParameter(0), Conversion.GetParameter(1))
                '
            Case "DateAddMinutes"
                Conversion.CheckParameterCount(2)
                result = DateAddMinutes(S, Conversion.GetParameter(0), Conversion.GetParameter(1))
                '
            Case "DateAddDays"
                Conversion.CheckParameterCount(2)
                result = DateAddDays(S, Conversion.GetParameter(0), Conversion.GetParameter(1))
                '
            Case "DateAddMonths"
                Conversion.CheckParameterCount(2)
                result = DateAddMonths(S, Conversion.GetParameter(0), Conversion.GetParameter(1))
                '
            Case "DateAddYears"
                Conversion.CheckParameterCount(2)
                result = DateAddYears(S, Conversion.GetParameter(0), Conversion.GetParameter(1))
                '
            Case "NumberFormat"
                Conversion.CheckParameterCount(1)
                result = NumberFormat(S, Conversion.GetParameter(0))
                '
            Case "Convert"
                Conversion.CheckParameterCount(2)
                ' The three-argument call resolves to the public Convert overload, which swaps in
                ' the target only when the whole string equals the source.
                result = CStr(Convert(S, Conversion.GetParameter(0), Conversion.GetParameter(1)))
                '
            Case "Trim"
                Conversion.CheckParameterCount(0, 1)
                If Conversion.GetParameterCount() = 0 Then
                    result = S.Trim()
                Else
                    ' CChar takes only the first character of the parameter, so a parameter of
                    ' "xy" trims only 'x'.
                    result = S.Trim(CChar(Conversion.GetParameter(0)))
                End If
                '
            Case "TrimStart"
                Conversion.CheckParameterCount(0, 1)
                If Conversion.GetParameterCount() = 0 Then
                    result = S.TrimStart()
                Else
                    result = S.TrimStart(CChar(Conversion.GetParameter(0)))
                End If
                '
            Case "TrimEnd"
                Conversion.CheckParameterCount(0, 1)
                If Conversion.GetParameterCount() = 0 Then
                    result = S.TrimEnd()
                Else
                    result = S.TrimEnd(CChar(Conversion.GetParameter(0)))
                End If
                '
            Case "PadLeft"
                Conversion.CheckParameterCount(2)
                ' If the requested width is not larger than the string length, PadLeft returns the
                ' string unchanged.
                result = S.PadLeft(Conversion.GetParameterAsInteger(0), CChar(Conversion.GetParameter(1)))
                '
            Case "PadRight"
                Conversion.CheckParameterCount(2)
                result = S.PadRight(Conversion.GetParameterAsInteger(0), CChar(Conversion.GetParameter(1)))
                '
            Case "PadRightRegexp"
                Conversion.CheckParameterCount(3)
                result = PadRightRegexp(S, Conversion.GetParameter(0), Conversion.GetParameter(1), Conversion.GetParameter(2))
                '
            Case "PadLeftRegexp"
                Conversion.CheckParameterCount(3)
                result = PadLeftRegexp(S, Conversion.GetParameter(0), Conversion.GetParameter(1), Conversion.GetParameter(2))
                '
            Case "FileGetExtension"
                result = IO.Path.GetExtension(S)
                '
            Case "FileGetDirectoryName"
                result = IO.Path.GetDirectoryName(S)
                '
            Case "FileGetFileName"
                result = IO.Path.GetFileName(S)
                '
            Case "FileGetFileNameWithoutExtension"
                result = IO.Path.GetFileNameWithoutExtension(S)
                '
            Case "FileChangeExtension"
                Conversion.CheckParameterCount(1)
                result = IO.Path.ChangeExtension(S, Conversion.GetParameter(0))
                '
            Case "FileCombine"
                Conversion.CheckParameterCount(1)
                result = IO.Path.Combine(S, Conversion.GetParameter(0))
                '
            Case "InfoMachineName"
                result = System.Environment.MachineName
                '
            Case "InfoHostName"
                ' Environment.MachineName gives the NetBIOS name, while this gives the DNS host
                ' name, so the two can differ.
                result = Dns.GetHostName()
                '
            Case "InfoUserName"
                result = System.Environment.UserName
                '
            Case "InfoUserDomainName"
                result = System.Environment.UserDomainName
                '
            Case "InfoGetEnvironmentVariable"
                Conversion.CheckParameterCount(1)
                ' An unset variable yields Nothing, and that Nothing becomes the input of any
                ' following step.
                result = System.Environment.GetEnvironmentVariable(Conversion.GetParameter(0))
                '
            Case Else
                Throw New ArgumentException(String.Format("The function '{0}' is not supported.", Conversion.GetName()))
        End Select
        '
        Return result
    End Function
#End Region

#Region "Method(s)"
    ''' <summary>
    ''' Returns the result of the last step that succeeded, or an empty string when none did.
    ''' Example: "abc" with ToUpper, an unknown name, then Left(2) gives "ABC", a recorded
    ''' exception, then "AB".
    ''' </summary>
    Public Function InvokeConvert(ByVal input As String, ByVal functionString As String) As String
        m_conversions = New FenraTraFunctionSet(functionString)
        '
        Dim myFunction As FenraTraFunction = Nothing
        Dim convertedString As String = ""
        '
        InputCulture = CultureInfo.CurrentUICulture
        OutputCulture = CultureInfo.CurrentUICulture
        For i As Integer = 0 To m_conversions.GetFunctionCount() - 1
            myFunction = m_conversions.GetFunction(i)
            Try
                convertedString = Convert(input, myFunction)
                myFunction.SetResult(convertedString)
                ' The input advances only on success, so a failing step is skipped and the next
                ' step sees the previous value.
                input = convertedString
            Catch ex As Exception
                ' The exception is kept on the function object instead of being rethrown; callers
                ' inspect it through GetConversionSet.
                myFunction.SetException(ex)
            End Try
        Next i
        '
        ' --- evaluate the result ---
        '
        Return convertedString
    End Function
    ''' <summary>
    ''' Returns Nothing until InvokeConvert has run at least once.
    ''' </summary>
    Public Function GetConversionSet() As FenraTraFunctionSet
        GetConversionSet = m_conversions
    End Function
    ''' <summary>
    ''' Clamps the length so that it does not run past the end. Example: "Hello", start "3", length
    ''' 10 gives length 2 and "lo". A start past the end yields a negative length, and s.Substring
    ''' then throws.
    ''' </summary>
    Public Function Substring(ByVal s As String, ByVal startIndex As String, ByVal length As Integer) As String
        If (CDbl(startIndex) + length > s.Length) Then
            length = CInt(s.Length - CDbl(startIndex))
        End If
        Substring = s.Substring(CInt(startIndex), length)
    End Function
    ''' <summary>
    ''' A length longer than the string returns it unchanged, so "abc" with 5 gives "abc".
    ''' </summary>
    Public Function Left(ByVal s As String, ByVal length As Integer) As String
        If (length <= s.Length) Then
            s = s.Substring(0, length)
        End If
        Left = s
    End Function
    ''' <summary>
    ''' Takes the last characters. Example: "Hello" with 3 starts at index 2 and gives "llo"; a
    ''' longer length returns the whole string.
    ''' </summary>
    Public Function Right(ByVal s As String, ByVal length As Integer) As String
        If (length <= s.Length) Then
            s = s.Substring(s.Length - length, length)
        End If
        Right = s
    End Function
    ''' <summary>
    ''' Parses with InputCulture and formats with OutputCulture, so after SetLanguages with de-DE
    ''' and en-US a German-style date comes out in US form.
    ''' </summary>
    Public Function DateFormat(ByVal s As String, ByVal format As String) As String
        '
        Dim parsedDate As DateTime
        '
        If (Not DateTime.TryParse(s, InputCulture.DateTimeFormat, DateTimeStyles.None, parsedDate)) Then
            Throw New FormatException(String.Format("The string '{0}' cannot be interpreted as date in culture '{1}'.", s, InputCulture))
        End If
        '
        Return parsedDate.ToString(format, OutputCulture.DateTimeFormat)
    End Function
    ''' <summary>
    ''' Parses with InputCulture and formats with OutputCulture. Example: with de-DE input,
    ''' "1.234,5" parses as 1234.5, and en-US output with "N1" gives "1,234.5".
    ''' </summary>
    Public Function NumberFormat(ByVal s As String, ByVal format As String) As String
        '
        Dim number As Double
        '
        If (Not Double.TryParse(s, NumberStyles.Number, InputCulture, number)) Then
            Throw New FormatException(String.Format("The string '{0}' cannot be interpreted as number in culture '{1}'.", s, InputCulture))
        End If
        '
        If ((format.ToUpper().StartsWith("D")) Or (format.ToUpper().StartsWith("X"))) Then
            '
            Dim iNumber As Long
            '
            If (Not Long.TryParse(Math.Truncate(number).ToString(), iNumber)) Then
                ' The D and X specifiers accept only integral values, so the number is first
                ' truncated to Long; "255,9" in de-DE with "X" gives 255 and then "FF". A value
                ' whose truncated text does not parse as Long, such as one beyond its range, ends
                ' up here.
                Throw New Exception(String.Format("Cannot convert {0} to a number with data type Long.", number.ToString()))
            End If
            '
            s = iNumber.ToString(format, OutputCulture.NumberFormat)
            '
        Else
            '
            s = number.ToString(format, OutputCulture.NumberFormat)
            '
        End If
        '
        Return s
    End Function
    ''' <summary>
    ''' Replaces each character of sources with the character at the same position in targets, or
    ''' deletes it when targets is shorter. The replacements run one after another over the whole
    ''' string, so a later pair can rewrite an earlier result: sources "ab" and targets "bc" turn
    ''' "a" into "b" and then into "c".
    ''' </summary>
    Public Function Translate(ByVal s As String, ByVal sources As String, ByVal targets As String) As String
        '
        If (sources.Length > 0) Then
            For i As Integer = 0 To sources.Length - 1
                If (i < targets.Length) Then
                    s = s.Replace(sources.Substring(i, 1), targets.Substring(i, 1))
                Else
                    s = s.Replace(sources.Substring(i, 1), "")
                End If
            Next i
        End If
        '
        Translate = s
    End Function
    ''' <summary>
    ''' Whole-string match only: "on" with source "on" and target "1" gives "1", but "online" is
    ''' returned unchanged.
    ''' </summary>
    Public Function Convert(ByVal s As String, ByVal source As String, ByVal target As String) As Object
        If s = source Then s = target
        Convert = s
    End Function
    ''' <summary>
    ''' The index counts characters before the inserted text. "abc" at 1 with "X" gives "aXbc", an
    ''' index past the end appends, and an index below 1 prepends.
    ''' </summary>
    Public Function Insert(ByVal s As String, ByVal index As Integer, ByVal text As String) As String
        If (index > s.Length) Then
            s = s & text
        ElseIf (index < 1) Then
            s = text & s
        Else
            s = s.Substring(0, index) & text & s.Substring(index, s.Length - index)
        End If
        Insert = s
    End Function
    ''' <summary>
    ''' The amount goes through CDbl, which uses the thread's current culture and not InputCulture,
    ''' so a decimal separator in it follows the system settings. The date-add methods below share
    ''' this pattern.
    ''' </summary>
    Public Function DateAddMilliseconds(ByVal s As String, ByVal time As String, ByVal format As String) As String
        '
        Dim parsedDate As DateTime
        '
        If (Not DateTime.TryParse(s, InputCulture.DateTimeFormat, DateTimeStyles.None, parsedDate)) Then
            Throw New FormatException(String.Format("The string '{0}' cannot be interpreted as date in culture '{1}'.", s, InputCulture))
        End If
        '
        Return parsedDate.AddMilliseconds(CDbl(time)).ToString(format, OutputCulture.DateTimeFormat)
    End Function
    Public Function DateAddSeconds(ByVal s As String, ByVal time As String, ByVal format As String) As String
        '
        Dim parsedDate As DateTime
        '
        If (Not DateTime.TryParse(s, InputCulture.DateTimeFormat, DateTimeStyles.None, parsedDate)) Then
            Throw New FormatException(String.Format("The string '{0}' cannot be interpreted as date in culture '{1}'.", s, InputCulture))
        End If
        '
        Return parsedDate.AddSeconds(CDbl(time)).ToString(format, OutputCulture.DateTimeFormat)
    End Function
    Public Function DateAddMinutes(ByVal s As String, ByVal time As String, ByVal format As String) As String
        '
        Dim parsedDate As DateTime
        '
        If (Not DateTime.TryParse(s, InputCulture.DateTimeFormat, DateTimeStyles.None, parsedDate)) Then
            Throw New FormatException(String.Format("The string '{0}' cannot be interpreted as date in culture '{1}'.", s, InputCulture))
        End If
        '
        Return parsedDate.AddMinutes(CDbl(time)).ToString(format, OutputCulture.DateTimeFormat)
    End Function
    Public Function DateAddDays(ByVal s As String, ByVal time As String, ByVal format As String) As String
        '
        Dim parsedDate As DateTime
        '
        If (Not DateTime.TryParse(s, InputCulture.DateTimeFormat, DateTimeStyles.None, parsedDate)) Then
            Throw New FormatException(String.Format("The string '{0}' cannot be interpreted as date in culture '{1}'.", s, InputCulture))
        End If
        '
        Return parsedDate.AddDays(CDbl(time)).ToString(format, OutputCulture.DateTimeFormat)
    End Function
    Public Function DateAddMonths(ByVal s As String, ByVal time As String, ByVal format As String) As String
        '
        Dim parsedDate As DateTime
        '
        If (Not DateTime.TryParse(s, InputCulture.DateTimeFormat, DateTimeStyles.None, parsedDate)) Then
            Throw New FormatException(String.Format("The string '{0}' cannot be interpreted as date in culture '{1}'.", s, InputCulture))
        End If
        '
        Return parsedDate.AddMonths(CInt(CDbl(time))).ToString(format, OutputCulture.DateTimeFormat)
    End Function
    Public Function DateAddYears(ByVal s As String, ByVal time As String, ByVal format As String) As String
        '
        Dim parsedDate As DateTime
        '
        If (Not DateTime.TryParse(s, InputCulture.DateTimeFormat, DateTimeStyles.None, parsedDate)) Then
            Throw New FormatException(String.Format("The string '{0}' cannot be interpreted as date in culture '{1}'.", s, InputCulture))
        End If
        '
        Return parsedDate.AddYears(CInt(CDbl(time))).ToString(format, OutputCulture.DateTimeFormat)
    End Function
    ''' <summary>
    ''' Pads only when the pattern matches somewhere in the input; anchor it with ^ and $ to require
    ''' a full match. With "^\d+$", width "5" and "0", "42" becomes "42000", while "4a" is left
    ''' unchanged.
    ''' </summary>
    Public Function PadRightRegexp(ByVal input As String, ByVal regexp As String, ByVal totalWidth As String, ByVal paddingChar As String) As String
        If (Regex.IsMatch(input, regexp)) Then
            PadRightRegexp = input.PadRight(CInt(totalWidth), CChar(paddingChar))
        Else
            PadRightRegexp = input
        End If
    End Function
    ''' <summary>
    ''' Mirrors PadRightRegexp, padding on the left, so "42" with the same arguments becomes
    ''' "00042".
    ''' </summary>
    Public Function PadLeftRegexp(ByVal input As String, ByVal regexp As String, ByVal totalWidth As String, ByVal paddingChar As String) As String
        If (Regex.IsMatch(input, regexp)) Then
            PadLeftRegexp = input.PadLeft(CInt(totalWidth), CChar(paddingChar))
        Else
            PadLeftRegexp = input
        End If
    End Function
#End Region
End Class
#End Region

#Region "Namespace(s)"
#End Region
