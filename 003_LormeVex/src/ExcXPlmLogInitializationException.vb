''' <summary>
''' Raised when the session log cannot be initialized. It carries the messages that log4net gave
''' while reading the configuration file.
''' </summary>
Friend Class ExcXPlmLogInitializationException : Inherits Exception
    Private ReadOnly _configurationMessages As ICollection

    Public Sub New(ByVal message As String, ByVal configurationMessages As ICollection)
        Me.New(message, Nothing, configurationMessages)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception, ByVal configurationMessages As ICollection)
        MyBase.New(message, innerException)
        _configurationMessages = If(configurationMessages, New Object() {})
    End Sub

    Public ReadOnly Property ConfigurationMessages As ICollection
        Get
            Return _configurationMessages
        End Get
    End Property
End Class
