Namespace Connection
''' <summary>
''' Holds one complete message taken off the wire, with the connection it arrived on.
''' </summary>
Public Class FenraTraDataReceivedEvent
    Property Connection As IXPlmConnection = Nothing
    Property Data As FenraTraDataContainer = Nothing
    Property Handled As Boolean = False
End Class
End Namespace
