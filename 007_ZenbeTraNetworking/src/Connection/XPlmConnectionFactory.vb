Namespace Connection
''' <summary>
''' Creates the connection for an accepted socket or a connected client.
''' The stream connection frames strings and byte arrays alike, so it serves every connection style.
''' </summary>
Public Class XPlmConnectionFactory
    Public Shared Function Create(ByVal client As System.Net.Sockets.TcpClient, ByVal conStyle As XPlmConnectionStyles) As IXPlmConnection
        Dim con As New FenraTraStreamConnection()
        con.Create(client)
        Return con
    End Function

    Public Shared Function Create(ByVal socket As System.Net.Sockets.Socket, ByVal conStyle As XPlmConnectionStyles) As IXPlmConnection
        Dim con As New FenraTraStreamConnection()
        con.Create(socket)
        Return con
    End Function
End Class
End Namespace
