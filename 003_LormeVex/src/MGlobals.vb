Friend Module MGlobals
    ''' <summary>
    ''' The log4net repository that every logger of the session uses. CXPlmLog.InitializeLog4net
    ''' sets it once.
    ''' </summary>
    Friend Log4netRepository As log4net.Repository.ILoggerRepository
End Module
