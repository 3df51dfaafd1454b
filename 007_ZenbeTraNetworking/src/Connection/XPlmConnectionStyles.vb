Namespace Connection
    ''' <summary>
    ''' Styles of the connection, used in this class: Text, bytestream, custom...
    ''' </summary>
    Public Enum XPlmConnectionStyles
        ''' <summary>
        ''' The server defaults to STRING_MESSAGES until Run sets a style.
        ''' </summary>
        CUSTOM = 0
        STRING_MESSAGES = 1
        BYTE_ARRAYS = 2
        ''' <summary>
        ''' A request sent as a string and its reply read as a string.
        ''' </summary>
        Request_Response = 3
    End Enum
End Namespace
