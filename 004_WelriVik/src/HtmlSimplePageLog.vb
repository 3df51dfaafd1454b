Imports System.IO
Imports System.Web

''' <summary>
''' HTML log on one page, laid out by the view provider that the field HtmlViewProviderVersion
''' names (v1 or v2, default v2). Create writes the page head, each entry appends one row, and
''' Close appends the end of the table, the footer and the closing tags.
''' </summary>
Friend Class HtmlSimplePageLog
    Inherits BaseLogImpl

    Protected m_provider As BaseHtmlViewProvider
    ''' <summary>
    ''' Time of the previous row since Create; each row shows the time passed since then.
    ''' </summary>
    Private m_lastRow As TimeSpan = TimeSpan.Zero

    ''' <summary>
    ''' The page scripts that fold data blocks are left out unless a derived log needs them.
    ''' </summary>
    Protected Overridable ReadOnly Property OmitScripts As Boolean = True

    Public Overrides Function Create(file As String, level As Integer, title As String, version As String, pData As Object) As Boolean
        Try
            Dim fields = TryCast(pData, XPlmComDataTypes.IFieldCollection)
            m_customProperties.Load(fields)

            If Not file.EndsWith(".html", StringComparison.InvariantCultureIgnoreCase) Then
                file = $"{file}.html"
            End If
            m_logFile = file
            m_baseTempLocation = Path.Combine(Path.GetDirectoryName(file), Path.GetFileNameWithoutExtension(file))
            LogLevel = level
            If Not String.IsNullOrEmpty(Path.GetDirectoryName(file)) Then Directory.CreateDirectory(Path.GetDirectoryName(file))

            m_provider = BaseHtmlViewProvider.Create(file, title, level, version, fields)
            m_provider.OmitScripts = OmitScripts
            m_provider.Init(file, title, level, version)
            StartLog(file)

            m_duration.Restart()
            m_initialized = True
            Return True
        Catch ex As Exception
            LogLevel = 0
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes the page head to the log file, replacing any earlier file.
    ''' </summary>
    Protected Overridable Sub StartLog(file As String)
        IO.File.WriteAllText(m_logFile, m_provider.GetHeaderBlock())
    End Sub

    ''' <summary>
    ''' The text that ends a page: the table end, the links to the next page (when nextFile is
    ''' given) and to the earlier pages, the footer and the closing tags.
    ''' </summary>
    Protected Function EndPage(nextFile As String) As String
        Return m_provider.CloseDataSection() & m_provider.AddPrevNextLinks(nextFile, nextFile IsNot Nothing) &
            m_provider.AddFooter() & m_provider.CloseDocument()
    End Function

    Public Overrides Sub Close()
        If Not AllowAccess(-1) Then Return
        m_initialized = False
        m_duration.Stop()
        File.AppendAllText(m_logFile, EndPage(Nothing))
    End Sub

    Protected Overridable Sub AppendRow(row As String)
        File.AppendAllText(m_logFile, row)
    End Sub

    Protected Sub WriteRow(tag As String, level As Integer, direction As String, msg As String, msgType As String)
        Try
            Dim elapsed As TimeSpan = m_duration.Elapsed
            AppendRow(m_provider.GetDataRow(tag, level, direction, msg, msgType, CurrentMethod, elapsed - m_lastRow))
            m_lastRow = elapsed
        Catch ex As Exception
            m_ioFail += 1
            Throw
        End Try
    End Sub

    Public Overrides Sub WriteInfo(tag As String, level As Integer, s As String)
        If AllowAccess(level) Then WriteRow(tag, level, "", s, "inf")
    End Sub

    Public Overrides Sub WriteWarning(tag As String, level As Integer, s As String)
        If AllowAccess(level) Then WriteRow(tag, level, "", s, "war")
    End Sub

    Public Overrides Sub WriteError(tag As String, level As Integer, s As String)
        If AllowAccess(level) Then WriteRow(tag, level, "", s, "err")
    End Sub

    Public Overrides Sub Enter(tag As String, level As Integer, name As String)
        ' Pushed before the level check, so Leave always has its name to pop.
        m_methodStack.Push(name)
        If AllowAccess(level) Then WriteRow(tag, level, "--&gt;", $"--&gt; {name}", "enle")
    End Sub

    Public Overrides Sub Leave(tag As String, level As Integer)
        Try
            If AllowAccess(level) Then WriteRow(tag, level, "&lt;--", $"&lt;-- {CurrentMethod}", "enle")
        Finally
            If m_methodStack.Count > 0 Then m_methodStack.Pop()
        End Try
    End Sub

    ''' <summary>
    ''' Data dumps are HTML-encoded, so their XML stays visible in the page.
    ''' </summary>
    Protected Overridable Function FormatData(s As String) As String
        Return HttpUtility.HtmlEncode(s)
    End Function

    Protected Overrides Sub WriteUsingConverter(tag As String, level As Integer, pData As Object, depth As Integer, toXml As Boolean)
        Dim ext As String = Nothing
        Dim s As String = If(toXml, XPlmDataTypeConverter.ToXmlString(pData, ext, depth), XPlmDataTypeConverter.ToString(pData, ext, depth))
        If AllowAccess(level) Then WriteRow(tag, level, "", FormatData(s), "inf")
    End Sub

    Public Overrides Function WriteObject(pData As Object, workspace As String) As String
        If Not AllowAccess(m_writeObjectLevel) OrElse pData Is Nothing Then Return ""
        Dim ext As String = Nothing
        Return $"<pre>{HttpUtility.HtmlEncode(XPlmDataTypeConverter.ToXmlString(pData, ext, -1))}</pre>"
    End Function

    Protected Overrides Function GetDateStamp() As String
        ' The view provider writes the time of each row itself.
        Return ""
    End Function
End Class
