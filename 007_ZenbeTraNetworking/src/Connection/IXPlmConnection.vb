Imports System.Net.Sockets


Namespace Connection
    ''' <summary>
    ''' The interface that devines the notion of a connection.
    ''' </summary>
    Public Interface IXPlmConnection
        Inherits IDisposable
        ''' <summary>
        ''' Contains the information, if the connection is connected.
        ''' </summary>
        ReadOnly Property IsClosed() As Boolean

        ''' <summary>
        ''' Contains an arbitrary id for this connection.
        ''' </summary>
        ReadOnly Property ID() As String

        ''' <summary>
        ''' Returns the actual number of messages in the internal message queue.
        ''' </summary>
        ReadOnly Property MessageCount() As Integer

        ''' <summary>
        ''' Returns the actual number of exceptions.
        ''' </summary>
        ReadOnly Property ExceptionCount() As Integer

        ''' <summary>
        ''' Returns the next message in the message queue, or nothing if there is none.
        ''' The message is removed from the queue.
        ''' </summary>
        Function GetAndRemoveData() As FenraTraDataContainer

        ''' <summary>
        ''' Returns the message at the given index. No message is removed.
        ''' </summary>
        ''' <param name="idx">The index of the message.</param>
        Function GetData(ByVal idx As Integer) As FenraTraDataContainer

        ''' <summary>
        ''' Sends a message.
        ''' </summary>
        ''' <param name="data">The message to send.</param>
        ''' <returns>True if this method blocks until the send process has finished, false otherwise.</returns>
        Function Send(ByVal data As FenraTraDataContainer) As Boolean

        ''' <summary>
        ''' Sends a message. NOTE: Use simple, short messages, or use the extended message class: FenraTraDataContainer.
        ''' </summary>
        ''' <param name="msg">The message to send.</param>
        ''' <returns>True if this method blocks until the send process has finished, false otherwise.</returns>
        Function Send(ByVal msg As String) As Boolean

        ''' <summary>
        ''' Sends data data to the client. Use simple data, or use the extended data class: FenraTraDataContainer.
        ''' </summary>
        ''' <param name="buf">The data to send.</param>
        ''' <returns>True if this method blocks until the send process has finished, false otherwise.</returns>
        Function Send(ByVal buf() As Byte) As Boolean

        ''' <summary>
        ''' Sends the given message asyncronous. This does not block the call.
        ''' </summary>
        ''' <param name="data">The message to send.</param>
        Sub SendAsync(ByVal data As FenraTraDataContainer)


        ''' <summary>
        ''' Sends the given message asyncronous. This does not block the call.
        ''' </summary>
        ''' <param name="msg">The message to send.</param>
        Sub SendAsync(ByVal msg As String)


        ''' <summary>
        ''' Sends the given message asyncronous. This does not block the call.
        ''' </summary>
        ''' <param name="buf">The data to send.</param>
        Sub SendAsync(ByVal buf() As Byte)


        ''' <summary>
        ''' A function the initialize the connection using an existing socket.
        ''' </summary>
        ''' <param name="socket">The existing socket to be associated with this connection.</param>
        Sub Create(ByVal socket As Socket)


        ''' <summary>
        ''' A function the initialize the connection using an existing TcpClient.
        ''' </summary>
        ''' <param name="client">The existing TcpClient to be associated with this connection.</param>
        Sub Create(ByVal client As TcpClient)


        ''' <summary>
        ''' Initiates the close of the connection.
        ''' </summary>
        Sub Close()


        ''' <summary>
        ''' Returns the next available exception (or nothing), if it exists. The exception is removed from the queue.
        ''' </summary>
        Function GetAndRemoveException() As Exception

        ''' <summary>
        ''' This method can be called to wait for available data. The call will block until a message becomes available or the timeout occurs. Returns with Nothing then. 
        ''' (if the connection will be closed, there will be returned nothing too)
        ''' If there is data, the next message is returned. This method can only be used, if there is _no other_ code that removes messages from the
        ''' queue of the connection.
        ''' 
        ''' NOTE: Do not use the negative timeouts Timeout.Infinite or Timeout.Infinte, unless you make sure that the connection will be completed
        ''' and is closed at some time by another thread. 
        ''' 
        ''' NOTE: Thead unsafe.
        ''' 
        ''' </summary>
        ''' <param name="timeout">
        ''' A milliseconds timer, &lt; 0 or higher than Integer.MaxValue waits forever until a message becomes available.
        ''' A value &gt;= 0 and &lt; Integer.MaxValue waits at least and maximum the given milliseconds.
        ''' </param>
        ''' <returns>Nothing, if a timeout occurs - otherwise the next message in the queue - the latter one is removed from the queue!</returns>
        Function WaitForData(ByVal timeout As Integer) As FenraTraDataContainer

        ''' <summary>
        ''' This method calls WaitForData(...). It just waits infinitely. 
        ''' </summary>
        ''' <returns>See WaitForData.</returns>
        Function WaitForData() As FenraTraDataContainer

        ''' <summary>
        ''' Returns the ip and port of the socket (the client).
        ''' </summary>
        Function GetExternalEndpointInfo() As String

        ''' <summary>
        ''' Returns the local ip and port.
        ''' </summary>
        Function GetLocalEndpointInfo() As String

        ''' <summary>
        ''' The event handler, that will be called when the connection closes or when it fails.
        ''' It will be called _on another thread_. <br/>
        ''' <strong>Do not call back into the thread or use locks if you want to avoid dead locks!</strong>
        ''' </summary>
        ''' <param name="e">The event class.</param>
        Delegate Sub ConnectionClosedEventHandler(ByVal e As XPlmConnectionClosedEvent)

        ''' <summary>
        ''' The event handler, that will be called when data arrives from the sockets.
        ''' It will be called _on an arbitrary thread_. <br/>
        ''' <strong>Do not call back into the thread or use locks if you want to avoid dead locks!</strong>
        ''' </summary>
        ''' <param name="e">The event class.</param>
        Delegate Sub DataReceivedEventHandler(ByVal e As FenraTraDataReceivedEvent)

        ''' <summary>
        ''' The event handler, that will be called when data is sent via the sockets.
        ''' It will be called _on an arbitrary thread_. <br/>
        ''' <strong>Do not call back into the thread or use locks if you want to avoid dead locks!</strong>
        ''' </summary>
        ''' <param name="e">The event class.</param>
        Delegate Sub SendDataEventHandler(ByVal e As FenraTraSendDataEvent)

        ''' <summary>
        ''' Is fired when data is received. You can add the handler using the standard framework mechanisms.
        ''' </summary>
        Event DataReceived As DataReceivedEventHandler
        ''' <summary>
        ''' Is fired when data was sent. You can add the handler using the standard framework mechanisms.
        ''' </summary>
        Event SendData As SendDataEventHandler
        ''' <summary>
        ''' Is fired when the connection is closed. You can add the handler using the standard framework mechanisms.
        ''' </summary>
        Event ConnectionClosed As ConnectionClosedEventHandler
    End Interface
End Namespace
