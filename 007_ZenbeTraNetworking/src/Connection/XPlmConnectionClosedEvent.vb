Namespace Connection
''' <summary>
''' Holds one connection in the settable property Connection, which is Nothing until set.
''' </summary>
Public Class XPlmConnectionClosedEvent
    Property Connection As IXPlmConnection = Nothing
End Class
End Namespace
