Imports System.IO

''' <summary>
''' HTML log split into pages of at most MAX_ROWS_PER_PAGE rows. For the file C:\logs\run.html
''' the pages are C:\logs\run1.html, run2.html, ..., linked by FIRST, PREV and NEXT links.
''' LogFile names the page being written.
''' </summary>
Friend Class HtmlPageLog
    Inherits HtmlSimplePageLog

    Friend Const MAX_ROWS_PER_PAGE As Integer = 1000
    Private m_rows As Integer = 0

    Protected Overrides Sub StartLog(file As String)
        m_provider.PageName = Path.GetFileNameWithoutExtension(file)
        m_logFile = Path.Combine(Path.GetDirectoryName(file), $"{m_provider.PageName}{m_provider.PageNumber}.html")
        MyBase.StartLog(m_logFile)
    End Sub

    Protected Overrides Sub AppendRow(row As String)
        If m_rows >= MAX_ROWS_PER_PAGE Then
            ' The next file name is taken before EndPage, which moves the page number on.
            Dim nextFile As String = m_provider.GetNextPageFileName()
            File.AppendAllText(m_logFile, EndPage(nextFile))
            m_logFile = Path.Combine(Path.GetDirectoryName(m_logFile), nextFile)
            File.WriteAllText(m_logFile, m_provider.GetHeaderBlock())
            m_rows = 0
        End If
        MyBase.AppendRow(row)
        m_rows += 1
    End Sub
End Class
