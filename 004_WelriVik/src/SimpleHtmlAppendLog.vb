' HTML logger that writes each entry as a table row in one file. Create overwrites the file with a
' style block, a header list and an opened pre and table. Each later write appends a row through
' WriteToFile, and Close appends the closing tags, the elapsed time and the footer, so the calls
' must run in that order to give a complete page. Info rows alternate between two backgrounds via
' m_toggle, and errors and warnings get their own classes. Enter, Leave and data dumps all go
' through WriteInfo, so they share its level gate and striping.
Imports System.Text
Imports System.IO
Imports System.Web

Friend Class SimpleHtmlAppendLog
    Inherits BaseLogImpl

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Row attributes used for striping: index 0 adds no class and index 1 adds the blu class
    ''' defined in the header style. m_toggle holds the index for the next row.
    ''' </summary>
    Private m_colors() As String = {"", " class=""blu"""}
    Private m_toggle As Integer = 0

    Public Overrides Sub Close()
        ' If the gate refuses -1, nothing is appended and the flag and timer stay as they were.
        If (Not AllowAccess(-1)) Then Return

        m_initialized = False
        m_duration.Stop()

        Dim sb = New System.Text.StringBuilder()

        ' Closes the pre and table left open at the end of the header written by Create.
        sb.AppendLine("</table></pre>")
        sb.AppendLine($"<p>{Now:yyyy'-'MM'-'dd HH:mm:ss.fff} Log end: ({m_duration.Elapsed})</p>")
        sb.AppendLine("<hr/>")
        sb.AppendLine("<p style=""text-align: center; font-size: 75%;""><b><span style=""color: #005082;"">")
        sb.AppendLine("Sample</span> Vendor Ltd</b><br/>")
        sb.AppendLine("Sample Plaza, Main Street 1<br/>")
        sb.AppendLine("12345 Sampletown, Country<br/>")
        sb.AppendLine("<a href=""https://www.vendor.example/"" target=""_blank"">www.vendor.example</a><br/>")
        sb.AppendLine($"&#169; {Now:yyyy}")
        sb.AppendLine("</p>")
        sb.AppendLine("</body>")
        sb.AppendLine("</html>")

        File.AppendAllText(m_logFile, sb.ToString())
    End Sub

    Public Overrides Function Create(file As String, level As Integer, title As String, version As String, pData As Object) As Boolean
        Try
            Dim fields = TryCast(pData, XPlmComDataTypes.IFieldCollection)

            m_customProperties.Load(fields)

            ' The check ignores case, so run.HTML is kept while run.txt becomes run.txt.html. The
            ' name is fixed before m_logFile and the temp location are derived from it.
            If (Not file.EndsWith(".html", StringComparison.InvariantCultureIgnoreCase)) Then
                file = $"{file}.html"
            End If

            m_logFile = file
            m_baseTempLocation = Path.Combine(Path.GetDirectoryName(LogFile), Path.GetFileNameWithoutExtension(LogFile))
            LogLevel = level

            Dim logDir = Path.GetDirectoryName(m_logFile)
            If (Not String.IsNullOrEmpty(logDir) AndAlso Not Directory.Exists(logDir)) Then
                Directory.CreateDirectory(logDir)
            End If

            Dim proc As Process = Process.GetCurrentProcess()
            Dim domain As System.AppDomain = AppDomain.CurrentDomain

            Dim sb = New System.Text.StringBuilder()

            sb.AppendLine("<html>")
            sb.AppendLine("<head>")
            sb.AppendLine("<style>")
            sb.AppendLine(".blu { background-color: #E0F2F7; }")
            sb.AppendLine(".err { background-color: red; color: white; }")
            sb.AppendLine(".war { background-color: yellow; }")
            sb.AppendLine("</style>")
            sb.AppendLine("</head>")
            sb.AppendLine("<body style=""font-family: Arial;"">")
            sb.AppendLine($"<h1>{title}</h1>")
            sb.AppendLine("<ul>")

            sb.AppendLine($"<li>Version: {version} ({If(Environment.Is64BitProcess, "x64", "x86")})</li>")
            sb.AppendLine($"<li>{Environment.UserName} @ {Environment.MachineName} ({Environment.OSVersion.VersionString}, {If(Environment.Is64BitOperatingSystem, "x64", "x86")})</li>")
            sb.AppendLine($"<li>{proc.ProcessName}, ID: {proc.Id}</li>")
            sb.AppendLine($"<li>Domain: {domain.FriendlyName} ({domain.Id}), {Threading.Thread.CurrentThread.GetApartmentState()}</li>")
            sb.AppendLine($"<li>{Now:yyyy'-'MM'-'dd HH:mm:ss.fff}</li>")
            sb.AppendLine($"<li>LogLevel: {LogLevel}</li>")
            sb.AppendLine("</ul>")

            sb.AppendLine("<pre><table width=""100%"">")
            sb.AppendLine("<tr bgcolor=""lightgray""><th width=""1%"">Date</th><th width=""1%"">Caller</th><th width=""1%"">Method</th><th width=""1%"">Level</th><th>Message</th></tr>")

            ' Overwrites any previous file. The table stays open for the rows that follow.
            IO.File.WriteAllText(m_logFile, sb.ToString())

            m_duration.Restart()
            m_initialized = True
            Return True
        Catch ex As Exception
            LogLevel = 0
            Throw
        End Try
    End Function

    #Region "Writes"

    Public Overrides Sub WriteError(tag As String, level As Integer, s As String)
        If (Not AllowAccess(level)) Then Return

        Try
            ' Error rows take the err class, white text on red, in place of the stripe, but the
            ' toggle still advances inside WriteToFile.
            WriteToFile(tag, level, s, " class=""err""")
        Catch ex As Exception
            m_ioFail += 1
            Throw
        End Try
    End Sub

    Public Overrides Sub WriteInfo(tag As String, level As Integer, s As String)
        If (Not AllowAccess(level)) Then Return

        Try
            WriteToFile(tag, level, s, m_colors(m_toggle))
        Catch ex As Exception
            m_ioFail += 1
            Throw
        End Try
    End Sub

    Public Overrides Sub WriteWarning(tag As String, level As Integer, s As String)
        If (Not AllowAccess(level)) Then Return

        Try
            ' Warning rows take the yellow war class in place of the stripe.
            WriteToFile(tag, level, s, " class=""war""")
        Catch ex As Exception
            m_ioFail += 1
            Throw
        End Try
    End Sub

    Public Overrides Sub WriteFormatFile(tag As String, level As Integer, format As String, file As String)
        If (Not AllowAccess(level)) Then Return

        Try
            Dim encoded As String = HttpUtility.HtmlEncode(file)
            Dim link As String = String.Format("<a href=""file:///{0}"" target=""_blank"">{1}</a>", encoded.Replace("\", "/"), encoded)

            ' format must contain {0}, which receives the whole link. The result is then written
            ' like any info row.
            WriteToFile(tag, level, String.Format(format, link), m_colors(m_toggle))
        Catch ex As Exception
            m_ioFail += 1
            Throw
        End Try
    End Sub
    #End Region

    Protected Overrides Function GetDateStamp() As String
        If (m_customProperties.IncludeDate) Then
            ' The quoted literals insert non-breaking hyphens and a non-breaking space, so the
            ' narrow date cell cannot wrap. No separator is added, because the table column
            ' already divides the fields.
            Return $"{Now:yyyy'&#8209;'MM'&#8209;'dd'&#160;'HH:mm:ss.fff}"
        Else
            Return ""
        End If
    End Function

    Private Sub WriteToFile(tag As String, level As Integer, s As String, rowStyle As String)
        ' Only the message goes through SecurityInputCheck; the stamp, tag, method and level are
        ' inserted as given. Each row ends with CRLF.
        File.AppendAllText(m_logFile, String.Format("<tr{0}><td>{1}</td><td>{2}</td><td>{3}</td><td>{4}</td><td>{5}</td></tr>{6}", rowStyle, GetDateStamp(), tag, CurrentMethod, level, BaseHtmlViewProvider.SecurityInputCheck(s), vbCrLf))

        ' The toggle advances on every row, errors and warnings included. With two entries it
        ' cycles 0, 1, 0, so two info rows swap background only when no other row falls between
        ' them.
        m_toggle += 1
        If (m_toggle >= m_colors.Length) Then
            m_toggle = 0
        End If
    End Sub

    #Region "Methods"
    Public Overrides Sub Enter(tag As String, level As Integer, name As String)
        Try
            ' Pushed before the gate, so the Finally pop in a paired Leave has an entry to remove
            ' even when the level filters out the output.
            m_methodStack.Push(name)

            If (Not AllowAccess(level)) Then Return

            ' The arrow is already escaped so that it displays as "-->". WriteInfo applies the
            ' gate again and uses the current stripe.
            WriteInfo(tag, level, "--&gt;")
        Catch ex As Exception
            m_ioFail += 1
            Throw
        End Try
    End Sub

    Public Overrides Sub Leave(tag As String, level As Integer)
        Try
            If (Not AllowAccess(level)) Then Return

            WriteInfo(tag, level, "&lt;--")
        Catch ex As Exception
            m_ioFail += 1
            Throw
        Finally
            ' Pops whatever happened above; the count check lets an unmatched Leave pass without
            ' throwing.
            If (m_methodStack.Count > 0) Then
                m_methodStack.Pop()
            End If
        End Try
    End Sub
    #End Region

    #Region "Data"

    Protected Overrides Sub WriteUsingConverter(tag As String, level As Integer, pData As Object, depth As Integer, toXml As Boolean)
        Dim proposedExt As String = Nothing
        Dim xml As String = Nothing

        If (toXml) Then
            ' proposedExt is passed to the converter, but its value is not used afterwards; depth
            ' is passed on unchanged.
            xml = XPlmDataTypeConverter.ToXmlString(pData, proposedExt, depth)
        Else
            xml = XPlmDataTypeConverter.ToString(pData, proposedExt, depth)
        End If

        ' The converted text is HTML-encoded before being wrapped in pre. It is written through
        ' WriteInfo, so the gate applies again to the level given here.
        WriteInfo(tag, level, $"<pre>{HttpUtility.HtmlEncode(xml)}</pre>")
    End Sub

    Public Overrides Function WriteObject(pData As Object, workspace As String) As String
        ' Returns an HTML fragment instead of writing a row. The gate uses m_writeObjectLevel
        ' rather than a caller's level, and both a refusal and a Nothing pData give an empty
        ' string.
        If (Not AllowAccess(m_writeObjectLevel)) Then Return ""

        If (pData Is Nothing) Then Return ""

        Dim proposedExt As String = Nothing
        ' A depth of -1 is passed here, whereas WriteUsingConverter takes its depth from its
        ' caller.
        Dim xml As String = XPlmDataTypeConverter.ToXmlString(pData, proposedExt, -1)

        Return $"<pre>{HttpUtility.HtmlEncode(xml)}</pre>"
    End Function
    #End Region
End Class
