Namespace Connection
''' <summary>
''' One message or data block, as sent and received by a connection.
''' A block received from the socket counts as a message too when it is valid UTF-8, the encoding that strings are sent in.
''' </summary>
Public Class FenraTraDataContainer
    Private Shared ReadOnly m_enc As New System.Text.UTF8Encoding(False, True)

    ReadOnly Property Buffer As Byte() = Nothing
    ReadOnly Property Message As String = Nothing

    Public Sub New(ByVal buf As Byte())
        _Buffer = buf
        Try
            _Message = m_enc.GetString(buf)
        Catch ex As System.Text.DecoderFallbackException
            _Message = Nothing
        End Try
    End Sub

    Public Sub New(ByVal msg As String)
        _Message = msg
    End Sub

    ReadOnly Property IsBuffer As Boolean
        Get
            Return _Buffer IsNot Nothing
        End Get
    End Property

    ReadOnly Property IsMessage As Boolean
        Get
            Return _Message IsNot Nothing
        End Get
    End Property
End Class
End Namespace
