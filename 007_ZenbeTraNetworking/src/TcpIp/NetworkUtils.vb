Namespace TcpIp
Public Class NetworkUtils
  ''' <summary>
  ''' Returns the address for an ip or a host name ("localhost" and the like); an IPv4 address is preferred.
  ''' </summary>
  Public Shared Function GetValidIP(ByVal ip As String) As Net.IPAddress
    Dim address As Net.IPAddress = Nothing
    If Net.IPAddress.TryParse(ip, address) Then Return address
    Dim addresses As Net.IPAddress() = Net.Dns.GetHostAddresses(ip)
    For Each candidate As Net.IPAddress In addresses
      If candidate.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then Return candidate
    Next
    Return addresses(0)
  End Function
End Class
End Namespace
