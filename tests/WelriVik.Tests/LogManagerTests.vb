Imports System.Xml.Linq

Public Class LogManagerTests
    ''' <summary>
    ''' Each row gives the Type, the requested File and the file actually written. Two HTML types
    ''' add .html to a bare name, and HtmlPageLog numbers its first page, so run.html becomes
    ''' run1.html.
    ''' </summary>
    <Theory>
    <InlineData("SimpleAppendTextLog", "run.txt", "run.txt")>
    <InlineData("SharedAppendTextLog", "run.txt", "run.txt")>
    <InlineData("VerySimpleAppendTextLog", "run.txt", "run.txt")>
    <InlineData("SimpleXmlAppendLog", "run.xml", "run.xml")>
    <InlineData("SharedXmlAppendLog", "run.xml", "run.xml")>
    <InlineData("SimpleHtmlAppendLog", "run", "run.html")>
    <InlineData("HtmlSimplePageLog", "run", "run.html")>
    <InlineData("HtmlCollapsibleLog", "run.html", "run.html")>
    <InlineData("HtmlSharedPageLog", "run.html", "run.html")>
    <InlineData("HtmlPageLog", "run.html", "run1.html")>
    Public Sub Create2_WritesTheLogOfEachType(type As String, file As String, written As String)
        Dim dir As String = NewDir()
        Using log As New LogManager
            ' With LogLevel 100, the level 10 and level 100 writes are expected to pass and the
            ' level 101 write to be dropped. A message is kept when its level is at most LogLevel.
            Assert.Equal(1, log.Create2(Fields("Type", type, "File", Path.Combine(dir, file), "LogLevel", "100", "Title", "Job")))
            Assert.True(log.Enabled)
            Assert.Equal(Path.Combine(dir, written), log.LogFile)
            log.WriteInfo("T", 10, "hello")
            log.WriteWarning("T", 100, "careful")
            log.WriteInfo("T", 101, "filtered")
        End Using
        ' The file is read only after Dispose has closed the log. At that point the XML must parse
        ' with root element WelriVik, and the HTML must end in </html>.
        Dim text As String = IO.File.ReadAllText(Path.Combine(dir, written))
        Assert.Contains("hello", text)
        Assert.Contains("careful", text)
        Assert.DoesNotContain("filtered", text)
        If written.EndsWith(".xml") Then Assert.Equal("WelriVik", XDocument.Load(Path.Combine(dir, written)).Root.Name.LocalName)
        If written.EndsWith(".html") Then Assert.EndsWith("</html>", text.TrimEnd())
    End Sub

    <Fact>
    Public Sub Create2_LoadsTheCustomLogPlugin()
        ' Lines is Shared, so it is cleared first so that no earlier test's lines remain. Test
        ' parallelization is disabled for this assembly, so no other test adds lines while this
        ' one runs.
        TestPluginLog.Lines.Clear()
        Using log As New LogManager
            ' PluginFolder is the path of this test assembly's own file, from which the CustomLog
            ' plug-in class is loaded. Level 5 equals LogLevel 5, so the info passes the plug-in's
            ' level filter.
            Assert.Equal(1, log.Create2(Fields("Type", "CustomLog", "File", "plugin.log", "LogLevel", "5", "Title", "Plug",
                                               "PluginFolder", GetType(TestPluginLog).Assembly.Location)))
            log.WriteInfo("T", 5, "via plugin")
        End Using
        ' The recorded order shows Create receiving the Title, the info arriving tagged T, and
        ' Close called last when the manager is disposed.
        Assert.Equal("Create Plug", TestPluginLog.Lines.First())
        Assert.Contains("T via plugin", TestPluginLog.Lines)
        Assert.Equal("Close", TestPluginLog.Lines.Last())
    End Sub

    <Fact>
    Public Sub Create2_ReportsMissingAndUnknownInput()
        Dim file As String = Path.Combine(NewDir(), "run.txt")
        Using log As New LogManager
            ' Nothing and an object that is not a field collection give different codes, -2 and
            ' -1. Missing fields, an unknown type and a failed plug-in load all give -2.
            Assert.Equal(-2, log.Create2(Nothing))
            Assert.Equal(-1, log.Create2("no field collection"))
            Assert.Equal(-2, log.Create2(Fields("Title", "only a title")))
            Assert.Equal(-2, log.Create2(Fields("Type", "NoSuchLog", "File", file, "LogLevel", "1")))
            ' PluginFolder points at a path where no file has been created, so the plug-in load is
            ' expected to fail.
            Assert.Equal(-2, log.Create2(Fields("Type", "CustomLog", "File", file, "LogLevel", "1", "PluginFolder", file)))
            ' Four error rows are expected after five failed calls. The three missing mandatory
            ' fields share one message, each ending in a newline. Environment.NewLine is turned
            ' into vbCrLf first, so the comparison does not depend on the platform's line ending.
            Assert.Equal({"No log description provided.",
                          "Missing mandatory field 'Type'." & vbCrLf & "Missing mandatory field 'File'." & vbCrLf & "Missing mandatory field 'LogLevel'." & vbCrLf,
                          "Unsupported type 'NoSuchLog'", "Plugin code: 0x0001"},
                         ErrorMessages(log).Select(Function(m) m.Replace(Environment.NewLine, vbCrLf)).ToArray())
            Assert.Contains("Exception", CType(log.GetLastErrors(), IFieldCollectionTable)(1).getItemByName2("Details"))
            ' After only failed requests, the manager is expected to report Enabled False and
            ' LogLevel -1, and no file is written.
            Assert.False(log.Enabled)
            Assert.Equal(-1, log.LogLevel)
            Assert.False(IO.File.Exists(file))

            ' A writer that could not open its file is dropped, so the next request creates one.
            IO.File.WriteAllText(file & ".blocker", "")
            Assert.Equal(-2, log.Create2(Fields("Type", "SimpleAppendTextLog", "File", Path.Combine(file & ".blocker", "run.txt"), "LogLevel", "1")))
            Assert.Equal(1, log.Create2(Fields("Type", "SimpleAppendTextLog", "File", file, "LogLevel", "1")))
        End Using
    End Sub

    <Fact>
    Public Sub SharedXmlLog_StaysWellFormedWithMarkupInTitleAndVersion()
        Dim file As String = Path.Combine(NewDir(), "run.xml")
        ' The Title and Version carry &, <, > and quotes. The writer must escape them so that the
        ' attributes parse back unchanged. IncludeAttachDetachMessage makes the second manager's
        ' attach note part of the document.
        Dim request As IFieldCollection = Fields("Type", "SharedXmlAppendLog", "File", file, "LogLevel", "1",
                                                 "Title", "Jobs & <Co>", "Version", "1 ""beta""", "IncludeAttachDetachMessage", "true")
        ' Both managers open the same shared file with the same request. Both are disposed before
        ' the file is parsed, so the XML is complete when it is read.
        Using owner As New LogManager, attached As New LogManager
            Assert.Equal(1, owner.Create2(request))
            Assert.Equal(1, attached.Create2(request))
        End Using
        Dim root As XElement = XDocument.Load(file).Root
        Assert.Equal("Jobs & <Co>", root.Attribute("title").Value)
        Assert.Equal("1 ""beta""", root.Attribute("version").Value)
        ' XElement.Value joins all descendant text, so the attach note is found wherever it sits
        ' in the document.
        Assert.Contains("The log for Jobs & <Co> is attaching", root.Value)
    End Sub

    <Fact>
    Public Sub Create2_KeepsItsLogAndSharesTheSingleton()
        Dim file As String = Path.Combine(NewDir(), "run.txt")
        Dim request As IFieldCollection = Fields("Type", "SimpleAppendTextLog", "File", file, "LogLevel", "10", "UseSingletonLog", "true")
        Using owner As New LogManager, slave As New LogManager
            ' No singleton exists yet, so attaching as a slave is expected to fail with -2.
            Assert.Equal(-2, slave.RunAsSlave())
            Assert.Equal(1, owner.Create2(request))
            ' A second log on the same manager, to a different file, is expected to return 2.
            ' After that the slave's attach returns 3.
            Assert.Equal(2, owner.Create2(Fields("Type", "SimpleAppendTextLog", "File", file & ".2", "LogLevel", "10")))
            Assert.Equal(3, slave.RunAsSlave())
            slave.WriteInfo("S", 1, "from slave")
            ' The slave closes first and the owner keeps writing. The file is expected to hold
            ' both messages and the Log end line once the owner closes too.
            slave.Close()
            owner.WriteInfo("O", 1, "from owner")
            owner.Close()
            ' After the owner closes, a fresh manager again gets -2, so the singleton is expected
            ' to be gone.
            Assert.Equal(-2, New LogManager().RunAsSlave())
        End Using
        Dim text As String = IO.File.ReadAllText(file)
        Assert.Contains("from slave", text)
        Assert.Contains("from owner", text)
        Assert.Contains("Log end", text)
    End Sub

    <Fact>
    Public Sub Writes_CarryTagMethodAndLevel()
        Dim file As String = Path.Combine(NewDir(), "run.txt")
        Using log As New LogManager
            ' With IncludeDate false, each line is exactly name : method : level : kind : text, so
            ' the assertions can compare whole lines.
            log.Create2(Fields("Type", "SimpleAppendTextLog", "File", file, "LogLevel", "100", "IncludeDate", "false"))
            ' RegisterName makes tag DB appear as Database in the output.
            log.RegisterName("DB", "Database")
            ' Enter writes the --> { line at level 100 and sets Load as the method for the lines
            ' that follow. After Leave, the method reads Unknown.
            log.Enter("DB", 100, "Load")
            log.WriteFormatString2("DB", 10, "{0}-{1}", "a", "b")
            ' Arguments of mixed types, namely String, Integer, Boolean, Integer, Long and String,
            ' are formatted in order to s 2 True 3 4 o.
            log.WriteFormatMulti("DB", 10, "{0} {1} {2} {3} {4} {5}", "s", 2, True, 3, 4L, "o")
            log.WriteErrorFormatString1("DB", 1, "bad {0}", "x")
            log.WriteWarning("DB", 10, "warn")
            log.WriteFormatStringArray("DB", 10, "{0}{1}", {"p", "q"})
            log.WriteInfo("DB", 101, "too fine")
            log.Leave("DB", 100)
            log.WriteInfo("DB", 1, "after")
        End Using
        Dim lines As String() = IO.File.ReadAllLines(file)
        Assert.Contains("Database : Load : 100 : --> {", lines)
        Assert.Contains("Database : Load : 10 : INFO : a-b", lines)
        Assert.Contains("Database : Load : 10 : INFO : s 2 True 3 4 o", lines)
        Assert.Contains("Database : Load : 1 : ERROR : bad x", lines)
        Assert.Contains("Database : Load : 10 : WARNING : warn", lines)
        Assert.Contains("Database : Load : 10 : INFO : pq", lines)
        Assert.Contains("Database : Load : 100 : <-- }", lines)
        Assert.Contains("Database : Unknown : 1 : INFO : after", lines)
        Assert.DoesNotContain(lines, Function(l) l.Contains("too fine"))
    End Sub

    <Fact>
    Public Sub DataDumps_MaskFlaggedContentAndLimitTheDepth()
        Dim pl As IParameterList = New CParameterListClass
        pl.FieldCollection.AddField("User", "anna")
        ' The field carries the attribute xdn1=true. Its value is expected as ***** and the
        ' attribute name is expected not to appear in the output at all.
        pl.FieldCollection.AddField("Password", "secret").Attributes.AddField("xdn1", "true")
        Dim login As IStructure = pl.StructureCollection.Add(New CStructureClass With {.Name = "Login"})
        ' The flag value is uppercase TRUE on the structure, and the Token field inside it is
        ' still expected masked.
        login.Attributes.AddField("x3nc", "TRUE")
        login.Add(New CFieldClass With {.Name = "Token", .Value = "t0k"})
        pl.TableCollection.Add(New CTableClass With {.Name = "Rows"}).Add(Fields("ID", "7"))
        Dim doc As IXPlmDocument = New CXPlmDocumentClass With {.ParameterList = pl}
        Dim child As IXPlmDocument = doc.Children.Add(New CXPlmDocumentClass)
        child.ParameterList.FieldCollection.AddField("ChildField", "c1")
        ' The grandchild sits two levels below doc. WriteXPlmDocument with depth 1 is expected to
        ' include the child's c1 but not the grandchild's g1.
        child.Children.Add(New CXPlmDocumentClass).ParameterList.FieldCollection.AddField("GrandField", "g1")

        Dim file As String = Path.Combine(NewDir(), "run.txt")
        Using log As New LogManager
            log.Create2(Fields("Type", "SimpleAppendTextLog", "File", file, "LogLevel", "100", "DataConverter.Appearance", "false"))
            ' With toXml False the dump is name : value text. The toXml True call below writes
            ' Name and Value elements instead.
            log.WriteParameterList("D", 10, pl, False)
            log.WriteXPlmDocument("D", 10, doc, 1, True)
            ' Flagged markup passed as a raw string or as a field string is expected to appear
            ' only as INFO : *****, without its text or its attribute names.
            log.WriteRaw("D", 10, "<a xdn1=""true"">pin</a>")
            log.WriteField("D", 10, "<a x3nc=""true"">pin</a>", False)
        End Using
        Dim text As String = IO.File.ReadAllText(file)
        Assert.Contains("User : anna", text)
        Assert.Contains("Password : *****", text)
        Assert.Contains("Structure name: Login", text)
        Assert.Contains("Token : *****", text)
        Assert.Contains("Table name: Rows", text)
        Assert.Contains("ID : 7", text)
        Assert.Contains("<Name>Password</Name>", text)
        Assert.Contains("<Value>*****</Value>", text)
        Assert.Contains("<Value>c1</Value>", text)
        Assert.Contains("INFO : *****", text)
        For Each hidden As String In {"secret", "t0k", "xdn1", "x3nc", "g1", "pin"}
            Assert.DoesNotContain(hidden, text)
        Next
    End Sub

    <Fact>
    Public Sub HtmlPageLog_TurnsThePageAtItsRowLimit()
        Dim dir As String = NewDir()
        Using log As New LogManager
            log.Create2(Fields("Type", "HtmlPageLog", "File", Path.Combine(dir, "run.html"), "LogLevel", "10", "HtmlViewProviderVersion", "v1"))
            ' With the version line these are 1001 rows: the last goes to page 2.
            For i As Integer = 1 To 1000
                log.WriteInfo("P", 1, $"row {i}.")
            Next
            ' LogFile moves to run2.html once the page turns. Page 1 therefore holds 1000 rows:
            ' the version line and rows 1 to 999.
            Assert.Equal(Path.Combine(dir, "run2.html"), log.LogFile)
        End Using
        Dim page1 As String = IO.File.ReadAllText(Path.Combine(dir, "run1.html"))
        Dim page2 As String = IO.File.ReadAllText(Path.Combine(dir, "run2.html"))
        Assert.Contains("row 999.", page1)
        ' Page 1 ends with a NEXT link carrying id next. Page 2 links back to that anchor,
        ' run1.html#next.
        Assert.Contains("<a id=""next"" href=""run2.html"">NEXT &gt;</a>", page1)
        Assert.Contains("row 1000.", page2)
        Assert.DoesNotContain("row 999.", page2)
        Assert.Contains("<a href=""run1.html#next"">&lt; PREV</a>", page2)
        Assert.EndsWith("</html>", page2.TrimEnd())
    End Sub

    <Fact>
    Public Sub HtmlLogs_FoldDataAndShareAPage()
        Dim dir As String = NewDir()
        Using log As New LogManager
            log.Create2(Fields("Type", "HtmlCollapsibleLog", "File", Path.Combine(dir, "fold.html"), "LogLevel", "10"))
            ' With toXml True the collection is dumped as XML. Its escaped FieldCollection start
            ' tag heads the collapsible div, and the page carries a script.
            log.WriteFieldCollection("F", 1, Fields("User", "anna"), True)
        End Using
        Dim folded As String = IO.File.ReadAllText(Path.Combine(dir, "fold.html"))
        Assert.Contains("<div class=""collapsible"">&lt;FieldCollection&gt;", folded)
        Assert.Contains("anna", folded)
        Assert.Contains("<script>", folded)

        Dim sharedFile As String = Path.Combine(dir, "shared.html")
        Using owner As New LogManager, guest As New LogManager
            owner.Create2(Fields("Type", "HtmlSharedPageLog", "File", sharedFile, "LogLevel", "10", "Title", "Owner"))
            ' The guest attaches to the owner's open page and is expected to return 1.
            Assert.Equal(1, guest.Create2(Fields("Type", "HtmlSharedPageLog", "File", sharedFile, "LogLevel", "10", "Title", "Guest")))
            guest.WriteInfo("G", 1, "from guest")
            ' The guest closes first, which writes Log detached, and the owner then writes. So the
            ' guest's line must come before the owner's line, and the page must still end in
            ' </html>.
            guest.Close()
            owner.WriteInfo("O", 1, "from owner")
        End Using
        Dim text As String = IO.File.ReadAllText(sharedFile)
        Assert.Contains("The log for Guest is attaching to this file", text)
        Assert.Contains("Log detached", text)
        Assert.True(text.IndexOf("from guest") < text.IndexOf("from owner"))
        Assert.EndsWith("</html>", text.TrimEnd())
    End Sub
End Class
