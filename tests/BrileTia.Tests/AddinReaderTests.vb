Imports BrileTia.FenraTraAddinGUI

''' <summary>The add-in files are read through the connector from the root folder in fenraTraRootDir.</summary>
Public Class AddinReaderTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new instance for each test, so each test gets its own empty root folder and
    ''' no files are shared between tests.
    ''' </summary>
    Private ReadOnly m_root As String = Path.Combine(Path.GetTempPath(), "BrileTiaAddin" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Kept so that Dispose can restore the variable for the tests that run afterwards.
    ''' </summary>
    Private ReadOnly m_oldRoot As String = Environment.GetEnvironmentVariable("fenraTraRootDir")

    Public Sub New()
        ' The reader looks for plm.xml, messages.xml and the menu files in the xml subfolder of
        ' the root.
        Directory.CreateDirectory(Path.Combine(m_root, "xml"))
        Environment.SetEnvironmentVariable("fenraTraRootDir", m_root)
        ' The two message ids, R0020 and R0091, are the texts that the localization assertions
        ' expect to see.
        WriteXml("messages.xml", "<Messages><Message Id=""R0020"">Open document</Message><Message Id=""R0091"">Change state</Message></Messages>")
        ' The real add-in file from the build output is the model the first test checks in detail.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "xml", "SolidEdgeAddin.xml"), Path.Combine(m_root, "xml", "SolidEdgeAddin.xml"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("fenraTraRootDir", m_oldRoot)
        ' Recursive delete, because the tests write several files into the xml folder.
        Directory.Delete(m_root, True)
    End Sub

    Private Sub WriteXml(name As String, xml As String)
        File.WriteAllText(Path.Combine(m_root, "xml", name), xml)
    End Sub

    Private Sub SetMenuFiles(value As String)
        ' The property holds the menu file names separated by ';', and each name is resolved in
        ' the xml folder.
        WriteXml("plm.xml", "<Properties><Property Name=""SolidEdgeMenuFiles"">" & value & "</Property></Properties>")
    End Sub

    ''' <summary>
    ''' Builds a minimal add-in model. The identifier is used both as AddinIdentifier and as the
    ''' menu name, and the buttons and ribbon entries are passed in as raw XML.
    ''' </summary>
    Private Shared Function Addin(identifier As String, buttons As String, ribbon As String) As String
        Return "<FenraTraAddinGUIModel><AddinIdentifier>" & identifier & "</AddinIdentifier><FenraTraMenuName>" & identifier & "</FenraTraMenuName>" &
               "<CommandDefinition><Buttondefinition>" & buttons & "</Buttondefinition><Ribbondefinition><Ribbon environment=""E"">" & ribbon &
               "</Ribbon></Ribbondefinition></CommandDefinition></FenraTraAddinGUIModel>"
    End Function

    <Fact>
    Public Sub ReadsTheFilesOfTheProperty()
        ' The button uses id 5, which SolidEdgeAddin.xml also uses, so the file-local ids must be
        ' renumbered when both files are read.
        WriteXml("Second.xml", Addin("Second", "<Button id=""5"" caption=""Second"" callbackMethod=""second""/>",
                                    "<Group name=""R0091""><Button id=""5""/></Group><ContextMenu id=""5"" caption=""R0091""/>"))
        SetMenuFiles("SolidEdgeAddin.xml;Second.xml")

        ' Reads every file named in the property and resolves it against the others.
        Dim commands As FenraTraGlobalCommands = MGUIUtilities.ReadFenraTraAddin("SolidEdgeMenuFiles")

        ' No file is missing and every reference resolves, so nothing is logged.
        Assert.Empty(commands.LogMessages)
        Dim pdmp As FenraTraAddinGUIModel = commands.FenraTraGUIDescriptions("PDMP")
        Dim second As FenraTraAddinGUIModel = commands.FenraTraGUIDescriptions("Second")
        ' AddinXML keeps the file name as written in the property, not the full path.
        Assert.Equal("SolidEdgeAddin.xml", pdmp.AddinXML)

        ' Ids run on across the files; the file's id stays in XMLSourceCommandID.
        Dim buttons As List(Of Button) = pdmp.CommandDefinition.Buttondefinition.ButtonCollection
        ' The first file keeps ids 1 to 8, so numbering of the second file starts after them.
        Assert.Equal({1, 2, 3, 4, 5, 6, 7, 8}, buttons.Select(Function(b) b.id))
        Dim secondButton As Button = second.CommandDefinition.Buttondefinition.ButtonCollection(0)
        Assert.Equal(9, secondButton.id)
        ' Worked example: the local id 5 of Second.xml becomes the global id 9, and the original 5
        ' is kept here.
        Assert.Equal(5, secondButton.XMLSourceCommandID)
        Assert.Equal("Second", secondButton.AddinIdentifier)

        ' Captions, tooltips and group names that are message ids are localized.
        Assert.Equal("Open document", buttons(2).caption)
        Assert.Equal("Open document", buttons(2).tooltip)
        Assert.Equal("Check out", buttons(3).caption)
        Dim secondRibbon As Ribbon = second.CommandDefinition.Ribbondefinition.RibbonCollection(0)
        Assert.Equal("Change state", secondRibbon.Groups(0).name)
        ' The name is localized, while resourceID keeps the message id it was looked up with.
        Assert.Equal("R0091", secondRibbon.Groups(0).resourceID)

        ' Ribbon, flyout and context menu entries are resolved to the definitions.
        Dim ribbon As Ribbon = pdmp.CommandDefinition.Ribbondefinition.RibbonCollection(0)
        ' Each ribbon is stamped with the menu name of the add-in it came from.
        Assert.Equal("PDMP", ribbon.FenraTraMenuName)
        Dim document As Group = ribbon.Groups(1)
        ' A group entry carries only an id; its callback and other data are copied from the
        ' matching button definition.
        Assert.Equal("openPDMPVault", document.Buttons(0).callbackMethod)
        Assert.Equal("large", document.Buttons(0).ImageSize)
        ' The image size belongs to the group entry, so two entries in one group can differ.
        Assert.Equal("small", document.Buttons(1).ImageSize)
        Dim flyout As List(Of Button) = document.Buttons(1).FlyoutButtons.FlyoutButtonCollection
        Assert.Equal({"ActiveDocumentCheckOut", "checkin"}, flyout.Select(Function(b) b.callbackMethod))
        ' Flyout entries are resolved to button definitions in the same way and keep the global
        ' ids.
        Assert.Equal({4, 5}, flyout.Select(Function(b) b.id))
        ' The ribbon of Second.xml referenced id 5; after resolving, it points to the renumbered
        ' button 9.
        Assert.Equal(9, secondRibbon.Groups(0).Buttons(0).id)
        ' Context menu captions are the menu name, a backslash and the localized caption.
        Assert.Equal({"PDMP\Open document", "PDMP\Check out", "PDMP\Check in"}, ribbon.ContextMenuItems.Select(Function(c) c.caption))
        Assert.Equal(9, secondRibbon.ContextMenuItems(0).id)
        ' Worked example: the caption R0091 is localized to "Change state" and prefixed with
        ' "Second\".
        Assert.Equal("Second\Change state", secondRibbon.ContextMenuItems(0).caption)

        ' Edge bar references of document types and buttons become the edge bar definitions.
        Dim assemblyBar As EdgeBar = pdmp.EdgeBarDefinition.DocumentTypes.DTypeCollection.Single(Function(d) d.name = "igAssemblyDocument").EdgeBars(0)
        ' Document types name their edge bars by reference, and each reference is replaced with
        ' the full edge bar definition.
        Assert.Equal("PDMPWorkspace", assemblyBar.PageIdentifier)
        Assert.Equal("FenraTraEdgeBarActiveXControl.FenraTraActiveXCtrl", assemblyBar.UserControls.storageControl)
        Assert.Equal({"TreeListView", "PropertyGrid"}, assemblyBar.PaneDefinition.PaneGroupCollection.Select(Function(g) g.PaneCollection(0).userControlName))
        ' Buttons that reference edge bars get the same definitions.
        Assert.Equal("PDMPWorkspace", buttons(6).EdgeBars(0).PageIdentifier)
        Assert.Equal("PDMPWorkspace", document.Buttons(3).EdgeBars(0).PageIdentifier)
    End Sub

    <Fact>
    Public Sub LogsMissingPropertyFilesAndButtons()
        ' Without the property nothing can be read, so the result has no descriptions at all, only
        ' the log message.
        WriteXml("plm.xml", "<Properties/>")
        Dim commands As FenraTraGlobalCommands = MGUIUtilities.ReadFenraTraAddin("SolidEdgeMenuFiles")
        Assert.Null(commands.FenraTraGUIDescriptions)
        Assert.Equal({"FenraTraGUIModelConverter:ReadFenraTraAddin :: Missing Field 'SolidEdgeMenuFiles' in FenraTra-Properties. Action canceled."}, commands.LogMessages)

        WriteXml("Other.xml", "<Other/>")
        WriteXml("Bad.xml", Addin("Bad", "<Button id=""1""/>",
                                 "<Group name=""G""><Button id=""99""/><Button id=""1""><FlyoutButtons><Button id=""98""/></FlyoutButtons></Button></Group><ContextMenu id=""97"" caption=""C""/>"))
        ' Each file fails differently: Missing.xml does not exist, Other.xml has the wrong root
        ' element, and Bad.xml references ids 99, 98 and 97, which it never defines.
        SetMenuFiles("Missing.xml;Other.xml;Bad.xml")
        commands = MGUIUtilities.ReadFenraTraAddin("SolidEdgeMenuFiles")
        ' Messages come in file order. The missing file is reported with its full path using
        ' backslash separators, while the other messages give only the file name.
        Assert.Equal({"FenraTraGUIModel:ReadFenraTraAddin :: Missing File " & m_root & "\xml\Missing.xml. Action canceled.",
                      "FenraTraGUIModel:ReadFenraTraAddin :: Missing Field 'FenraTraAddinGUIModel' in Other.xml. Action canceled.",
                      "FenraTraGUIModel:ReadFenraTraAddin :: Ribbon|Group|Button ButtonDefinition with ID=99 not found in Bad.xml",
                      "FenraTraGUIModel:ReadFenraTraAddin :: Ribbon|Group|Button FlyoutButtonDefinition with ID=98 not found in Bad.xml",
                      "FenraTraGUIModel:ReadFenraTraAddin :: ContextMenu ButtonDefinition with ID=97 not found in Bad.xml"}, commands.LogMessages)
        ' Files that cannot be read add no entry. Unresolved references are only logged, and the
        ' add-in is kept without them.
        Assert.Equal({"Bad"}, commands.FenraTraGUIDescriptions.Keys)
    End Sub

    <Fact>
    Public Sub ToolBarImageInstallerReaderResolvesFlyouts()
        ' This reader takes the full path of a single file instead of a property from plm.xml.
        Dim commands As FenraTraGlobalCommands = MGUIUtilities.ReadFenraTraAddinToolBarImageInstaller(Path.Combine(m_root, "xml", "SolidEdgeAddin.xml"))
        Dim document As Group = commands.FenraTraGUIDescriptions("PDMP").CommandDefinition.Ribbondefinition.RibbonCollection(0).Groups(1)
        Assert.Equal({"ActiveDocumentCheckOut", "checkin"}, document.Buttons(1).FlyoutButtons.FlyoutButtonCollection.Select(Function(b) b.callbackMethod))
    End Sub

End Class
