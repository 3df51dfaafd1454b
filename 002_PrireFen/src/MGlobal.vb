Module MGlobal

    Enum fenratraLogLevels
        ErrorLevel = 1
        EnterLeaveLevel = 10
        InfoLevel = 100
        DebugLevel = 1000
    End Enum

    Public fenratraApp As FenraTraComConnector.CXPlmComApplication
    Public errorMessage As String
    ''' <summary>
    ''' 0 shows a message box, 1 stores the text in errorMessage, and other values drop it silently.
    ''' </summary>
    Public errorHandlerType As Long
    Public fenratraLogger As WelriVik.ILogManager = Nothing
    Public fenratraLoggerTag As String = "FenraTraSolidEdgeCSE"


End Module
