Imports ZenbeTra.Networking.Connection

Namespace TcpIp
Public Class FenraTraTcpIpClient
  Public Shared Function Connect(ByVal ip As String, ByVal port As Integer, ByVal conStyle As FenraTraConnectionStyles) As IXPlmConnection
    Dim client As New Net.Sockets.TcpClient()
    client.Connect(NetworkUtils.GetValidIP(ip), port)
    Return FenraTraConnectionFactory.Create(client, conStyle)
  End Function
End Class
End Namespace
