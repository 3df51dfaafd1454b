Imports System.Reflection
Imports XPlmComDataTypes

''' <summary>
''' The session log is one per process: every test here shares the log that the first one
''' starts, with the shipped config/log4net.config copied to a new root folder.
''' </summary>
Public Class SessionLogTests
    ''' <summary>
    ''' StartRoot runs in the shared initializer, so it runs once, before the first instance field
    ''' of any test is set. That places the root folder and fenraTraRootDir before the first
    ''' CXPlmLogFactory.GetLog call below.
    ''' </summary>
    Private Shared ReadOnly Root As String = StartRoot()
    ''' <summary>
    ''' Every test instance asks the factory again. Since the log is one per process, they all write
    ''' to the same LormeVex.log under Root.
    ''' </summary>
    Private ReadOnly _log As IXPlmLog = CXPlmLogFactory.GetLog()

    Private Shared Function StartRoot() As String
        ' A GUID in "N" format (32 hex digits, no dashes) gives each run its own folder under the
        ' temp path, so log and data files of earlier runs never mix with this one's.
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "LormeVexTests", Guid.NewGuid().ToString("N"))).FullName
        ' File.Copy throws if log4net.config is missing from the test output folder. Without a
        ' config under the root, the log stays off, as the third test expects.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "log4net.config"), Path.Combine(dir, "log4net.config"))
        ' The variable must hold the folder before the log starts. SecondDomain shows the same
        ' order: set fenraTraRootDir, then call GetLog.
        Environment.SetEnvironmentVariable("fenraTraRootDir", dir)
        Return dir
    End Function

    ''' <summary>The log text; the file stays open in log4net.</summary>
    Private Shared Function LogText() As String
        ' FileShare.ReadWrite is needed because log4net keeps the file open for writing; opening
        ' it with the default sharing would fail. Each call rereads the whole file from the start.
        Using reader As New StreamReader(New FileStream(Path.Combine(Root, "logs", "LormeVex.log"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return reader.ReadToEnd()
        End Using
    End Function

    Private Shared Function LinesOf(caller As String) As String()
        ' Lines are split on line feeds and kept only if they contain the caller between two
        ' spaces. This drops the lines of the other tests that share the log, so each test counts
        ' only its own lines.
        Return LogText().Split({vbLf}, StringSplitOptions.None).Where(Function(l) l.Contains(" " & caller & " ")).ToArray()
    End Function

    Private Shared Function NewDocument() As IXPlmDocument
        Dim doc As IXPlmDocument = New CXPlmDocumentClass
        ' P-100 is the marker that the first test looks for, both in the XML data file and in the
        ' log text.
        doc.ParameterList.FieldCollection.AddField("PartNumber", "P-100")
        Return doc
    End Function

    <Fact>
    Public Sub SessionLog_WritesLevelsMarkersAndDataFiles()
        ' GetLogCaller gives the namespace, type and method name joined by dots, as the next
        ' assertion checks. LinesOf and the data file name both rely on this string.
        Dim caller As String = _log.GetLogCaller(MethodBase.GetCurrentMethod())
        Assert.Equal("LormeVex.Tests.SessionLogTests.SessionLog_WritesLevelsMarkersAndDataFiles", caller)
        _log.WriteMethodStart(caller)
        _log.WriteMessage(caller, _log.Levels.DebugFinest, "finest text")
        ' The Info message is below the level that writes a data file, so its line ends in "[] "
        ' with nothing after it. The Warn message reaches that level, so its line ends in the path
        ' of an XML file.
        _log.WriteMessage(caller, _log.Levels.Info, "below the data level", , , NewDocument())
        _log.WriteMessage(caller, _log.Levels.Warn, "at the data level", , , NewDocument())
        _log.WriteError(caller, New InvalidOperationException("boom"))
        _log.WriteSeparatorLine(caller, _log.Levels.Notice)
        _log.WriteMethodEndSuccess(caller)

        Dim lines As String() = LinesOf(caller)
        ' There is one line per call above, in call order, so adding a call shifts every index
        ' checked below.
        Assert.Equal(7, lines.Length)
        Assert.Matches("DEBUG .*\[MethodStart\]", lines(0))
        Assert.Matches("FINEST .*\] finest text", lines(1))
        Assert.Matches("INFO .*\] below the data level \[\] $", lines(2))
        Assert.Matches("WARN .*\] at the data level \[\] /.*\.xml$", lines(3))
        Assert.Matches("ERROR .*\] boom ", lines(4))
        Assert.Contains(New String("-"c, 80), lines(5))
        Assert.Matches("DEBUG .*\[MethodEnd\] Method ended successfully", lines(6))

        ' Data files go to logs/data and end in "_" plus the caller plus ".xml". Assert.Single
        ' fails if this caller left two. The file must equal the last space-separated token of the
        ' Warn line, so that line holds the file's full path.
        Dim dataFiles As String() = Directory.GetFiles(Path.Combine(Root, "logs", "data"), "*_" & caller & ".xml")
        Assert.Equal(lines(3).Substring(lines(3).LastIndexOf(" ") + 1), Assert.Single(dataFiles))
        Assert.Contains("P-100", File.ReadAllText(dataFiles(0)))
        ' The document's fields also appear in the log text itself, as an attribute Value="P-100".
        Assert.Contains("Value=""P-100""", LogText())
    End Sub

    <Fact>
    Public Sub ScriptCalls_MapMarkersAndIntegerLevels()
        ' The same log object implements IWelriVik, whose WriteMessage takes integer levels and a
        ' marker string instead of level objects.
        Dim script As IWelriVik = DirectCast(_log, IWelriVik)
        Dim caller As String = "Script.Run"
        ' As the assertions below show, 40000 with "->" is written as DEBUG [30000] with
        ' [MethodStart]. 60000 stays WARN [60000] with an empty marker. 12345 with "End" becomes
        ' DEBUG [30000] [MethodEnd], with the fixed text "Method ended successfully" in place of
        ' the empty message.
        script.WriteMessage(caller, 40000, "started", "->")
        script.WriteMessage(caller, 60000, "warned")
        ' While IsEnabled is False the 70000 message is dropped, which is why three lines are
        ' expected. It must be set back to True because every other test shares this log.
        script.IsEnabled = False
        script.WriteMessage(caller, 70000, "not written")
        script.IsEnabled = True
        script.WriteMessage(caller, 12345, "", "End")

        Dim lines As String() = LinesOf(caller)
        Assert.Equal(3, lines.Length)
        Assert.Matches("DEBUG +\[30000\] .*\[MethodStart\] started", lines(0))
        Assert.Matches("WARN +\[60000\] .*\[\] warned", lines(1))
        Assert.Matches("DEBUG +\[30000\] .*\[MethodEnd\] Method ended successfully", lines(2))
    End Sub

    <Fact>
    Public Sub SessionLog_WithoutItsConfigurationStaysOffAndSaysWhy()
        ' The empty folder has no log4net.config. The new domain copies the current setup, so it
        ' loads the same assemblies but starts its own session log.
        Dim empty As String = Directory.CreateDirectory(Path.Combine(Root, "empty")).FullName
        Dim domain As AppDomain = AppDomain.CreateDomain("NoConfiguration", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            ' SecondDomain inherits MarshalByRefObject, so the unwrapped object lives in the new
            ' domain. IsEnabledWithRoot runs there, and only its Boolean comes back.
            Dim runner = DirectCast(domain.CreateInstanceAndUnwrap(GetType(SecondDomain).Assembly.FullName, GetType(SecondDomain).FullName), SecondDomain)
            Assert.False(runner.IsEnabledWithRoot(empty))
        Finally
            ' Unloading in Finally removes the domain even when the assertion fails. Environment
            ' variables are process-wide, so the variable that SecondDomain changed is reset to
            ' Root for the other tests.
            AppDomain.Unload(domain)
            Environment.SetEnvironmentVariable("fenraTraRootDir", Root)
        End Try
        ' The failed start in the second domain wrote the full path of the missing config to the
        ' file named by CXPlmLogInitializationError.FileName, which is still readable after the
        ' unload.
        Assert.Contains($"Logging configuration file {Path.Combine(empty, "log4net.config")} is wrong", File.ReadAllText(CXPlmLogInitializationError.FileName))
    End Sub
End Class

''' <summary>Starts the session log of a second application domain, which has its own.</summary>
Public Class SecondDomain : Inherits MarshalByRefObject
    ''' <summary>
    ''' This runs in the second domain. Setting the variable before GetLog is what points that
    ''' domain's log at root.
    ''' </summary>
    Public Function IsEnabledWithRoot(root As String) As Boolean
        Environment.SetEnvironmentVariable("fenraTraRootDir", root)
        Return DirectCast(CXPlmLogFactory.GetLog(), IWelriVik).IsEnabled
    End Function
End Class
