' The CAD program that 005_GaltaRia reaches in InvokeMode TCPIP, which this machine lacks: it listens
' with 007's XPlmTcpIpServer on localhost:<SocketID>, takes the parameter list that GaltaRia sends
' and answers with a parameter list holding the request's fields and a RESULT field.
' Usage: GaltaRiaTcpPeer.exe [port (47011)] [requests to answer before it ends (0 = until killed)]
Module Program
    Private m_answered As Integer = 0

    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, Integer.Parse(args(0)), 47011)
        Dim requests As Integer = If(args.Length > 1, Integer.Parse(args(1)), 0)
        Dim server As New XPlmTcpIpServer()
        AddHandler server.ConnectionAccepted, AddressOf Answer
        server.Run("localhost", port, XPlmConnectionStyles.Request_Response)
        Console.WriteLine("GaltaRia TCP peer listens on localhost:{0}", port)
        Do While requests = 0 OrElse m_answered < requests
            Threading.Thread.Sleep(200)
        Loop
        server.Shutdown()
    End Sub

    ''' <summary>Answers the one request of a connection.</summary>
    Sub Answer(con As IXPlmConnection)
        Dim data As FenraTraDataContainer = con.GetAndRemoveData()
        Dim timer As Stopwatch = Stopwatch.StartNew()
        Do While data Is Nothing AndAlso Not con.IsClosed AndAlso timer.Elapsed.TotalSeconds < 30
            Threading.Thread.Sleep(50)
            data = con.GetAndRemoveData()
        Loop
        If data Is Nothing OrElse Not data.IsMessage Then Return
        Dim request As IParameterList = New XPlmComConnector.CXPlmUtilitiesClass().GetXmlParameterListFromXMLString3(data.Message, "Parameter")
        Console.WriteLine("Request:")
        Console.WriteLine(request.toString())
        Dim reply As IParameterList = New CParameterListClass()
        reply.FieldCollection.Update(request.FieldCollection)
        reply.FieldCollection.AddField("RESULT", String.Format("{0} done", request.FieldCollection.getItemByName2("METHODENAME")))
        con.Send(reply.toXMLString())
        Threading.Interlocked.Increment(m_answered)
    End Sub
End Module
