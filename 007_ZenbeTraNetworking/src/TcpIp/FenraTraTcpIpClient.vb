Imports ZenbeTra.Networking.Connection

Namespace TcpIp
Public Class FenraTraTcpIpClient
  ''' <summary>
  ''' On a failed connect the client is closed and the error rethrown; on success the connected
  ''' client is wrapped in the requested connection style.
  ''' </summary>
  Public Shared Function Connect(ByVal ip As String, ByVal port As Integer, ByVal conStyle As XPlmConnectionStyles) As IXPlmConnection
    Dim client As New Net.Sockets.TcpClient()
    Try
      client.Connect(NetworkUtils.GetValidIP(ip), port)
    Catch
      client.Close()
      Throw
    End Try
    Return XPlmConnectionFactory.Create(client, conStyle)
  End Function
End Class
End Namespace
