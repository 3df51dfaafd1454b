' Renders one page of a paged HTML log as text fragments that the caller writes in document order.
' GetHeaderBlock opens the page and the log table, GetDataRow adds one row per message, and
' CloseDataSection closes the table. AddPrevNextLinks then adds navigation and advances
' PageNumber, and AddFooter and CloseDocument end the page. Rows alternate their style through
' m_toggle, an index that both color lists share. Page files are named PageName plus the page
' number plus ".html", and every link depends on that scheme.
Imports System.Text

Friend Class HtmlViewProvider1
    Inherits BaseHtmlViewProvider

#Region "Protected Fields"

    ''' <summary>
    ''' Class attributes for entry/exit rows, indexed by m_toggle, so this list needs at least as
    ''' many entries as m_colors or GetDataRow goes out of range.
    ''' </summary>
    Protected ReadOnly m_enterLeaveColors As List(Of String)
    ''' <summary>
    ''' Class attributes for info rows. Its Count sets the alternation period, and entry 0 is empty,
    ''' so the first info row carries no class.
    ''' </summary>
    Protected ReadOnly m_colors As List(Of String)
    ''' <summary>
    ''' Alternation index in the range 0..m_colors.Count-1. The shown methods reset it only on
    ''' wrap-around, so it carries over across pages.
    ''' </summary>
    Protected m_toggle As Integer

#End Region

#Region "Constructor"

    ''' <summary>
    ''' The overridable getters run here, so subclass overrides already apply during construction;
    ''' they must not depend on subclass fields, which are not yet initialized.
    ''' </summary>
    Public Sub New()
        m_enterLeaveColors = GetEnterLeaveColors()
        m_colors = GetColors()
        m_toggle = 0
    End Sub

#End Region


#Region "Protected Properties"

    Protected Overridable Function GetEnterLeaveColors() As List(Of String)
        Return New List(Of String) From {" class=""wel""", " class=""bel"""}
    End Function


    Protected Overridable Function GetColors() As List(Of String)
        Return New List(Of String) From {"", " class=""blu"""}
    End Function


    ''' <summary>
    ''' Always targets page 1 of the same PageName; for example, "log" gives "log1.html".
    ''' </summary>
    Protected ReadOnly Property m_firstPageLink As String
        Get
            Return String.Format("<a href=""{0}1.html"">&lt;&lt; FIRST</a>", PageName)
        End Get
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Opens the page with the style classes that GetDataRow's row classes refer to, the
    ''' environment block and the table header. The pre and table stay open until CloseDataSection.
    ''' </summary>
    Public Overrides Function GetHeaderBlock() As String
        Dim sb As New StringBuilder
        sb.AppendLine("<html>")
        sb.AppendLine("<head>")
        sb.AppendLine(String.Format("<title>{0:HH:mm:ss.fff} | {1} {2}</title>", StartDate, PageName, PageNumber))

        sb.AppendLine("<style>")
        sb.AppendLine("body { font-family: Arial; }")
        sb.AppendLine("pre { font-family: Consolas; font-size: 90%; }")
        sb.AppendLine("td { text-align: left; vertical-align: top; }")
        sb.AppendLine(".company { font-size: 80%; text-align: center; }")
        sb.AppendLine(".links { text-align: center; }")
        sb.AppendLine(".fenratra { color: #005082; }")
        sb.AppendLine(".header { background-color: #E1E1E1; }")
        sb.AppendLine(".wel { background-color: #FFFFFF; color: purple; font-style: italic; font-weight: bold; }")
        sb.AppendLine(".bel { background-color: #F1FBFF; color: purple; font-style: italic; font-weight: bold; }")
        sb.AppendLine(".blu { background-color: #F1FBFF; }")
        sb.AppendLine(".err { background-color: red; color: white; }")
        sb.AppendLine(".war { background-color: yellow; }")
        sb.AppendLine(".dsf { border: 1px solid; padding: 10px; }")
        sb.AppendLine(".sm { width: 1%; }")
        sb.AppendLine(".collapsible { cursor: pointer; }")
        sb.AppendLine(".content { display: block; background-color: #f1f1f1; }")
        sb.AppendLine("</style>")

        sb.AppendLine("</head>")
        sb.AppendLine("<body>")
        sb.AppendLine(String.Format("<h1>{0} {1} ({2})</h1>", Title, Version, If(Environment.Is64BitProcess, "x64", "x86")))
        sb.AppendLine("<hr/>")
        sb.AppendLine(HeaderBlock)
        ' A later page gets a back link: on page 3 of "log" it targets "log2.html#next", the NEXT
        ' anchor at the bottom of page 2.
        If PageNumber > 1 Then
            sb.AppendLine("<hr/>")
            sb.AppendLine(String.Format("<p class=""links"">{0} | <a href=""{1}{2}.html#next""> &lt; PREV</a></p>", m_firstPageLink, PageName, PageNumber - 1))
        End If
        sb.AppendLine("<hr/>")
        sb.AppendLine("<pre>")
        sb.AppendLine("<table width=""100%"">")
        sb.AppendLine("<tr class=""header""><th class=""sm"">Date</th><th class=""sm"">&#916; s</th><th class=""sm"">Origin</th><th class=""sm"">Level</th><th class=""sm"">Dir</th><th>Message</th></tr>")

        Return sb.ToString
    End Function


    ''' <summary>
    ''' Closes the table and pre left open by GetHeaderBlock, so it belongs after the last row and
    ''' before links and footer.
    ''' </summary>
    Public Overrides Function CloseDataSection() As String
        Dim sb As New StringBuilder
        sb.AppendLine("</table>")
        sb.AppendLine("</pre>")
        sb.AppendLine("<hr/>")
        Return sb.ToString
    End Function


    Public Overrides Function AddFooter() As String
        Dim sb As New StringBuilder
        sb.AppendLine(String.Format(vbCrLf &
            "<p class=""company""><b><span class=""fenratra"">Sample</span> Software Ltd</b><br/>" & vbCrLf &
            "Sample Street 1<br/>" & vbCrLf &
            "12345 Sampletown, Germany<br/>" & vbCrLf &
            "&#169; {0:yyyy}<br/>" & vbCrLf &
            "<a href=""https://www.sample-vendor.example/"" target=""_blank"">www.sample-vendor.example</a></p>", StartDate))

        ' The script hides every .content element at load and lets each .collapsible element
        ' toggle its next sibling. With OmitScripts set, content stays visible because the CSS
        ' shows it as block.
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

    Public Overrides Function CloseDocument() As String
        Dim sb As New StringBuilder
        sb.AppendLine("</body>")
        sb.AppendLine("</html>")
        Return sb.ToString
    End Function


    ''' <summary>
    ''' Writes the bottom navigation, then advances PageNumber, so GetNextPageFileName must be read
    ''' before this call. For example, page 1 without reCreate returns an empty string, yet
    ''' PageNumber still becomes 2.
    ''' </summary>
    Public Overrides Function AddPrevNextLinks(nextFile As String, reCreate As Boolean) As String
        Dim sb As New StringBuilder
        Dim prevPageFileName As String = GetPrevPageFileName()
        If PageNumber = 1 Then
            If reCreate Then
                sb.AppendLine(String.Format("<p class=""links""><a id=""next"" href=""{0}"">NEXT &gt;</a></p><hr/>", nextFile))
            End If
        Else
            sb.AppendLine(String.Format("<p class=""links"">{0} | <a href=""{1}#next"">&lt; PREV</a>", m_firstPageLink, prevPageFileName))
            If reCreate Then
                sb.AppendLine(String.Format(" | <a id=""next"" href=""{0}"">NEXT &gt;</a>", nextFile))
            End If
            sb.AppendLine("</p><hr/>")
        End If

        PageNumber += 1

        Return sb.ToString
    End Function


    ''' <summary>
    ''' With PageName "log" and PageNumber 3, this gives "log2.html"; the result shifts once
    ''' AddPrevNextLinks advances the page.
    ''' </summary>
    Protected Function GetPrevPageFileName() As String
        Return String.Format("{0}{1}.html", PageName, PageNumber - 1)
    End Function


    Public Overrides Function GetNextPageFileName() As String
        Return String.Format("{0}{1}.html", PageName, PageNumber + 1)
    End Function


    ''' <summary>
    ''' Builds a bullet list of user, machine, OS and bitness, process, application domain, the
    ''' calling thread's apartment state, start time and log level.
    ''' </summary>
    Protected Overrides Function CreateHeaderBlock() As String

        Dim cp As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess()
        Dim ad As AppDomain = AppDomain.CurrentDomain
        Dim currentThread As System.Threading.Thread = System.Threading.Thread.CurrentThread

        Return String.Format(vbCrLf &
            "<ul>" & vbCrLf &
            "    <li>{0} @ {1}</li>" & vbCrLf &
            "    <li>{2} ({3})</li>" & vbCrLf &
            "    <li>{4}, ID: {5}</li>" & vbCrLf &
            "    <li>Domain: {6} ({7}), {8}</li>" & vbCrLf &
            "    <li>{9:yyyy'-'MM'-'dd HH:mm:ss.fff}</li>" & vbCrLf &
            "    <li>LogLevel={10}</li>" & vbCrLf &
            "</ul>",
            Environment.UserName, Environment.MachineName, Environment.OSVersion.VersionString,
            If(Environment.Is64BitOperatingSystem, "x64", "x86"),
            cp.ProcessName, cp.Id, ad.FriendlyName, ad.Id, currentThread.GetApartmentState, StartDate, LogLevel)
    End Function


    ''' <summary>
    ''' Chooses the row style by comparing msgType case-sensitively. "inf" takes the current
    ''' m_colors entry, "enle" takes the current m_enterLeaveColors entry, and any other value
    ''' becomes a class of that name, such as "err" giving class="err".
    ''' </summary>
    Public Overrides Function GetDataRow(tag As String, level As Integer, direction As String,
                msg As String, msgType As String, currMethod As String, delta As TimeSpan) As String

        Dim color As String = Nothing
        If msgType.Equals("inf") Then
            color = m_colors(m_toggle)
        ElseIf msgType.Equals("enle") Then
            color = m_enterLeaveColors(m_toggle)
        Else
            color = String.Format(" class=""{0}""", msgType)
        End If

        ' Advances for every row, including err and war rows; with two colors the sequence is 0,
        ' 1, 0, 1.
        m_toggle += 1
        If m_toggle >= m_colors.Count Then
            m_toggle = 0
        End If

        ' The quoted &#8209; and &#160; are a non-breaking hyphen and space, which keep the
        ' timestamp on one line. {3:f} prints the seconds fixed-point, e.g. 1.5 as "1.50" with
        ' two default decimals. The row time is Now at rendering, while delta comes from the
        ' caller.
        Return String.Format("<tr{0} method=""{1}""><td>{2:yyyy'&#8209;'MM'&#8209;'dd'&#160;'HH:mm:ss.fff}</td><td>{3:f}</td><td>{4}</td><td>{5}</td><td>{6}</td><td>{7}</td></tr>{8}",
                                      color,
                                      currMethod, Now, delta.TotalSeconds, tag, level, direction, SecurityInputCheck(msg), vbCrLf)
    End Function

#End Region

End Class
