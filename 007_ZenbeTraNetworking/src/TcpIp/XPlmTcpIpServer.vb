Imports System.Net.Sockets
Imports ZenbeTra.Networking.Connection

Namespace TcpIp
    ''' <summary>
    ''' A server that accepts connections and performs IXPlmConnection objects, 
    ''' that handle all data the other way around. If a new connection is accepted, 
    ''' the ConnectionAcceptedEvent is raised.
    ''' </summary>
    Public Class XPlmTcpIpServer
        Public Delegate Sub ConnectionAcceptedEventHandler(ByVal con As IXPlmConnection)
        Public Event ConnectionAccepted As ConnectionAcceptedEventHandler
        Private m_listener As TcpListener = Nothing
        Private m_run As Boolean = True
        Private m_connections As New List(Of IXPlmConnection)
        Private m_usedConnectionStyle As XPlmConnectionStyles = XPlmConnectionStyles.STRING_MESSAGES
        Private m_exceptions As New List(Of Exception)
        Private m_myLock As New Object

        Public ReadOnly Property ExceptionCount() As Integer
            Get
                Return m_exceptions.Count
            End Get
        End Property

        ''' <summary>
        ''' Returns the next exception that occurs in the server.
        ''' </summary>
        ''' <returns>Nothing, if there is no exception, an Exception instance otherwise.</returns>
        ''' <remarks>This method should be called regularly.</remarks>
        Public Function GetAndRemoveException() As Exception
            Dim e As Exception = Nothing
            SyncLock m_myLock
                If (m_exceptions.Count > 0) Then
                    e = m_exceptions(0)
                    m_exceptions.RemoveAt(0)
                End If
            End SyncLock
            Return e
        End Function

        ''' <summary>
        ''' This method starts the server, SO CALL IT ONLY ONCE!!!!
        ''' </summary>
        ''' <param name="ip">The ip-address the server should listen to.</param>
        ''' <param name="port">The port the server should listen to.</param>
        ''' <param name="conStyle">The connection style used by all tcp/ip connections.</param>
        ''' <remarks>You should only start this method once!</remarks>
        Public Sub Run(ByVal ip As String, ByVal port As Integer, ByVal conStyle As XPlmConnectionStyles)
            'Set the used connection style:
            m_usedConnectionStyle = conStyle
            'Start the listenter
            m_listener = New TcpListener(NetworkUtils.GetValidIP(ip), port)
            ' Binding errors, such as a port in use, are thrown to the caller of Run rather than
            ' queued.
            m_listener.Start()
            'New thread that will accept a new connection
            Dim thread As New Threading.Thread(New Threading.ThreadStart(AddressOf AcceptThread)) With {
                .IsBackground = True
            }
            ' A background thread does not keep the process alive.
            thread.Start()
        End Sub

        Public ReadOnly Property ConnectionCount() As Integer
            Get
                SyncLock m_myLock
                    Return m_connections.Count
                End SyncLock
            End Get
        End Property

        Public Sub Shutdown()
            Try
                ' Before Run, m_listener is Nothing; the resulting exception is queued, not
                ' thrown.
                m_listener.Stop()
                m_listener = Nothing
            Catch ex As Exception
                SyncLock m_myLock
                    m_exceptions.Add(ex)
                End SyncLock
            End Try
            'Close all connections:
            SyncLock m_myLock
                For Each con As IXPlmConnection In m_connections
                    Try
                        ' Detaching first keeps a ConnectionClosed raised during Close from
                        ' removing items while m_connections is enumerated.
                        RemoveHandler con.ConnectionClosed, AddressOf Connection_ConnectionClosed
                        con.Close()
                    Catch ex As Exception
                        m_exceptions.Add(ex)
                    End Try
                Next
                m_connections.Clear()
            End SyncLock
        End Sub

        Public Function GetConnection(ByVal idx As Integer) As IXPlmConnection
            Dim con As IXPlmConnection
            SyncLock m_myLock
                con = Nothing
                ' Indexes shift as connections close, so an index from ConnectionCount may later
                ' return Nothing or another connection.
                If (idx >= 0 And idx < m_connections.Count) Then
                    con = m_connections(idx)
                End If
                Return con
            End SyncLock
        End Function

        Private Sub AcceptThread()
            Try
                Do While (m_run)
                    'Accept a connection
                    Dim con As IXPlmConnection = XPlmConnectionFactory.Create(m_listener.AcceptSocket(), m_usedConnectionStyle)
                    'Remove all closed connections and add this one:
                    SyncLock m_myLock
                        ' The new connection is added before the purge, so one that closed already
                        ' is dropped right away.
                        m_connections.Add(con)
                        ' Closed connections are gathered first because removing from
                        ' m_connections inside its own For Each would throw.
                        Dim closeList As New List(Of IXPlmConnection)
                        For Each existingConnection As IXPlmConnection In m_connections
                            If (existingConnection.IsClosed) Then
                                closeList.Add(existingConnection)
                            End If
                        Next
                        For Each closedConnection As IXPlmConnection In closeList
                            m_connections.Remove(closedConnection)
                        Next
                    End SyncLock
                    'Handle the connection closed event:
                    AddHandler con.ConnectionClosed, AddressOf Connection_ConnectionClosed
                    ' Handlers run on the accept thread, so no further connection is accepted
                    ' until they return.
                    RaiseEvent ConnectionAccepted(con)
                Loop
            Catch ex As Exception
                ' Stopping the listener makes AcceptSocket throw, so each Shutdown queues one
                ' exception here and ends the loop.
                SyncLock m_myLock
                    m_exceptions.Add(ex)
                End SyncLock
            End Try
        End Sub

        Private Sub Connection_ConnectionClosed(ByVal e As XPlmConnectionClosedEvent)
            SyncLock m_myLock
                'Delegation registration is removed automatically
                RemoveHandler e.Connection.ConnectionClosed, AddressOf Connection_ConnectionClosed
                'Connection is removed:
                m_connections.Remove(e.Connection)
            End SyncLock
        End Sub
    End Class
End Namespace
