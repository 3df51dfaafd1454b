Namespace Connection
''' <summary>
''' Raised by SendAsync so that a subscriber sends this data on the given connection.
''' </summary>
Public Class FenraTraSendDataEvent
    Property Connection As IXPlmConnection = Nothing
    Property Data As FenraTraDataContainer = Nothing
End Class
End Namespace
