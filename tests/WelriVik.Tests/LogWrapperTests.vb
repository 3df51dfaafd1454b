''' <summary>
''' Covers LogWrapper, which is set up from the same kind of field collection as LogManager.Create2.
''' Each line it writes carries the Tag as name, the entered method, and a fixed level per call:
''' 1000 for Enter, 100 for info, 200 for debug, 10 for warning and 1 for error. Each message is
''' prefixed Tag::class::method of its caller. A wrapper whose creation failed is expected to accept
''' every call quietly and stay uninitialized, with an empty LogFile.
''' </summary>
Public Class LogWrapperTests
    <Fact>
    Public Sub Wrapper_WritesWithTheCallerAndDumpsObjects()
        Dim file As String = Path.Combine(NewDir(), "run.txt")
        Using w As New LogWrapper With {.Tag = "DBCON"}
            Assert.False(w.IsInitialized)
            w.Create(Fields("Type", "SimpleAppendTextLog", "File", file, "LogLevel", "1000", "IncludeDate", "false"))
            Assert.True(w.IsRunning)
            Assert.True(w.Enabled)
            Assert.Equal(file, w.LogFile)
            w.Enter("Work")
            w.WriteInfo("started")
            w.WriteDebug("data", Fields("User", "anna"))
            w.WriteWarning("warned")
            w.WriteError("failed")
            w.Leave()
        End Using
        Dim lines As String() = IO.File.ReadAllLines(file)
        Dim caller As String = "DBCON::LogWrapperTests::Wrapper_WritesWithTheCallerAndDumpsObjects"
        Assert.Contains("DBCON : Work : 1000 : --> {", lines)
        Assert.Contains($"DBCON : Work : 100 : INFO : {caller}: started", lines)
        Assert.Contains($"DBCON : Work : 200 : INFO : {caller}: data", lines)
        Assert.Contains($"DBCON : Work : 10 : WARNING : {caller}: warned", lines)
        Assert.Contains($"DBCON : Work : 1 : ERROR : {caller}: failed", lines)
        Assert.Contains("anna", IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub Wrapper_StaysQuietWithoutALog()
        Using w As New LogWrapper
            ' Neither a non-collection argument nor an unknown Type raises. The writes and the
            ' Enter and Leave calls that follow are expected to do nothing.
            w.Create("not a field collection")
            w.Create(Fields("Type", "NoSuchLog"))
            w.WriteInfo("nowhere", New Object)
            w.Enter("X")
            w.Leave()
            Assert.False(w.IsRunning)
            Assert.False(w.IsInitialized)
            Assert.Equal("", w.LogFile)
        End Using
    End Sub
End Class
