''' <summary>
''' Tests the conversion chains of CXPlmFormatUtilities. The functions string lists steps separated
''' by '|', each step a name followed by parameters separated by ','. The steps run left to right,
''' and each step's output is the next step's input. A backslash escapes a delimiter or another
''' backslash, and each step's failure is recorded in the conversion set of the last call instead of
''' stopping the chain.
''' </summary>
Public Class FormatUtilitiesTests

    ' Created by ProgId and called late-bound, as a script does.
    Private Shared Function Convert(input As String, functions As String) As String
        Dim utilities As Object = CreateObject("BrileTia.CXPlmFormatUtilities")
        Return utilities.InvokeConvert(input, functions)
    End Function

    <Fact>
    Public Sub InvokeConvert_RunsChains()
        Assert.Equal("xBBC", Convert("abc", "ToUpper|Prefix,x|Replace,A,B"))
        ' The first culture parses and the second formats, so 24.12.2024 is read as
        ' day.month.year.
        Assert.Equal("2024-12-24", Convert("24.12.2024", "SetLanguages,de-DE,en-US|DateFormat,yyyy-MM-dd"))
        ' Worked example: 2024-12-24 plus 10 days crosses the year end to 2025-01-03.
        Assert.Equal("2025-01-03", Convert("2024-12-24", "SetLanguages,en-US,en-US|DateAddDays,10,yyyy-MM-dd"))
        ' Only the last extension is returned, dot included, so "file.tar.gz" gives ".gz", which
        ' ToUpper turns into ".GZ".
        Assert.Equal(".GZ", Convert("/tmp/file.tar.gz", "FileGetExtension|ToUpper"))
        ' Only the last extension is replaced, and FileGetFileName then drops the folder.
        Assert.Equal("file.tar.xml", Convert("/tmp/file.tar.gz", "FileChangeExtension,xml|FileGetFileName"))
        Assert.Equal("00042", Convert("42", "PadLeft,5,0"))
    End Sub

    <Fact>
    Public Sub DateFormat_WorksBeforeAnyInvokeConvert()
        ' A script may call a helper at once; it then parses and formats in the current culture.
        Dim utilities As Object = CreateObject("BrileTia.CXPlmFormatUtilities")
        Assert.Equal("2024", utilities.DateFormat("2024-12-24", "yyyy"))
    End Sub

    <Fact>
    Public Sub InvokeConvert_UnescapesDelimitersAndBackslashes()
        Assert.Equal("a;b", Convert("a,b", "Replace,\,,;"))
        Assert.Equal("a|bc", Convert("c", "Prefix,a\|b"))
        Assert.Equal("a\c", Convert("abc", "Replace,b,\\"))
        ' An escaped backslash before an escaped delimiter.
        Assert.Equal("a\,c", Convert("abc", "Replace,b,\\\,"))
        Assert.Equal("a\|bc", Convert("c", "Prefix,a\\\|b"))
        Assert.Equal("A\", Convert("a", "Postfix,\\|ToUpper"))
    End Sub

    <Fact>
    Public Sub InvokeConvert_RecordsFailedSteps()
        Dim utilities As New CXPlmFormatUtilities()
        ' A failing step passes its input on to the next step.
        Assert.Equal("AB", utilities.InvokeConvert("ab", "Prefix|Trim,a,b|Foo|ToUpper"))
        ' GetConversionSet returns the steps of the most recent InvokeConvert, one entry per step,
        ' in order.
        Dim steps As FenraTraFunctionSet = utilities.GetConversionSet()
        Assert.True(steps.HasExceptions())
        Assert.Contains("Function 'Prefix' expects 1 parameter(s), but 0 have been used.", steps.GetFunction(0).ToString())
        Assert.Contains("Function 'Trim' expects a minimum of 0 parameter(s) up to 1 parameter(s), but 2 have been used.", steps.GetFunction(1).ToString())
        Assert.Contains("The function 'Foo' is not supported.", steps.GetFunction(2).ToString())
        Assert.False(steps.GetFunction(3).HasException())
        ' No step succeeded: the result is empty.
        Assert.Equal("", utilities.InvokeConvert("x", "DateFormat,yyyy"))
        ' The set was replaced by the second call, so its first step is now DateFormat.
        Assert.Contains("The string 'x' cannot be interpreted as date in culture", utilities.GetConversionSet().GetFunction(0).ToString())
        ' A backslash before a character that is neither a delimiter nor a backslash is reported
        ' when the step is parsed.
        Assert.Contains("single backslash", New FenraTraFunction("Prefix,a\b").ToString())
    End Sub

End Class
