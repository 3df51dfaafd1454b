Namespace Connection
Friend Class FenraTraStreamConnection
  Implements IXPlmConnection, IDisposable
#Region "Variables"
  ''' <summary>
  ''' Size of one Receive call; longer messages are put together across several reads.
  ''' </summary>
  Private Const BUFFER_SIZE As Integer = 8192

  Private m_isClosed As Boolean = False
  ''' <summary>
  ''' Errors from Close, the receiver thread and Send are collected here instead of thrown, and
  ''' GetAndRemoveException drains them oldest first.
  ''' </summary>
  Private m_exceptions As New List(Of System.Exception)
  ''' <summary>
  ''' Queue of complete messages: the receiver thread appends and the getters read, each under a
  ''' SyncLock on this list.
  ''' </summary>
  Private m_receivedData As New List(Of FenraTraDataContainer)
  Private m_client As System.Net.Sockets.TcpClient = Nothing
  Private m_socket As System.Net.Sockets.Socket = Nothing
  Private m_enc As New System.Text.UTF8Encoding(False)
  ''' <summary>
  ''' Keeps the receiver loop running; it is cleared by Close, by a zero-byte read and by any
  ''' receive error.
  ''' </summary>
  Private m_run As Boolean = True
  ''' <summary>
  ''' Both endpoint strings are filled only by the TcpClient overload of Create and stay Nothing
  ''' after the Socket overload.
  ''' </summary>
  Private m_externalEndpoint As String = Nothing
  Private m_localEndpoint As String = Nothing
#End Region

#Region "Properties"
  Public ReadOnly Property ExceptionCount As Integer Implements IXPlmConnection.ExceptionCount
    Get
      Return m_exceptions.Count
    End Get
  End Property
  Public ReadOnly Property ID As String Implements IXPlmConnection.ID
  Public ReadOnly Property IsClosed As Boolean Implements IXPlmConnection.IsClosed
    Get
      Return m_isClosed
    End Get
  End Property
  Public ReadOnly Property MessageCount As Integer Implements IXPlmConnection.MessageCount
    Get
      Return m_receivedData.Count
    End Get
  End Property
#End Region

  Public Sub New()
    ' Each instance gets a fresh GUID string, so IDs differ between connections.
    _ID = System.Guid.NewGuid().ToString()
  End Sub

  ''' <summary>
  ''' Close can be called more than once: each step checks for Nothing and records failures instead
  ''' of throwing, and ConnectionClosed is raised on every call.
  ''' </summary>
  Public Sub Close() Implements IXPlmConnection.Close
    m_run = False
    Try
      ' The client and the socket are closed in separate steps because the Socket overload of
      ' Create sets no client.
      If m_client IsNot Nothing Then m_client.Close()
    Catch ex As Exception
      m_exceptions.Add(ex)
    End Try
    m_client = Nothing

    Try
      If m_socket IsNot Nothing Then m_socket.Close()
    Catch ex As Exception
      m_exceptions.Add(ex)
    End Try
    m_socket = Nothing

    m_isClosed = True
    RaiseEvent ConnectionClosed(New XPlmConnectionClosedEvent With {.Connection = Me})
  End Sub

#Region "Create"
  Public Sub Create(byVal client As System.Net.Sockets.TcpClient) Implements IXPlmConnection.Create
    m_client = client
    m_socket = client.Client
    ' Formatting through "{0}" turns the endpoint into text, and a Nothing endpoint becomes an
    ' empty string.
    m_externalEndpoint = String.Format("{0}", m_socket.RemoteEndPoint)
    m_localEndpoint = String.Format("{0}", m_socket.LocalEndPoint)
    Dim thread As New System.Threading.Thread(AddressOf Me.ReceiverThread)
    ' As a background thread, the receiver does not keep the process alive.
    thread.IsBackground = True
    thread.Start()
  End Sub

  Public Sub Create(byVal socket As System.Net.Sockets.Socket) Implements IXPlmConnection.Create
    m_socket = socket
    Dim thread As New System.Threading.Thread(AddressOf Me.ReceiverThread)
    thread.IsBackground = True
    thread.Start()
  End Sub
#End Region

#Region "Receiver"
  ''' <summary>
  ''' Each frame is a 4-byte length prefix in BitConverter byte order, followed by that many payload
  ''' bytes; expectedLength is -1 while the prefix for the next frame is still unread.
  ''' </summary>
  Private Sub ReceiverThread()
    Dim pendingBytes As New List(Of Byte)
    Dim buf(BUFFER_SIZE - 1) As byte
    Dim expectedLength as Integer = -1
    Do While m_run
      Try
        Array.Clear(buf, 0, BUFFER_SIZE)
        Dim read As Integer = m_socket.Receive(buf)
        ' A zero-byte read means the peer has shut the connection, so receiving stops and Close
        ' runs below.
        If read = 0 Then
          m_run = False
          Exit Do
        End If

        For idx As Integer = 0 To read - 1
          pendingBytes.Add(buf(idx))
        Next

        Do
          ' Example: after one read of 10 bytes whose prefix holds 6, expectedLength becomes 6 and
          ' 6 bytes remain, so the next step emits the message.
          If pendingBytes.Count >= 4 And expectedLength = -1 Then
            expectedLength = BitConverter.ToInt32(pendingBytes.ToArray(), 0)
            pendingBytes.RemoveRange(0, 4)
            ' A negative prefix means the stream is corrupt; the catch below records the error and
            ' stops the receiver.
            If expectedLength < 0 Then
              Throw New System.IO.InvalidDataException(String.Format("Invalid message length: {0}.", expectedLength))
            End If
          End If
          ' A prefix of 0 passes this test at once and yields a message with an empty payload.
          If pendingBytes.Count >= expectedLength And expectedLength <> -1 Then
            dim messageBytes As New List(Of Byte)
            For idx As Integer = 0 To expectedLength - 1
              messageBytes.Add(pendingBytes(idx))
            Next
            pendingBytes.RemoveRange(0, expectedLength)
            expectedLength = -1

            Dim received As New FenraTraDataContainer(messageBytes.ToArray())
            SyncLock m_receivedData
              m_receivedData.Add(received)
            End SyncLock
            ' The message is queued before the event is raised, so handlers, which run on this
            ' receiver thread, can already fetch it with GetAndRemoveData.
            RaiseEvent DataReceived(New FenraTraDataReceivedEvent() with { .Connection = Me, .Data = received })
          End If
        Loop While expectedLength = -1 And pendingBytes.Count >= 4
      Catch ex As Exception
        ' Any failure ends receiving, including the one raised when Close shuts the socket under a
        ' pending Receive.
        m_exceptions.Add(ex)
        m_run = False
      End Try
    Loop

    ' Close runs on the receiver thread, so ConnectionClosed handlers run on this thread too.
    Close()
  End Sub
#End Region
#Region "Send"
  Public Function Send(byVal msg As String) As Boolean Implements IXPlmConnection.Send
    Return Send(m_enc.GetBytes(msg))
  End Function

  Public Function Send(byVal buf As Byte()) As Boolean Implements IXPlmConnection.Send
    If m_socket Is Nothing Then Return False
    ' The frame uses the same layout the receiver parses. Example: a 3-byte payload becomes a
    ' 7-byte buffer whose first 4 bytes hold 3.
    Dim lengthPrefix As Byte() = BitConverter.GetBytes(buf.Length)
    Dim buffer( lengthPrefix.Length + buf.Length -1 ) As Byte
    lengthPrefix.CopyTo(buffer, 0)
    ' Offset 4 matches the prefix length, because BitConverter.GetBytes of an Integer always
    ' returns 4 bytes.
    buf.CopyTo(buffer, 4)

    ' Send returns False only when there is no socket; a short write is recorded as an exception
    ' and True is still returned.
    Dim sent As Integer = m_socket.Send(buffer)
    If sent <> buffer.Length Then
      m_exceptions.Add(new Exception(String.Format("Error writing data: {0}/{1}.", sent, buf.Length)))
    End If

    Return True
  End Function

  ''' <summary>
  ''' Picks the byte or the UTF-8 path from the container's kind and returns False when it is
  ''' neither.
  ''' </summary>
  Public Function Send(byVal data As FenraTraDataContainer) As Boolean Implements IXPlmConnection.Send
    If data.IsBuffer Then
      Return Send(data.Buffer)
    ElseIf Data.IsMessage Then
      Return Send(data.Message)
    Else
      Return false
    End If
  End Function
  ''' <summary>
  ''' The SendAsync overloads write nothing to the socket; they only raise SendData, so nothing is
  ''' sent unless a subscriber handles the event.
  ''' </summary>
  Public Sub SendAsync(byVal buf As Byte()) Implements IXPlmConnection.SendAsync
    RaiseEvent SendData(New FenraTraSendDataEvent() with { .Connection = Me, .Data = new FenraTraDataContainer(buf) })
  End Sub
  Public Sub SendAsync(byVal msg As String) Implements IXPlmConnection.SendAsync
    RaiseEvent SendData(New FenraTraSendDataEvent() with { .Connection = Me, .Data = new FenraTraDataContainer(msg) })
  End Sub
  Public Sub SendAsync(byVal data As FenraTraDataContainer) Implements IXPlmConnection.SendAsync
    RaiseEvent SendData(New FenraTraSendDataEvent() with { .Connection = Me, .Data = data })
  End Sub
#End Region

#Region "Getter"
  ''' <summary>
  ''' Returns the oldest received message and removes it, or Nothing when the queue is empty.
  ''' </summary>
  Public Function GetAndRemoveData() As FenraTraDataContainer Implements IXPlmConnection.GetAndRemoveData
    Dim nextData As FenraTraDataContainer = Nothing
    SyncLock m_receivedData
      If m_receivedData.Count > 0 Then
        nextData = m_receivedData.Item(0)
        m_receivedData.RemoveAt(0)
      End If
    End SyncLock
    return nextData
  End Function
  Public Function GetAndRemoveException() As System.Exception Implements IXPlmConnection.GetAndRemoveException
    Dim nextException As System.Exception = Nothing
    If m_exceptions.Count > 0 Then
      nextException = m_exceptions.Item(0)
      m_exceptions.RemoveAt(0)
    End If
    Return nextException
  End Function

  ''' <summary>
  ''' Reads a message without removing it; an index out of range gives Nothing.
  ''' </summary>
  Public Function GetData(byVal idx As Integer) As FenraTraDataContainer Implements IXPlmConnection.GetData
    Dim data As FenraTraDataContainer = Nothing
    SyncLock m_receivedData
      If idx >= 0 And idx < m_receivedData.Count Then
        data = m_receivedData.Item(idx)
      End If
    End SyncLock
    Return data
  End Function
  Public Function GetExternalEndpointInfo() As String Implements IXPlmConnection.GetExternalEndpointInfo
    Return m_externalEndpoint
  End Function

  Public Function GetLocalEndpointInfo() As String Implements IXPlmConnection.GetLocalEndpointInfo
    Return m_localEndpoint
  End Function
#End Region

#Region "Helper"
  Public Function WaitForData(byVal timeout As Integer) As FenraTraDataContainer Implements IXPlmConnection.WaitForData
    Return Nothing
  End Function
  Public Function WaitForData() As FenraTraDataContainer Implements IXPlmConnection.WaitForData
    Return Nothing
  End Function
#End Region

#Region "IDisposable Support"
  Public Event ConnectionClosed As IXPlmConnection.ConnectionClosedEventHandler Implements IXPlmConnection.ConnectionClosed
  Public Event DataReceived As IXPlmConnection.DataReceivedEventHandler Implements IXPlmConnection.DataReceived
  Public Event SendData As IXPlmConnection.SendDataEventHandler Implements IXPlmConnection.SendData

  Private disposedValue As Boolean ' To detect redundant calls

  ' IDisposable
  Protected Overridable Sub Dispose(disposing As Boolean)
    ' Only the first Dispose closes the connection, and later calls do nothing.
    If Not Me.disposedValue Then
      Me.Close()
    End If
    Me.disposedValue = True
  End Sub

  ' This code added by Visual Basic to correctly implement the disposable pattern.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
    Dispose(True)
  End Sub
#End Region

End Class
End Namespace
