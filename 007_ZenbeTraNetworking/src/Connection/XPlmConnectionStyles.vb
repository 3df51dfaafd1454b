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
    End Enum
End Namespace
