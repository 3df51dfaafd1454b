Imports System.IO

''' <summary>
''' Writes the errors of the log itself to an error file (FileName), since the log cannot report
''' them. A handler writes at most imMaxMessages messages; 0 means no limit.
''' </summary>
Friend Class CXPlmLogLogErrorHandler
    Private Shared ReadOnly _fileName As String = Path.Combine(Path.GetTempPath(), "LormeVex.errors.log")
    Private Shared ReadOnly _lock As New Object
    Private ReadOnly _maxMessages As Integer
    Private _count As Integer = 0

    Public Sub New()
        Me.New("LormeVex", 0)
    End Sub

    Public Sub New(ByVal imSource As String, ByVal imMaxMessages As Integer)
        Source = imSource
        _maxMessages = imMaxMessages
    End Sub

    ''' <summary>Printed with every message, e.g. "Initialization" or "Appender 'File'".</summary>
    Public Property Source As String

    Public Shared ReadOnly Property FileName As String
        Get
            Return _fileName
        End Get
    End Property

    Public Sub WriteError(ByVal imMessage As String, Optional ByVal imException As Exception = Nothing)
        Write("ERROR", imMessage, imException)
    End Sub

    Public Sub WriteWarning(ByVal imMessage As String, Optional ByVal imException As Exception = Nothing)
        Write("WARN", imMessage, imException)
    End Sub

    Private Sub Write(ByVal imKind As String, ByVal imMessage As String, ByVal imException As Exception)
        SyncLock _lock
            If _maxMessages > 0 AndAlso _count >= _maxMessages Then Return
            _count += 1
            Try
                File.AppendAllText(_fileName, String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1} [{2}] {3}{4}{5}",
                    Now, imKind, Source, imMessage, If(imException Is Nothing, "", ": " & imException.ToString()), Environment.NewLine))
            Catch ex As Exception
                ' The error file is the last resort; nothing is left to report a failure to.
            End Try
        End SyncLock
    End Sub
End Class

''' <summary>
''' The error handler that CXPlmLog gives each log4net appender.
''' </summary>
Friend Class CXPlmLogLogErrorHandler_Log4net
    Inherits CXPlmLogLogErrorHandler
    Implements log4net.Core.IErrorHandler

    Public Sub New(ByVal imSource As String, ByVal imMaxMessages As Integer)
        MyBase.New(imSource, imMaxMessages)
    End Sub

    Public Sub [Error](message As String, e As Exception, errorCode As log4net.Core.ErrorCode) Implements log4net.Core.IErrorHandler.Error
        WriteError(String.Format("{0} ({1})", message, errorCode), e)
    End Sub

    Public Sub [Error](message As String, e As Exception) Implements log4net.Core.IErrorHandler.Error
        WriteError(message, e)
    End Sub

    Public Sub [Error](message As String) Implements log4net.Core.IErrorHandler.Error
        WriteError(message)
    End Sub
End Class
