' Restyles the inherited HTML log page as a two-column table, with context on the left and the
' message on the right. It inherits paging links, GetNextPageFileName and CloseDocument unchanged.
' Row classes are bare names that GetDataRow wraps into one class attribute itself. Each message
' gets its own pre, so CloseDataSection closes only the table, and the environment summary becomes
' one " | "-separated context line.
Imports System.Text

Friend Class HtmlViewProvider2
    Inherits HtmlViewProvider1

#Region "Constructor"

    Public Sub New()
    End Sub

#End Region


#Region "Protected Properties"

    ''' <summary>
    ''' Bare class names rather than whole attributes; the inherited m_toggle still alternates
    ''' between them.
    ''' </summary>
    Protected Overrides Function GetColors() As List(Of String)
        Return New List(Of String) From {"rowa", "rowb"}
    End Function

#End Region

#Region "Public Methods"

    Public Overrides Function GetHeaderBlock() As String
        Dim sb As New StringBuilder
        sb.AppendLine("<html>")
        sb.AppendLine("<head>")
        sb.AppendLine(String.Format("<title>{0:HH:mm:ss.fff} | {1} {2}</title>", StartDate, PageName, PageNumber))

        sb.AppendLine("<style>")
        sb.AppendLine("body { font-family: Arial; }")
        sb.AppendLine("pre { font-family: Arial; margin: 0; }")
        sb.AppendLine("td { padding: 0; text-align: left; vertical-align: top; white-space: nowrap; }")
        sb.AppendLine(".contextline { font-size: 75%; color: gray; margin: 0; white-space: nowrap; }")
        sb.AppendLine(".titleline { font-size: 125%; font-weight: bold; margin: 0; margin-bottom: 10; }")
        sb.AppendLine(".contextcell { font-size: 70%; color: gray; padding-left: 3; padding-right: 3; }")
        sb.AppendLine(".datacell { font-size: 95%; padding: 0; }")
        sb.AppendLine(".logtable { cellspacing: 0; width: 100%; }")
        sb.AppendLine(".rowa { background-color: #FFFFFF; }")
        sb.AppendLine(".rowb { background-color: #F1FBFF; }")
        sb.AppendLine(".war { background-color: #FDECA9; }")
        sb.AppendLine(".err { background-color: #FFAEAE; }")
        sb.AppendLine(".enle { color: purple; font-style: italic; font-weight: bold; }")
        sb.AppendLine(".xplmbluefore { color: #005082; }")
        sb.AppendLine(".xplmblueback { background-color: #005082; color: white; }")
        sb.AppendLine(".loghead { padding: 5; font-weight: normal; text-align: left; }")
        sb.AppendLine(".enterleave { color: purple; font-style: italic; font-weight: bold; }")
        sb.AppendLine(".collapsible { cursor: pointer; }")
        sb.AppendLine(".content { display: block; background-color: #f1f1f1; }")
        sb.AppendLine(".links { text-align: center; }")
        sb.AppendLine(".footer { text-align: center; font-size: 75%; }")
        sb.AppendLine(".minwidth { width: 1%; }")
        sb.AppendLine("</style>")

        sb.AppendLine("</head>")
        sb.AppendLine("<body>")
        sb.AppendLine(String.Format("<p class=""contextline"">{0}</p>", HeaderBlock))

        ' Shows Title unless it is empty or "Untitled" in any case, and otherwise the process
        ' name. loggerDesc records the source, so Title "untitled" gives the process name and
        ' "ProcessName".
        Dim loggerName As String = Nothing
        Dim loggerDesc As String = Nothing
        If Not String.IsNullOrEmpty(Title) AndAlso
                Not "Untitled".Equals(Title, StringComparison.InvariantCultureIgnoreCase) Then

            loggerName = Title
            loggerDesc = "Title"
        End If
        If String.IsNullOrEmpty(loggerName) Then
            Dim cp As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess()
            loggerName = cp.ProcessName
            loggerDesc = "ProcessName"
        End If

        sb.AppendLine("<table width=""100%""><tr>")
        sb.AppendLine(String.Format("<td class=""titleline xplmbluefore"" fenratra.title=""{0}"" fenratra.usingtitle=""{1}"">{2}</td>", Title, loggerDesc, loggerName))
        ' The back link sits in the title row beside the name and points to page PageNumber-1.
        If PageNumber > 1 Then
            sb.AppendLine(String.Format("<td class=""links"">{0} | <a href=""{1}{2}.html#next""> &lt; PREV</a></td>", m_firstPageLink, PageName, PageNumber - 1))
        End If
        sb.AppendLine("</tr></table>")

        ' The table stays open for rows until CloseDataSection.
        sb.AppendLine("<table class=""logtable"">")
        sb.AppendLine("<tr><th class=""loghead xplmblueback minwidth"">Context</th><th class=""loghead xplmblueback"">Message</th></tr>")

        Return sb.ToString
    End Function


    ''' <summary>
    ''' Joins the items in fixed order with " | ". Version is skipped when it is empty or "unknown"
    ''' in any case, and the File value closes the line.
    ''' </summary>
    Protected Overrides Function CreateHeaderBlock() As String

        Dim cp As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess()
        Dim ad As AppDomain = AppDomain.CurrentDomain
        Dim currentThread As System.Threading.Thread = System.Threading.Thread.CurrentThread

        Dim items As New List(Of String)
        items.Add(String.Format("{0:yyyy'-'MM'-'dd HH:mm:ss.fff}", StartDate))
        items.Add(String.Format("LogLevel={0}", LogLevel))
        If Not String.IsNullOrEmpty(Version) AndAlso
                Not "unknown".Equals(Version, StringComparison.InvariantCultureIgnoreCase) Then

            items.Add(Version)
        End If
        items.Add(String.Format("{0} @ {1}", Environment.UserName, Environment.MachineName))
        items.Add(String.Format("{0}, ID: {1} ({2})", cp.ProcessName, cp.Id, If(Environment.Is64BitProcess, "x64", "x86")))
        items.Add(String.Format("{0} ({1})",
            Environment.OSVersion.VersionString, If(Environment.Is64BitOperatingSystem, "x64", "x86")))
        items.Add(String.Format("Domain: {0} ({1}), {2}", ad.FriendlyName, ad.Id, currentThread.GetApartmentState))
        items.Add(File)

        Return String.Join(" | ", items)
    End Function


    ''' <summary>
    ''' Compares msgType case-sensitively. "inf" gives the current alternating class, "enle" adds
    ''' enle to it (for example "rowb enle"), and any other value is used as the class, so war and
    ''' err rows lose the alternating background.
    ''' </summary>
    Public Overrides Function GetDataRow(tag As String, level As Integer, direction As String,
                msg As String, msgType As String, currMethod As String, delta As TimeSpan) As String

        Dim rowClass As String = Nothing
        If msgType.Equals("inf") Then
            rowClass = m_colors(m_toggle)
        ElseIf msgType.Equals("enle") Then
            rowClass = String.Format("{0} enle", m_colors(m_toggle))
        Else
            rowClass = msgType
        End If

        ' Advances for every row, whatever its type, so the shading keeps alternating across all
        ' rows.
        m_toggle += 1
        If m_toggle >= m_colors.Count Then
            m_toggle = 0
        End If

        ' A method named "Unknown" in any case is left out of the visible cell but still written
        ' to the row attribute. A null currMethod does not match and prints " ()".
        Dim methodSuffix As String = Nothing
        If "Unknown".Equals(currMethod, StringComparison.InvariantCultureIgnoreCase) Then
            methodSuffix = ""
        Else
            methodSuffix = String.Format(" ({0})", currMethod)
        End If

        Dim sb As New StringBuilder
        sb.Append(String.Format("<tr class=""{0}"" fenratra.method=""{1}"">",
            rowClass, currMethod))
        ' For example, tag "Core", level 2, method "Load" and a delta of 1.5 s give "(1.50
        ' s)<br/>Core (2) (Load)". The date stays on one line through the td nowrap style.
        sb.Append(String.Format("<td class=""contextcell"">{0:yyyy-MM-dd HH:mm:ss.fff} ({1:f} s)<br/>{2} ({3}){4}</td>",
            Now(), delta.TotalSeconds, tag, level, methodSuffix))
        ' Only the message passes through SecurityInputCheck, and the per-cell pre keeps its line
        ' breaks.
        sb.Append(String.Format("<td class=""datacell""><pre>{0}</pre></td>", SecurityInputCheck(msg)))
        sb.AppendLine("</tr>")

        Return sb.ToString
    End Function


    ''' <summary>
    ''' Closes only the table, since each message already closed its own pre.
    ''' </summary>
    Public Overrides Function CloseDataSection() As String
        Dim sb As New StringBuilder
        sb.AppendLine("</table>")
        sb.AppendLine("<hr/>")
        Return sb.ToString
    End Function


    ''' <summary>
    ''' Same footer as the base class, but using the footer and xplmbluefore classes defined in this
    ''' header.
    ''' </summary>
    Public Overrides Function AddFooter() As String
        Dim sb As New StringBuilder
        sb.AppendLine(String.Format(vbCrLf &
            "<p class=""footer""><b><span class=""xplmbluefore"">Sample</span> Software Ltd</b><br/>" & vbCrLf &
            "Sample Street 1<br/>" & vbCrLf &
            "12345 Sampletown, Germany<br/>" & vbCrLf &
            "&#169; {0:yyyy}<br/>" & vbCrLf &
            "<a href=""https://www.sample-vendor.example/"" target=""_blank"">www.sample-vendor.example</a></p>", StartDate))

        If Not OmitScripts Then
            sb.AppendLine(vbCrLf &
                "<script>" & vbCrLf &
                "var coll = document.getElementsByClassName(""collapsible"");" & vbCrLf &
                "var i;" & vbCrLf &
                "for (i = 0; i < coll.length; i++) {" & vbCrLf &
                "    coll[i].addEventListener(""click"", function() {" & vbCrLf &
                "        this.classList.toggle(""active"");" & vbCrLf &
                "        var content = this.nextElementSibling;" & vbCrLf &
                "        if (content.style.display === ""block"") {" & vbCrLf &
                "            content.style.display = ""none"";" & vbCrLf &
                "        } else {" & vbCrLf &
                "            content.style.display = ""block"";" & vbCrLf &
                "        }" & vbCrLf &
                "    });" & vbCrLf &
                "}" & vbCrLf &
                "var coll2 = document.getElementsByClassName(""content"");" & vbCrLf &
                "for (i = 0; i < coll2.length; i++) {" & vbCrLf &
                "    coll2[i].style.display = ""none"";" & vbCrLf &
                "}" & vbCrLf &
                "</script>")
        End If

        Return sb.ToString
    End Function

#End Region

End Class
