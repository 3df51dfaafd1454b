Module MGlobal

    Enum fenratraLogLevels
        ErrorLevel = 1
        EnterLeaveLevel = 10
        InfoLevel = 100
        DebugLevel = 1000
    End Enum

    ''' <summary>
    ''' The log levels and the priorities of the messages that CMainModule hands to fenratraLogger.
    ''' </summary>
    Enum EnumLogLevel
        LogLevel_Error = 1
    End Enum

    Enum EnumLogPriority
        LogPriority_Error = 1
        LogPriority_Info = 100
        LogPriority_Parameter = 1000
    End Enum

    Public fenratraApp As XPlmComConnector.CXPlmComApplication
    Public errorMessage As String
    ''' <summary>
    ''' 0 shows a message box, 1 stores the text in errorMessage, and other values drop it silently.
    ''' </summary>
    Public errorHandlerType As Long
    Public fenratraLogger As WelriVik.LogManager = Nothing
    Public fenratraLoggerTag As String = "FenraTraSolidEdgeCSE"


End Module
