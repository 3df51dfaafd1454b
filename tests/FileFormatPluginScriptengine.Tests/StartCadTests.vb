''' <summary>
''' startCAD, called by ProgId as the SOLIDWORKS PDM add-in calls it (RunMacro2 with no documents),
''' starts the CAD program of the properties (config/cad/startcad.sh) and waits for its connection id file.
''' </summary>
Public Class StartCadTests
    Private Const PidFile As String = "/tmp/FenraTra/LocalWorkDir/cad.pid"

    <Fact>
    Public Sub StartCAD_StartsTheConfiguredCadProgramOnceUntilItIsUp()
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until File.Exists(Path.Combine(dir.FullName, "config", "cad", "startcad.sh"))
            dir = dir.Parent
        Loop
        Dim root As String = Path.Combine(Path.GetTempPath(), "FileFormatPluginScriptengine.Tests." & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(root, "xml"))
        File.WriteAllText(Path.Combine(root, "xml", "plm.xml"),
            "<Properties><Property Name=""ErrorHandlerType"">1</Property><Property Name=""TimeForCADSystemToStart"">20</Property>" &
            "<Property Name=""CreoParametricPDMPConnectionIdPIDFile"">" & PidFile & "</Property>" &
            "<Property Name=""CreoParametricPDMPStartupScript"">" & Path.Combine(dir.FullName, "config", "cad", "startcad.sh") & "</Property>" &
            "<Property Name=""CreoParametricPDMPStartupShowWindow"">False</Property></Properties>")
        Environment.SetEnvironmentVariable("fenraTraRootDir", root)
        Try
            If File.Exists(PidFile) Then File.Delete(PidFile)
            Dim utilities As IXPlmUtilities = New CXPlmUtilitiesClass()
            Dim pInput As IXPlmDocument = Nothing
            Dim pOutput As IXPlmDocument = Nothing
            utilities.RunMacro2("FileFormatPluginScriptengine.CScriptEngine", "startCAD", pInput, pOutput)
            Assert.True(File.Exists(PidFile))

            ' A CAD program that is up (its id file stands) is not started again.
            File.WriteAllText(PidFile, "running")
            utilities.RunMacro2("FileFormatPluginScriptengine.CScriptEngine", "startCAD", pInput, pOutput)
            Assert.Equal("running", File.ReadAllText(PidFile))
        Finally
            Environment.SetEnvironmentVariable("fenraTraRootDir", Nothing)
            Directory.Delete(root, True)
        End Try
    End Sub
End Class
