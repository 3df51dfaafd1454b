''' <summary>
''' Public front of the session log: GetLog starts it on the first call.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public NotInheritable Class CXPlmLogFactory
    ''' <summary>
    ''' Prepares log4net for the session before the configuration file is read: a missing
    ''' property prints as nothing instead of "(null)", and the property xplm_application names
    ''' this process, to tell sessions apart in a shared file.
    ''' </summary>
    Friend Shared Sub InitXPlmApplication()
        log4net.Util.SystemInfo.NullText = ""
        Dim lProcess As Process = Process.GetCurrentProcess()
        log4net.GlobalContext.Properties("xplm_application") = String.Format("{0} ({1})", lProcess.ProcessName, lProcess.Id)
    End Sub

    ''' <summary>
    ''' The session log, which also implements IWelriVik. The first call reads the configuration
    ''' file (log4net.config in the root folder) and configures log4net.
    ''' </summary>
    Public Shared Function GetLog() As IXPlmLog
        Return CXPlmLog.GetInstance()
    End Function
End Class
