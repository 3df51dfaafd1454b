Imports System.Windows.Forms
Imports EPDM.Interop.epdm
Imports XPlmComConnector

''' <summary>
''' A vault of the PDM stand-in (EPDM_VAULT_ROOT) and a running Solid Edge stand-in; the configuration is the
''' repository's config folder (fenraTraRootDir).
''' </summary>
Public Class ScriptEngineFixture
    Implements IDisposable

    ''' <summary>
    ''' This is the ProgId under which RunMacro and RunMacro2 reach the script engine on every call.
    ''' </summary>
    Public Const ProgId As String = "PDMPSolidEdgeScriptengine.CScriptEngine"
    Public ReadOnly Root As String
    Public ReadOnly VaultDir As String
    Public ReadOnly App As SolidEdgeFramework.Application
    Public ReadOnly Vault As New EdmVault5Class()

    Public Sub New()
        ' A GUID-named folder keeps the files of separate runs apart. Dispose deletes it with
        ' everything in it.
        Root = Path.Combine(Path.GetTempPath(), "pdmp013-" & Guid.NewGuid().ToString("N"))
        VaultDir = Path.Combine(Root, "testvault")
        Directory.CreateDirectory(VaultDir)
        ' The variable maps a vault name to a folder as "name=folder", so LoginAuto("testvault")
        ' below opens VaultDir. It has to be set before the login.
        Environment.SetEnvironmentVariable(EdmVault5Class.VaultRootVariable, "testvault=" & VaultDir)
        ' ConfigDir walks up to the repository's config folder, so the engine reads the real
        ' configuration files.
        Environment.SetEnvironmentVariable("fenraTraRootDir", ConfigDir())
        Vault.LoginAuto("testvault", 0)
        ' Files added to the vault start in "work in progress". Here the only transition added
        ' from that state is "approve", leading to "released", which
        ' ChangeStateAsksForTheTransition expects after the first entry is picked.
        Vault.InitialState = "work in progress"
        Vault.AddTransition("work in progress", "approve", "released")
        ' App is created last, after both environment variables and the vault are ready.
        App = New SolidEdgeFramework.Application()
    End Sub

    ''' <summary>Plays the PDM client: adds a stand-in document to the vault (read-only while checked in).</summary>
    Public Function AddToVault(name As String, ParamArray lines As String()) As String
        ' The content is first written under Root, outside the vault folder. After AddFile2, the
        ' test works on the file under VaultDir, not on source.
        Dim source As String = Path.Combine(Root, name)
        File.WriteAllLines(source, lines)
        Dim errorCode As Integer
        CType(Vault.RootFolder, IEdmFolder8).AddFile2(0, source, errorCode, "", 0)
        Dim fullName As String = Path.Combine(VaultDir, name)
        ' The vault file is made read-only, like a checked-in file. Tests that write it directly
        ' first set it back to Normal.
        File.SetAttributes(fullName, FileAttributes.ReadOnly)
        Return fullName
    End Function

    ''' <summary>A new vault part, open and active in Solid Edge.</summary>
    Public Function OpenNewPart(name As String) As String
        ' Every part starts with the lines Material=Steel and Description=Bracket, which later
        ' tests read back or replace.
        Dim fullName As String = AddToVault(name, "Material=Steel", "Description=Bracket")
        App.Documents.Open(fullName)
        Return fullName
    End Function

    Public Function VaultFile(fullName As String) As IEdmFile5
        Dim folder As IEdmFolder5 = Nothing
        ' folder is an out parameter that the call fills; only the file is returned.
        Return Vault.GetFileFromPath(fullName, folder)
    End Function

    Private Shared Function ConfigDir() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        ' The loop climbs from the test output folder until a folder holds
        ' config/xml/PDMPSolidEdgeTransaction.xml. TrimEnd removes a trailing separator so that
        ' GetDirectoryName goes up one level instead of returning the same folder.
        While dir IsNot Nothing AndAlso Not File.Exists(Path.Combine(dir, "config", "xml", "PDMPSolidEdgeTransaction.xml"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        End While
        ' If no ancestor holds that file, dir ends as Nothing and Path.Combine throws
        ' ArgumentNullException, so the fixture cannot be built.
        Return Path.Combine(dir, "config")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' App is quit before Root is deleted, since the documents it opened are files under Root.
        App.Quit()
        Directory.Delete(Root, True)
    End Sub
End Class

''' <summary>
''' xUnit builds one ScriptEngineFixture for the whole class and hands it to every test instance, so
''' the vault, App and the files added by earlier tests are shared. Each test therefore uses its own
''' file names.
''' </summary>
Public Class ScriptEngineTests
    Implements IClassFixture(Of ScriptEngineFixture)

    Private ReadOnly m_Fixture As ScriptEngineFixture
    Private ReadOnly m_Utilities As New CXPlmUtilitiesClass()
    ''' <summary>The dialogs that the user answered (type name), see AnswerDialogs.</summary>
    Private ReadOnly m_Dialogs As New List(Of String)

    Public Sub New(fixture As ScriptEngineFixture)
        m_Fixture = fixture
    End Sub

    ''' <summary>Runs a macro with a parameter list while the user answers every dialog; the output comes back.</summary>
    Private Function Run(method As String, Optional input As IParameterList = Nothing) As IParameterList
        ' A missing input becomes an empty parameter list, so RunMacro always gets one.
        If input Is Nothing Then input = New CParameterListClass()
        Dim output As IParameterList = New CParameterListClass()
        ' The answering timer exists only while the macro runs; disposing it at the end of Using
        ' stops its ticks. A Windows Forms timer ticks through the message loop of this thread, so
        ' it fires during the macro only while a modal dialog is pumping messages.
        Using AnswerDialogs()
            m_Utilities.RunMacro(ScriptEngineFixture.ProgId, method, input, output)
        End Using
        Return output
    End Function

    ''' <summary>Runs a macro with a document while the user answers every dialog; the output comes back.</summary>
    Private Function Run2(method As String, input As IXPlmDocument) As IXPlmDocument
        Dim output As IXPlmDocument = New CXPlmDocumentClass()
        Using AnswerDialogs()
            m_Utilities.RunMacro2(ScriptEngineFixture.ProgId, method, input, output)
        End Using
        Return output
    End Function

    ''' <summary>
    ''' Plays the user at the modal dialogs (file card, history, transition list, message boxes): picks the first
    ''' entry of a list and presses OK (or Yes).
    ''' </summary>
    Private Function AnswerDialogs() As Timer
        ' It polls every 100 ms, and each tick handles every modal form that is open.
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick,
            Sub()
                ' ToList takes a copy first, because clicking OK or closing a form changes
                ' Application.OpenForms during the loop. The type name is recorded before the
                ' answer, so tests can check which dialogs appeared.
                For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal).ToList()
                    m_Dialogs.Add(f.GetType().Name)
                    For Each c As Control In AllControls(f)
                        ' Only the first entry is selected, for example version 1 in the history
                        ' list or the first transition in the selection list. Empty lists are left
                        ' alone.
                        If TypeOf c Is ListBox AndAlso CType(c, ListBox).Items.Count > 0 Then CType(c, ListBox).SelectedIndex = 0
                        If TypeOf c Is ListView AndAlso CType(c, ListView).Items.Count > 0 Then CType(c, ListView).Items(0).Selected = True
                    Next
                    ' A button counts as OK by the name okButton, or by its text with the
                    ' access-key ampersand removed, so "&Yes" matches "Yes". A form with no such
                    ' button is closed, which a modal form reports as Cancel.
                    Dim ok As Button = AllControls(f).OfType(Of Button)().FirstOrDefault(
                        Function(b) b.Name = "okButton" OrElse {"OK", "Yes"}.Contains(b.Text.Replace("&", "")))
                    If ok IsNot Nothing Then ok.PerformClick() Else f.Close()
                Next
            End Sub
        t.Start()
        Return t
    End Function

    ''' <summary>
    ''' The walk is depth-first and yields a parent before its children, so buttons and lists inside
    ''' nested panels are found too.
    ''' </summary>
    Private Shared Iterator Function AllControls(parent As Control) As IEnumerable(Of Control)
        For Each c As Control In parent.Controls
            Yield c
            For Each child As Control In AllControls(c)
                Yield child
            Next
        Next
    End Function

    ''' <summary>
    ''' It wraps a path in a document under the field name ModelFullName, the same name the outputs
    ''' of these tests carry.
    ''' </summary>
    Private Shared Function ModelDocument(fullName As String) As IXPlmDocument
        Dim doc As IXPlmDocument = New CXPlmDocumentClass()
        doc.ParameterList.FieldCollection.AddField("ModelFullName", fullName)
        Return doc
    End Function

    Private Shared Function ErrorOf(output As IParameterList) As String
        ' An empty string means the macro succeeded. Failures give either an exception text or
        ' "Result of function … is false.".
        Return output.FieldCollection.getItemByName2("ErrorMessage")
    End Function

    <Fact>
    Public Sub ConnectAndDisconnect()
        Assert.Equal("", ErrorOf(Run("connect")))
        Assert.Equal("", ErrorOf(Run("disconnect")))
    End Sub

    <Fact>
    Public Sub UnknownMacroGivesItsErrorMessage()
        ' An unknown macro still returns normally; the failure shows up only in ErrorMessage,
        ' prefixed with the function name.
        Assert.StartsWith("Exception in RunMacro of function noSuchMacro:", ErrorOf(Run("noSuchMacro")))
    End Sub

    <Fact>
    Public Sub CheckoutAndUndoCheckoutTheActiveDocument()
        ' checkout and undoCheckout get no input, so they act on the part that OpenNewPart just
        ' made active.
        Dim part As String = m_Fixture.OpenNewPart("checkin.par")

        Assert.Equal("", ErrorOf(Run("checkout")))
        Assert.True(m_Fixture.VaultFile(part).IsLocked)
        ' Checkout clears the read-only attribute that AddToVault set.
        Assert.False(New FileInfo(part).IsReadOnly)

        Assert.Equal("", ErrorOf(Run("undoCheckout")))
        Assert.False(m_Fixture.VaultFile(part).IsLocked)
    End Sub

    <Fact>
    Public Sub CheckinSavesChecksInAndSendsTheCadBom()
        Dim part As String = m_Fixture.OpenNewPart("checkin2.par")
        Run("checkout")
        Dim doc As SolidEdgeFramework.SolidEdgeDocument = m_Fixture.App.ActiveDocument
        doc.CustomProperties("Material") = "Aluminium"
        ' Setting Dirty makes checkin save the document first. The version check below then
        ' expects 2, from version 1 at AddFile2 plus this check-in, and the file content expects
        ' Aluminium.
        doc.Dirty = True
        Assert.Equal("", ErrorOf(Run("checkin")))
        Dim file As IEdmFile5 = m_Fixture.VaultFile(part)
        Assert.False(file.IsLocked)
        Assert.Equal(2, file.CurrentVersion)
        Assert.Contains("Material=Aluminium", IO.File.ReadAllLines(part))

        ' The CAD BOM of the checked-in document goes to the vault.
        Assert.Equal("", ErrorOf(Run("updateCADBOM")))
    End Sub

    <Fact>
    Public Sub ChangeStateAsksForTheTransition()
        Dim part As String = m_Fixture.OpenNewPart("state.par")
        ' The answerer picks the first entry of CPDMPSelectionDlg, the "approve" transition, so
        ' the file ends in "released".
        Assert.Equal("", ErrorOf(Run("changeState")))
        Assert.Contains("CPDMPSelectionDlg", m_Dialogs)
        Assert.Equal("released", m_Fixture.VaultFile(part).CurrentState.Name)
    End Sub

    <Fact>
    Public Sub ShowPropertiesAndShowDataCardShowTheFileCard()
        Dim part As String = m_Fixture.OpenNewPart("card.par")
        Dim input As IXPlmDocument = New CXPlmDocumentClass()
        input.Children.Add(ModelDocument(part))
        Dim output As IXPlmDocument = Run2("showProperties", input)
        Assert.Equal("", ErrorOf(output.ParameterList))
        Assert.Equal("", ErrorOf(Run("showDataCard")))
        ' xUnit makes a new class instance per test, so m_Dialogs starts empty here. Exactly two
        ' file cards means one per call.
        Assert.Equal({"CFileCardDlg", "CFileCardDlg"}, m_Dialogs)
    End Sub

    <Fact>
    Public Sub ReplaceByVersionAndByLatestVersion()
        Dim part As String = m_Fixture.OpenNewPart("history.par")
        Dim file As IEdmFile5 = m_Fixture.VaultFile(part)
        ' A second version is made outside the engine: lock, make writable, write, unlock with a
        ' comment, then read-only again. The file now has version 1 (Steel) and version 2
        ' (Titanium).
        file.LockFile(0, 0, 0)
        IO.File.SetAttributes(part, FileAttributes.Normal)
        IO.File.WriteAllLines(part, {"Material=Titanium"})
        file.UnlockFile(0, "second version", 0)
        IO.File.SetAttributes(part, FileAttributes.ReadOnly)

        ' The history lists version 1 first; the user takes it. The local copy is read-only again.
        Assert.Equal("", ErrorOf(Run("replaceByVersion")))
        Assert.Contains("CHistoryDlg", m_Dialogs)
        ' Version 1, the first history entry, brings back the Material=Steel content that
        ' OpenNewPart wrote.
        Assert.Contains("Material=Steel", IO.File.ReadAllLines(part))
        Assert.True(New FileInfo(part).IsReadOnly)

        Assert.Equal("", ErrorOf(Run("replaceByLatestVersion")))
        Assert.Contains("Material=Titanium", IO.File.ReadAllLines(part))
    End Sub

    <Fact>
    Public Sub OpenVaultAndSearchToolEndInWindowsPrograms()
        m_Fixture.OpenNewPart("explorer.par")
        ' Explorer does not run here: the command still succeeds, as it does when Explorer fails.
        Assert.Equal("", ErrorOf(Run("openPDMPVault")))
        ' No PDM search program runs: the connector starts it (the stand-in's LaunchApp).
        Assert.Equal("", ErrorOf(Run("openPdmpToolForSearching")))
    End Sub

    <Fact>
    Public Sub GetGenericPlmInterfaceGivesThePdmConnectorsInterface()
        ' The field holds an object, and only its type is checked.
        Dim output As IParameterList = Run("getGenericPlmInterface")
        Assert.IsAssignableFrom(Of IXPlmGenericPlmInterface)(output.FieldCollection.getItemByName("GENERIC_PLM_INTERFACE").Value)
    End Sub

    <Fact>
    Public Sub RefGetAllGetConfigurationsAndRefSetPathWorkOnTheAssemblyFile()
        ' The single line "leg.par" is the assembly's reference. leg2.par is used only as the new
        ' target for RefSetPath.
        Dim part1 As String = m_Fixture.AddToVault("leg.par", "Material=Oak")
        Dim part2 As String = m_Fixture.AddToVault("leg2.par", "Material=Pine")
        Dim assembly As String = m_Fixture.AddToVault("table.asm", "leg.par")

        Dim output As IXPlmDocument = Run2("RefGetAll", ModelDocument(assembly))
        ' Children are counted from 1 here: output.Children(1) is the assembly, and its
        ' Children(1) is its only reference, leg.par.
        Dim root As IXPlmDocument = output.Children(1)
        Assert.Equal(assembly, root.ParameterList.FieldCollection.getItemByName2("ModelFullName"))
        Assert.Equal(part1, root.Children(1).ParameterList.FieldCollection.getItemByName2("ModelFullName"))

        Assert.Equal("", ErrorOf(Run2("GetRefConfigInfo", ModelDocument(assembly)).ParameterList))
        output = Run2("GetConfigurations", ModelDocument(assembly))
        Assert.Equal(assembly, output.Children(1).ParameterList.FieldCollection.getItemByName2("ModelFullName"))

        Dim input As IXPlmDocument = ModelDocument(assembly)
        Dim reference As IXPlmDocument = New CXPlmDocumentClass()
        ' mpbRefId names the reference to change and mbsPath gives its new path. After RefSetPath
        ' the assembly file holds part2's full path.
        reference.ParameterList.FieldCollection.AddField("mpbRefId", part1)
        reference.ParameterList.FieldCollection.AddField("mbsPath", part2)
        input.Children.Add(reference)
        ' RefSetPath writes into the assembly, which AddToVault left read-only, so the file is
        ' made writable first.
        IO.File.SetAttributes(assembly, FileAttributes.Normal)
        Assert.Equal("", ErrorOf(Run2("RefSetPath", input).ParameterList))
        Assert.Contains(part2, IO.File.ReadAllLines(assembly))
    End Sub

    <Fact>
    Public Sub AttribSetWritesAndAttribGetReadsMappedProperties()
        Dim part As String = m_Fixture.AddToVault("attributes.par", "Material=Steel")
        IO.File.SetAttributes(part, FileAttributes.Normal)
        Dim input As IXPlmDocument = ModelDocument(part)
        ' The structure name "Document" picks the property set that AttribSet writes and AttribGet
        ' returns. Material, which AddToVault wrote as a plain line, comes back under "Custom".
        Dim attribute As IStructure = New CStructureClass With {.Name = "Document"}
        attribute.FieldCollection.AddField("mbsAttribName", "Description")
        attribute.FieldCollection.AddField("moValue", "Shelf")
        input.ParameterList.StructureCollection.Add(attribute)
        Assert.Equal("", ErrorOf(Run2("AttribSet", input).ParameterList))
        Assert.Contains("Description=Shelf", IO.File.ReadAllLines(part))

        Dim output As IXPlmDocument = Run2("AttribGet", ModelDocument(part))
        Dim properties As IParameterList = output.Children(1).ParameterList
        Assert.Equal("Shelf", properties.getFieldFromStructureCollection("Description", "Document").StringValue)
        Assert.Equal("Steel", properties.getFieldFromStructureCollection("Material", "Custom").StringValue)
    End Sub

    <Fact>
    Public Sub PreviewCreateNeedsTheFile()
        Dim part As String = m_Fixture.AddToVault("preview.par", "Material=Steel")
        ' The same macro succeeds for a vault file and gives the fixed false-result message for a
        ' path with no file.
        Assert.Equal("", ErrorOf(Run2("PreviewCreate", ModelDocument(part)).ParameterList))
        Assert.Equal("Result of function PreviewCreate is false.",
                     ErrorOf(Run2("PreviewCreate", ModelDocument(Path.Combine(m_Fixture.VaultDir, "missing.par"))).ParameterList))
    End Sub

    <Fact>
    Public Sub ConvertSavesTheRowsFilesInTheTargetFormat()
        Dim part As String = m_Fixture.OpenNewPart("convert.par")
        Dim input As IParameterList = New CParameterListClass()
        input.FieldCollection.AddField("TargetFormat", "PDF")
        ' Files to convert come as rows of a table named EdmCmdDataCollection, each with a
        ' ModelFullName. The PDF appears next to the part with the extension changed.
        Dim files As ITable = New CTableClass With {.Name = "EdmCmdDataCollection"}
        Dim row As IFieldCollection = New CFieldCollectionClass()
        row.AddField("ModelFullName", part)
        files.Add(row)
        input.TableCollection.Add(files)
        Assert.Equal("", ErrorOf(Run("convert", input)))
        Assert.True(File.Exists(Path.ChangeExtension(part, ".pdf")))

        ' The same input object is reused with the target format changed to "DOC", and the macro
        ' then reports false.
        input.FieldCollection.getItemByName("TargetFormat").Value = "DOC"
        Assert.Equal("Result of function convert is false.", ErrorOf(Run("convert", input)))
    End Sub

    <Fact>
    Public Sub HandleEventRunsTheMacrosConfiguredForTheEvent()
        m_Fixture.OpenNewPart("event.par")
        Dim input As IParameterList = New CParameterListClass()
        Dim events As IStructure = New CStructureClass With {.Name = "Events"}
        ' The event name is read from the Events structure. Changing that field below to a name
        ' the engine does not run anything for gives the false-result message.
        events.FieldCollection.AddField("EventName", "SelectionChanged_PropertyGrid_Notify")
        input.StructureCollection.Add(events)
        Assert.Equal("", ErrorOf(Run("handleEvent", input)))

        events.FieldCollection.getItemByName("EventName").Value = "NoSuchEvent"
        Assert.Equal("Result of function handleEvent is false.", ErrorOf(Run("handleEvent", input)))
    End Sub

    <Fact>
    Public Sub UpdateTitleboxWritesTheVaultValuesIntoTheDrawing()
        Dim drawing As String = m_Fixture.AddToVault("sheet.dft", "Title=Sheet")
        ' The drawing is still checked in. The answerer presses Yes in MessageBoxForm, after which
        ' the file is locked and holds the vault's version and state.
        m_Fixture.App.Documents.Open(drawing)
        ' The drawing is not checked out: the user agrees to check it out.
        Assert.Equal("", ErrorOf(Run("updateTitlebox")))
        Assert.Contains("MessageBoxForm", m_Dialogs)
        Assert.True(m_Fixture.VaultFile(drawing).IsLocked)
        Assert.Contains("PDMVersion=1", File.ReadAllLines(drawing))
        Assert.Contains("PDMState=work in progress", File.ReadAllLines(drawing))
    End Sub

    ''' <summary>
    ''' The EdgeBarPageIdentifier structure maps EdgeBar_0 to PDMPWorkspace, which reaches
    ''' RecordingAddIn as the page argument.
    ''' </summary>
    Private Shared Function EdgeBarPages() As IParameterList
        Dim input As IParameterList = New CParameterListClass()
        Dim pages As IStructure = New CStructureClass With {.Name = "EdgeBarPageIdentifier"}
        pages.FieldCollection.AddField("EdgeBar_0", "PDMPWorkspace")
        input.StructureCollection.Add(pages)
        Return input
    End Function

    <Fact>
    Public Sub ActiveDocumentEventFillsTheTreeAndRefreshWorkspaceBrowserRefillsIt()
        Dim part As String = m_Fixture.OpenNewPart("tree.par")
        ' Calls is Shared and keeps calls from all earlier tests, so it is cleared before
        ' counting.
        RecordingAddIn.Calls.Clear()
        Dim input As IParameterList = EdgeBarPages()
        input.FieldCollection.AddField("EventName", "SolidEdgeEvent_AfterActiveDocumentChange")
        input.FieldCollection.AddField("ModelDoc", m_Fixture.App.ActiveDocument)
        input.FieldCollection.AddField("ModelFullName", part)
        ' A Sub: RunMacro always reports its result (Nothing) as false; the add-in ignores the output of events.
        Run("SolidEdgeNETAddinEventHandler", input)
        Dim treeCall = Assert.Single(RecordingAddIn.Calls)
        Assert.Equal("Tree", treeCall.Item1)
        Assert.Equal("PDMPWorkspace", treeCall.Item2)
        ' The tree's document holds the active part as its first child.
        Assert.Equal(part, treeCall.Item3.Children(1).ParameterList.FieldCollection.getItemByName2("ModelFullName"))

        Assert.Equal("", ErrorOf(Run("refreshWorkspaceBrowser")))
        ' refreshWorkspaceBrowser adds exactly one more call to the add-in.
        Assert.Equal(2, RecordingAddIn.Calls.Count)
    End Sub

    <Fact>
    Public Sub UpdatePropertiesFillsThePropertyGridOfEachPage()
        Dim part As String = m_Fixture.OpenNewPart("grid.par")
        RecordingAddIn.Calls.Clear()
        Assert.Equal("", ErrorOf(Run("updateProperties", EdgeBarPages())))
        Dim gridCall = Assert.Single(RecordingAddIn.Calls)
        Assert.Equal("Grid", gridCall.Item1)
        Dim fields As IFieldCollection = gridCall.Item3.ParameterList.FieldCollection
        Assert.Equal(part, fields.getItemByName2("ModelFullName"))
        ' The value is compared as the string "1", the only version that AddToVault made.
        Assert.Equal("1", fields.getItemByName2("mlLatestVersion"))

        ' Without the EdgeBarPageIdentifier structure the macro fails with this message instead of
        ' filling a grid.
        Assert.Equal("EdgeBarPageIdentifier not set", ErrorOf(Run("updateProperties")))
    End Sub
End Class
