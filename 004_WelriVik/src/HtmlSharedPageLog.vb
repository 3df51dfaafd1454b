Imports System.IO

''' <summary>
''' HTML page that several instances may share. The instance that finds no file writes the page
''' head and later ends the page; instances that find the file only add attach and detach rows.
''' </summary>
Friend Class HtmlSharedPageLog
    Inherits HtmlSimplePageLog

    Private m_attachedFile As Boolean = False

    Protected Overrides Sub StartLog(file As String)
        If Not IO.File.Exists(file) Then
            MyBase.StartLog(file)
            Return
        End If

        m_attachedFile = True
        If m_customProperties.IncludeAttachDetachMessage Then
            Dim proc As Process = Process.GetCurrentProcess()
            AppendRow(m_provider.GetDataRow("WelriVik", LogLevel, "", $"The log for {m_provider.Title} is attaching to this file ({m_provider.Version}, {proc.ProcessName}, ID: {proc.Id}), Level={LogLevel}", "enle", CurrentMethod, TimeSpan.Zero))
        End If
    End Sub

    Public Overrides Sub Close()
        If Not m_attachedFile Then
            MyBase.Close()
            Return
        End If

        ' An attached instance leaves the page end to the instance that created the file.
        If Not AllowAccess(-1) Then Return
        m_initialized = False
        m_duration.Stop()
        If m_customProperties.IncludeAttachDetachMessage Then
            AppendRow(m_provider.GetDataRow("WelriVik", LogLevel, "", $"Log detached ({m_duration.Elapsed}) for {m_provider.Title}", "enle", CurrentMethod, m_duration.Elapsed))
        End If
    End Sub
End Class
