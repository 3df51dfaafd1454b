<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The launcher's jobs through MainModule with the sample configuration in config/ (run under
''' xvfb-run with MONO_IOMAP=all, as .ci/run does).
''' </summary>
Public Class MainModuleTests
    ''' <summary>
    ''' Found once for the whole class by walking up from the build output to the repository's
    ''' config folder.
    ''' </summary>
    Private Shared ReadOnly s_configRoot As String = FindConfigRoot()
    ''' <summary>
    ''' The folder where the sample configuration places renamed files and logs.
    ''' </summary>
    Private Const LocalWorkDir As String = "/tmp/FenraTra/LocalWorkDir"

    Public Sub New()
        ' Each test starts from the sample configuration, because ErrorChecks_ShowTheirMessages
        ' points the variable elsewhere for a while. The assembly disables parallel tests since
        ' the variable and the console are shared by the whole process.
        Environment.SetEnvironmentVariable("fenraTraRootDir", s_configRoot)
    End Sub

    Private Shared Function FindConfigRoot() As String
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        ' Stops at the first folder above the build output that holds
        ' config/xml/GaltaRiaConfig.xml.
        Do Until File.Exists(Path.Combine(dir.FullName, "config", "xml", "GaltaRiaConfig.xml"))
            dir = dir.Parent
        Loop
        Return Path.Combine(dir.FullName, "config")
    End Function

    ''' <summary>
    ''' Turns "KEY=value" strings into a dictionary. A string without '=' maps to Nothing, as the
    ''' file paths for InvokeFileList do, and a repeated key makes Add throw.
    ''' </summary>
    Private Shared Function Args(ParamArray pairs As String()) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        For Each pair As String In pairs
            ' Split breaks at every '=', so only the text between the first and second '=' becomes
            ' the value; for example, "A=b=c" yields "b".
            Dim parts As String() = pair.Split("="c)
            result.Add(parts(0), If(parts.Length > 1, parts(1), Nothing))
        Next
        Return result
    End Function

    ''' <summary>Runs the call with the console captured; returns the console text and the message boxes shown.</summary>
    Private Shared Function Run(action As Action, ByRef boxes As List(Of String)) As String
        Dim console As New StringWriter()
        Dim oldOut As TextWriter = System.Console.Out
        ' The console is redirected so that the log lines the launcher prints can be searched by
        ' the tests.
        System.Console.SetOut(console)
        Try
            Using watcher As New MsgBoxWatcher()
                action()
                ' Gives message boxes raised shortly after the call time to be recorded before the
                ' watcher's texts are read.
                Thread.Sleep(300)
                boxes = watcher.Texts
            End Using
        Finally
            ' Restored in Finally, so a failing action does not leave the console redirected for
            ' later tests.
            System.Console.SetOut(oldOut)
        End Try
        Return console.ToString()
    End Function

    Private Shared Function RunMacro(cadSystem As String, method As String) As String
        Dim boxes As List(Of String) = Nothing
        ' cax_fil_old_name, keyed_name and major_rev are the inputs from which the connectors
        ' build the new file name.
        Dim output As String = Run(Sub() MainModule.Invoke(Args("CADSYSTEM=" & cadSystem, "METHODENAME=" & method, "cax_fil_old_name=bracket.par", "keyed_name=1001", "major_rev=A")), boxes)
        ' Any logged error or any message box fails the macro run.
        Assert.DoesNotContain("Level: ERROR", output)
        Assert.Empty(boxes)
        Return output
    End Function

    <Fact>
    Public Sub XURM_RunsTheMacroOfTheScriptEngineThroughTheUtilities()
        Dim boxes As List(Of String) = Nothing
        Dim output As String = Run(Sub() MainModule.Invoke(Args("CADSYSTEM=ScriptEngine", "METHODENAME=testSuccess")), boxes)
        ' The ScriptEngine entry is run through the utilities with the script engine's ProgID,
        ' which the launcher prints.
        Assert.Contains("ProgID: PrireFen.CScriptEngine", output)
        ' testSuccess reports by showing a message box with its own name.
        Assert.Equal({"testSuccess"}, boxes)
    End Sub

    <Fact>
    Public Sub CSRM_RunsTheMacroThroughTheGlobalService()
        Dim boxes As List(Of String) = Nothing
        Dim output As String = Run(Sub() MainModule.Invoke(Args("CADSYSTEM=ComService", "METHODENAME=TestComLog")), boxes)
        Assert.DoesNotContain("Level: ERROR", output)
        ' TestComLog reports through a message box that logging is not enabled, and it logs no
        ' error.
        Assert.Equal({"WelriVik is not Enabled"}, boxes)
    End Sub

    <Fact>
    Public Sub CS_HandsTheArgumentsToTheDocumentLoader()
        Dim output As String = RunMacro("DocumentLoader", "updateFileNameOnSave")
        Assert.Contains("[ComService] loads the document of:", output)
        Assert.Contains("CADSYSTEM = DocumentLoader", output)
        Assert.Contains("METHODENAME = updateFileNameOnSave", output)
    End Sub

    <Fact>
    Public Sub D_SolidWorks_LoadsTheRegisteredAddinAndRunsTheMacro()
        ' The add-in is registered first so that the SolidWorks connector can find and load it.
        FenraTraComSolidWorksConnector.CSolidWorksAddIn.RegisterFunction(GetType(FenraTraComSolidWorksConnector.CSolidWorksAddIn))
        Dim output As String = RunMacro("SolidWorks", "updateFileNameOnSave")
        Assert.Contains("[SolidWorks] macro updateFileNameOnSave done", output)
        ' Worked example: bracket.par with keyed_name 1001 and major_rev A becomes
        ' bracket_1001_A.par in the work folder.
        Assert.Contains("NewModelFullName = " & LocalWorkDir & "/bracket_1001_A.par", output)
    End Sub

    <Fact>
    Public Sub D_AutoCAD_SendsTheCommandToANewDrawing()
        Dim output As String = RunMacro("AutoCAD", "updateFileNameOnSave")
        ' With no drawing open, the connector reports it and sends the command to a new drawing,
        ' Drawing1.dwg.
        Assert.Contains("No open AutoCAD Document. Open one.", output)
        Assert.Contains("[AutoCAD] command FenraTraReciever in Drawing1.dwg", output)
        Assert.Contains("NewModelFullName = " & LocalWorkDir & "/bracket_1001_A.par", output)
        ' No documents remain open after the call, and the connector returns Nothing.
        Assert.Null(New FenraTraAutoCADConnector.CAutoCAD().GetOpenDocumentsNET())
    End Sub

    <Fact>
    Public Sub D_OtherConnector_RunsTheMacroThroughItsAddin()
        Dim output As String = RunMacro("GenericCAD", "updateFileNameOnSave")
        Assert.Contains("[GenericCAD] macro updateFileNameOnSave done", output)
        Assert.Contains("NewModelName = bracket_1001_A.par", output)
    End Sub

    <Fact>
    Public Sub TCPIP_SendsTheArgumentsAndPrintsTheReply()
        Dim server As New XPlmTcpIpServer()
        ' The handler echoes nothing but a RESULT field, built as METHODENAME plus " done". It
        ' waits without a time limit until the request arrives.
        AddHandler server.ConnectionAccepted,
            Sub(con As IXPlmConnection)
                Dim data As FenraTraDataContainer = con.GetAndRemoveData()
                Do While data Is Nothing
                    Thread.Sleep(50)
                    data = con.GetAndRemoveData()
                Loop
                Dim request As IParameterList = New XPlmComConnector.CXPlmUtilitiesClass().GetXmlParameterListFromXMLString3(data.Message, "Parameter")
                Dim reply As IParameterList = New CParameterListClass()
                reply.FieldCollection.AddField("RESULT", request.FieldCollection.getItemByName2("METHODENAME") & " done")
                con.Send(reply.toXMLString())
            End Sub
        ' The run only succeeds if TcpCAD is configured for this localhost port.
        server.Run("localhost", 47011, XPlmConnectionStyles.Request_Response)
        Try
            Dim output As String = RunMacro("TcpCAD", "openDocument")
            Assert.Contains("CADSYSTEM = TcpCAD", output)
            ' Only the text after the result marker is searched, so the RESULT line is known to
            ' come from the reply.
            Dim result As String = output.Substring(output.IndexOf("~~~~~~~~~~ Result  begin"))
            Assert.Contains("RESULT = openDocument done", result)
        Finally
            server.Shutdown()
        End Try
    End Sub

    <Fact>
    Public Sub FileList_GroupsTheFilesByExtensionAndStartsTheInitScripts()
        Dim log As String = Path.Combine(LocalWorkDir, "GaltaRia", "Log", "initscript.log")
        If File.Exists(log) Then File.Delete(log)
        Dim boxes As List(Of String) = Nothing
        ' The .jt files, in either case, are grouped into one GT call, while each .prt file gets
        ' its own GT_FENRATRA call. The .dwg, .txt and .exe files write nothing to the init script
        ' log.
        Run(Sub() MainModule.InvokeFileList(Args("/data/a.jt", "/data/b.JT", "/data/x.prt", "/data/y.prt", "/data/z.dwg", "notes.txt", "/bin/tool.exe")), boxes)
        Dim expected As String() = {"GT opens: /data/a.jt /data/b.JT", "GT_FENRATRA runs: Open?/data/x.prt", "GT_FENRATRA runs: Open?/data/y.prt"}
        Dim lines As String() = {}
        ' The init scripts run on their own, so the log is polled for up to 50 times 200 ms.
        For i As Integer = 1 To 50
            If File.Exists(log) Then lines = File.ReadAllLines(log)
            If lines.Length >= expected.Length Then Exit For
            Thread.Sleep(200)
        Next
        ' An extra wait catches lines written after the expected count was first reached.
        Thread.Sleep(500)
        If File.Exists(log) Then lines = File.ReadAllLines(log)
        ' Compared sorted, because the scripts can finish in any order.
        Assert.Equal(expected.OrderBy(Function(l) l), lines.OrderBy(Function(l) l))
    End Sub

    <Fact>
    Public Sub ErrorChecks_ShowTheirMessages()
        Dim boxes As List(Of String) = Nothing
        Run(Sub() MainModule.Invoke(Args("CADSYSTEM=ScriptEngine")), boxes)
        ' A missing METHODENAME is checked before the configuration is read.
        Assert.Equal({"Missing argument METHODENAME"}, boxes)

        Run(Sub() MainModule.Invoke(Args("CADSYSTEM=NoSuchCad", "METHODENAME=testSuccess")), boxes)
        Assert.Equal({"Can't find CAD ID in GaltaRiaConfig.xml for ""CADSYSTEM=NoSuchCad"""}, boxes)

        ' A root folder with an empty xml folder, so GaltaRiaConfig.xml cannot be found.
        Dim root As String = Path.Combine(Path.GetTempPath(), "GaltaRia.Tests." & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(root, "xml"))
        Try
            Environment.SetEnvironmentVariable("fenraTraRootDir", root)
            Run(Sub() MainModule.Invoke(Args("CADSYSTEM=ScriptEngine", "METHODENAME=testSuccess")), boxes)
            Assert.Equal({"Can't find BasicConfiguration Transaction in GaltaRiaConfig.xml for ""CADSYSTEM=ScriptEngine"""}, boxes)
            Run(Sub() MainModule.InvokeFileList(Args("/data/a.jt")), boxes)
            Assert.Equal({"Can't find transaction 'FileOpenerDefinition' in GaltaRiaConfig.xml"}, boxes)

            ' The mapping names Lonely with the value NOSTRUCTURE, but the configuration defines
            ' no structure of that name.
            File.WriteAllText(Path.Combine(root, "xml", "GaltaRiaConfig.xml"),
                "<XPlm><Transaction><Aliasname>BasicConfiguration</Aliasname><Import><Parameter><FieldCollection /><StructureCollection>" &
                "<Structure><Name>CAD_SYSTEM_MAPPING</Name><FieldCollection><Field><Name>Lonely</Name><Value>NOSTRUCTURE</Value></Field></FieldCollection></Structure>" &
                "</StructureCollection><TableCollection /></Parameter></Import></Transaction></XPlm>")
            ' The lowercase "lonely" still finds the CAD ID, so the lookup ignores case, and the
            ' check fails at the load configuration instead.
            Run(Sub() MainModule.Invoke(Args("CADSYSTEM=lonely", "METHODENAME=testSuccess")), boxes)
            Assert.Equal({"Can't find Load-Configuration in GaltaRiaConfig.xml for ""CADSYSTEM=lonely"""}, boxes)
        Finally
            ' Restored in Finally so that the other tests see the sample configuration again.
            Environment.SetEnvironmentVariable("fenraTraRootDir", s_configRoot)
            Directory.Delete(root, True)
        End Try
    End Sub

    ''' <summary>
    ''' Main reads SILENTMODE from the command line: the error of a mode is logged, and with
    ''' SILENTMODE=FALSE also shown in a MsgBox (the program runs without a display here, so the
    ''' MsgBox fails and that failure is logged too).
    ''' </summary>
    <Fact>
    Public Sub Main_SilentModeFalse_ShowsTheErrorOfAMode()
        Dim silent As String = RunProgram("CADSYSTEM=ScriptEngine METHODENAME=testSuccess SCRIPTENGINEPROGID=No.Such.Engine")
        ' Without SILENTMODE the error is only logged; no MsgBox is attempted.
        Assert.Contains("Modul: InvokeViaFenraTraUtiltiesRunMacro", silent)
        Assert.Contains("Cannot create ActiveX component 'No.Such.Engine'.", silent)
        Assert.DoesNotContain("Interaction.MsgBox", silent)

        Dim shown As String = RunProgram("CADSYSTEM=ScriptEngine METHODENAME=testSuccess SCRIPTENGINEPROGID=No.Such.Engine SILENTMODE=false")
        Assert.Contains("Cannot create ActiveX component 'No.Such.Engine'.", shown)
        Assert.Contains("Interaction.MsgBox", shown)

        ' A bare SILENTMODE keeps the program silent, and the mode still runs.
        Dim bare As String = RunProgram("CADSYSTEM=ScriptEngine METHODENAME=testSuccess SCRIPTENGINEPROGID=No.Such.Engine SILENTMODE")
        Assert.Contains("Cannot create ActiveX component 'No.Such.Engine'.", bare)
        Assert.DoesNotContain("Interaction.MsgBox", bare)
    End Sub

    Private Shared Function RunProgram(arguments As String) As String
        ' Runs GaltaRia.exe under mono as a separate process; the arguments are space-separated
        ' KEY=value words.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GaltaRia.exe") & """ " & arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        ' Without DISPLAY the MsgBox cannot be shown, and the resulting failure appears in the log
        ' as Interaction.MsgBox.
        info.EnvironmentVariables.Remove("DISPLAY")
        info.EnvironmentVariables("fenraTraRootDir") = s_configRoot
        Using program As Process = Process.Start(info)
            ' Standard output is read to its end before waiting, so a full pipe cannot block the
            ' child; the wait is limited to 60 seconds.
            Dim output As String = program.StandardOutput.ReadToEnd()
            Assert.True(program.WaitForExit(60000))
            Return output
        End Using
    End Function
End Class
