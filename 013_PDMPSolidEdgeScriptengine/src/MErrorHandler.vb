' Appends a timestamped message to "xplm_<assembly name>.init.log" in an XPLM folder beside the
' roaming AppData folder, creating that folder as needed; any error during the write is swallowed.
Imports System.Reflection
Imports System.IO

Module MErrorHandler
    Public Sub HandleCritical(ex As Exception)
        HandleCritical(ex.ToString)
    End Sub
    Public Sub HandleCritical(message As String)
        Try
            Dim sdkLogFolder As String = String.Format("{0}\\..\\XPLM", Environment.GetEnvironmentVariable("appdata"))
            Dim assemblyName As AssemblyName = Assembly.GetAssembly(GetType(CScriptEngine)).GetName()
            Dim initFile As String = Path.Combine(sdkLogFolder, String.Format("xplm_{0}.init.log", assemblyName.Name))
            Directory.CreateDirectory(sdkLogFolder)
            File.AppendAllText(initFile, String.Format("{0} - {1}", DateTime.Now, message) + Environment.NewLine)
        Catch ex As Exception

        End Try
    End Sub
End Module
