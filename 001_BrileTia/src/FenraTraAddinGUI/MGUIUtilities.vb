' Reads add-in GUI definitions from XML files into a FenraTraGlobalCommands result, which holds
' FenraTraGUIDescriptions keyed by AddinIdentifier plus a LogMessages list. ReadFenraTraAddin is
' the main path: it gets file names and the root directory from a late-bound COM utility object,
' deserializes each file's single FenraTraAddinGUIModel element, and gives every button a new id
' from the shared globalIDIndex counter. It then replaces the id references in ribbon groups,
' flyouts, edge bars and context menus with the full definitions those ids name. The two installer
' variants each handle one file path that is passed in directly. FromXElement and ToXElement
' supply the XmlSerializer round trip used both for reading and for making independent copies of
' buttons.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Xml.Linq
Namespace FenraTraAddinGUI
''' <summary>
''' Not exposed to COM; the class has only shared members, so all callers share the globalIDIndex
''' counter.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class MGUIUtilities



#Region " Factory-Methods entry point "
    ''' <summary>This class provides different Addin-Generator 1)ReadFenraTraAddin Main entry, 2)ReadFenraTraAddinToolBarImageInstaller</summary>
    Shared globalIDIndex As Integer = 0
    ''' <summary>
    ''' Increments before returning, so the first id handed out after a reset is 1, the next 2, and
    ''' so on.
    ''' </summary>
    Private Shared Function GetNewGlobalID() As Integer
        globalIDIndex = globalIDIndex + 1
        Return globalIDIndex
    End Function

    ''' <summary>Reads FenraTraAddin-Configurations from MenuFiles.
    ''' Sourcecontrol-files e.g. X:\Tfs\Synthesis\Main\Add-Ins\Nx4\SDC.FenraTraAddin.xml 
    ''' ribbon-image-files e.g. X:\Tfs\Synthesis\Main\Add-Ins\Nx4\images\16x16_Blank.bmp
    ''' </summary>
    ''' <param name="menuFilesPropertyName">e.g. 'NxMenuFiles' </param>
    ''' see also FenraTraCreateAddins\MExtFenraTraAddinCreator
    Public Shared Function ReadFenraTraAddin(ByVal menuFilesPropertyName As String) As FenraTraGlobalCommands
        'Diagnosis and WinMsg
        Dim mFenraTraGlobalCommands As New FenraTraGlobalCommands
        Try
            ' Resets the counter so ids restart at 1 for each call and stay unique across every
            ' file read in that call. If the first file has three buttons they get 1, 2 and 3, and
            ' the second file's first button gets 4.
            globalIDIndex = 0
            ' late binding avoids unwanted dependency
            Dim mFenraTraUtilities As Object = CreateObject("XPlmComConnector.CXPlmUtilities")
            mFenraTraUtilities.ReadXmlConfigurationFiles()

            Dim FenraTraProperties = mFenraTraUtilities.GetPropertiesByName(menuFilesPropertyName)
            ' A missing property gives the same result shape as a failure: descriptions are
            ' Nothing and the reason is in LogMessages.
            If FenraTraProperties Is Nothing Then
                mFenraTraGlobalCommands.LogMessages.Add("FenraTraGUIModelConverter:ReadFenraTraAddin :: Missing Field 'SolidEdgeMenuFiles' in FenraTra-Properties. Action canceled.")
                mFenraTraGlobalCommands.FenraTraGUIDescriptions = Nothing
                Return mFenraTraGlobalCommands
            End If
            Dim mAddinXMLs As New List(Of String)
            ' Each property value is a semicolon-separated list of file names, so "A.xml;B.xml"
            ' adds two entries and a trailing semicolon adds an empty one.
            For Each Item In FenraTraProperties
                mAddinXMLs.AddRange(Item.get_StringValue.Split(";"))
            Next
            Dim mFenraTraRootDirectory As String = mFenraTraUtilities.GetRootDir

            For Each mAddinXML As String In mAddinXMLs
                ' Names are resolved under the root directory's xml folder: root "C:\Cfg" and
                ' entry "A.xml" give "C:\Cfg\xml\A.xml". An empty entry points at the folder
                ' itself, which File.Exists reports as missing, so it is only logged.
                If Not System.IO.File.Exists(mFenraTraRootDirectory & "\xml\" & mAddinXML) Then
                    mFenraTraGlobalCommands.LogMessages.Add("FenraTraGUIModel:ReadFenraTraAddin :: Missing File " & mFenraTraRootDirectory & "\xml\" & mAddinXML & ". Action canceled.")
                    Continue For
                End If

                Dim addinDocument As XDocument = XDocument.Load(mFenraTraRootDirectory & "\xml\" & mAddinXML)

                ' Exactly one FenraTraAddinGUIModel element is required; a file with none or with
                ' several is logged and skipped, and the remaining files are still read.
                If addinDocument.Descendants("FenraTraAddinGUIModel").Count <> 1 Then
                    mFenraTraGlobalCommands.LogMessages.Add("FenraTraGUIModel:ReadFenraTraAddin :: Missing Field 'FenraTraAddinGUIModel' in " & mAddinXML & ". Action canceled.")
                    Continue For
                End If

                Dim FenraTraAddinGUI As FenraTraAddinGUIModel = FromXElement(Of FenraTraAddinGUIModel)(addinDocument.Descendants("FenraTraAddinGUIModel").First())

                ' A model without an identifier is skipped without a log entry, because it could
                ' not be stored in the dictionary.
                If String.IsNullOrEmpty(FenraTraAddinGUI.AddinIdentifier) Then Continue For

                ' When two files share an identifier, the first file read wins and later ones are
                ' dropped silently.
                If mFenraTraGlobalCommands.FenraTraGUIDescriptions.ContainsKey(FenraTraAddinGUI.AddinIdentifier) Then Continue For

                FenraTraAddinGUI.AddinXML = mAddinXML

                ' The EdgeBar section is optional, so each level is checked before document types
                ' are resolved.
                If Not FenraTraAddinGUI.EdgeBarDefinition Is Nothing _
                   AndAlso Not FenraTraAddinGUI.EdgeBarDefinition.DocumentTypes Is Nothing _
                   AndAlso Not FenraTraAddinGUI.EdgeBarDefinition.DocumentTypes.DTypeCollection Is Nothing Then
                    For Each DocType In FenraTraAddinGUI.EdgeBarDefinition.DocumentTypes.DTypeCollection
                        If DocType.EdgeBars.Count > 0 Then
                            Dim i As Integer = 0
                            For i = 0 To DocType.EdgeBars.Count - 1
                                ' Each document type lists edge bars by id only; the entry is
                                ' replaced with the full definition when exactly one
                                ' EdgeBarCollection item has that id. With zero or several matches
                                ' the reference stays as it is.
                                Dim EdgeBars As List(Of EdgeBar) = (From item In FenraTraAddinGUI.EdgeBarDefinition.EdgeBars.EdgeBarCollection
                                                                Where item.id = DocType.EdgeBars(i).id).ToList
                                If EdgeBars.Count = 1 Then
                                    DocType.EdgeBars(i) = EdgeBars.First
                                End If
                            Next
                        End If
                    Next
                End If


                ' Renumbering must finish before the ribbon pass below. That pass finds
                ' definitions through XMLSourceCommandID, the original XML id, while the copies it
                ' stores carry the new global id.
                For Each Button As Button In FenraTraAddinGUI.CommandDefinition.Buttondefinition.ButtonCollection
                    Button.AddinIdentifier = FenraTraAddinGUI.AddinIdentifier

                    'The original id should still be availeble in Button.XMLSourceCommandID so set a new one.
                    Button.XMLSourceCommandID = Button.id
                    Button.id = GetNewGlobalID()
                    ' A text is replaced only when the lookup gives a non-empty result that
                    ' differs from it. For example, a caption key that resolves to "Save" becomes
                    ' "Save", while a key whose lookup is empty keeps its original text.
                    If Not String.IsNullOrEmpty(mFenraTraUtilities.GetMessage(Button.caption)) AndAlso
                        Button.caption <> mFenraTraUtilities.GetMessage(Button.caption) Then
                        Button.caption = mFenraTraUtilities.GetMessage(Button.caption)
                    End If
                    If Not String.IsNullOrEmpty(mFenraTraUtilities.GetMessage(Button.tooltip)) AndAlso
                        Button.tooltip <> mFenraTraUtilities.GetMessage(Button.tooltip) Then
                        Button.tooltip = mFenraTraUtilities.GetMessage(Button.tooltip)
                    End If
                    If Not String.IsNullOrEmpty(mFenraTraUtilities.GetMessage(Button.statusBarText)) AndAlso
                        Button.statusBarText <> mFenraTraUtilities.GetMessage(Button.statusBarText) Then
                        Button.statusBarText = mFenraTraUtilities.GetMessage(Button.statusBarText)
                    End If

                    Dim i As Integer = 0
                    ' Button-level edge bar references are resolved the same way as the
                    ' document-type ones above, by a unique id match.
                    For i = 0 To Button.EdgeBars.Count - 1
                        Dim EdgeBars As List(Of EdgeBar) = (From item In FenraTraAddinGUI.EdgeBarDefinition.EdgeBars.EdgeBarCollection
                                                            Where item.id = Button.EdgeBars(i).id).ToList
                        If EdgeBars.Count = 1 Then
                            Button.EdgeBars(i) = EdgeBars.First
                        End If
                    Next

                Next

                For Each Ribbon In FenraTraAddinGUI.CommandDefinition.Ribbondefinition.RibbonCollection

                    ' Each ribbon takes the model's menu name, which is used below as the prefix
                    ' for context-menu captions.
                    Ribbon.FenraTraMenuName = FenraTraAddinGUI.FenraTraMenuName

                    For Each Group In Ribbon.Groups
                        ' Keeps the untranslated group name as resourceID before the name below
                        ' may be replaced with its message text.
                        Group.resourceID = Group.name

                        If Not String.IsNullOrEmpty(mFenraTraUtilities.GetMessage(Group.name)) AndAlso
                            Group.name <> mFenraTraUtilities.GetMessage(Group.name) Then
                            Group.name = mFenraTraUtilities.GetMessage(Group.name)
                        End If

                        For i = 0 To Group.Buttons.Count - 1
                            ' A group's button entries are references that carry an XML id, an
                            ' ImageSize and flyouts; they are matched against original ids because
                            ' the definitions were renumbered above.
                            Dim matchingButtons As List(Of Button) = (From selectButton As Button In FenraTraAddinGUI.CommandDefinition.Buttondefinition.ButtonCollection Where selectButton.XMLSourceCommandID = Group.Buttons(i).id).ToList
                            ' With no match or an ambiguous match, the group entry stays as the
                            ' bare reference and processing moves on to the next entry.
                            If matchingButtons.Count <> 1 Then
                                mFenraTraGlobalCommands.LogMessages.Add("FenraTraGUIModel:ReadFenraTraAddin :: Ribbon|Group|Button ButtonDefinition with ID=" & Group.Buttons(i).id.ToString & " not found in " & mAddinXML)
                                Continue For
                            End If

                            ' The serialize-and-deserialize round trip gives a separate copy of
                            ' the definition. Setting ImageSize on the copy therefore leaves the
                            ' shared definition, and other groups that use the same button,
                            ' unchanged.
                            Dim FromButton As Button = FromXElement(Of Button)(ToXElement(Of Button)(matchingButtons.First))
                            FromButton.ImageSize = Group.Buttons(i).ImageSize
                            If String.IsNullOrEmpty(FromButton.ImageSize) Then
                                FromButton.ImageSize = "small"
                            End If
                            ' The copy brings the definition's flyouts, not the group's, so the
                            ' group's own flyout list is saved and put back after the swap.
                            Dim savedFlyoutButtons As FlyoutButtons = Group.Buttons(i).FlyoutButtons
                            Group.Buttons(i) = FromButton
                            Group.Buttons(i).FlyoutButtons = savedFlyoutButtons

                            If Group.Buttons(i).FlyoutButtons.FlyoutButtonCollection.Count > 0 Then

                                ' Each flyout entry is resolved like a group button: a unique
                                ' match on the original id, a private copy, and "small" when no
                                ' size is given.
                                For k = 0 To Group.Buttons(i).FlyoutButtons.FlyoutButtonCollection.Count - 1
                                    Dim FlyoutButtons As List(Of Button) = (From selectButton As Button In FenraTraAddinGUI.CommandDefinition.Buttondefinition.ButtonCollection Where selectButton.XMLSourceCommandID = Group.Buttons(i).FlyoutButtons.FlyoutButtonCollection(k).id).ToList
                                    If FlyoutButtons.Count <> 1 Then
                                        mFenraTraGlobalCommands.LogMessages.Add("FenraTraGUIModel:ReadFenraTraAddin :: Ribbon|Group|Button FlyoutButtonDefinition with ID=" & Group.Buttons(i).FlyoutButtons.FlyoutButtonCollection(k).id.ToString & " not found in " & mAddinXML)
                                        Continue For
                                    End If
                                    Dim FromFlyoutButton As Button = FromXElement(Of Button)(ToXElement(Of Button)(FlyoutButtons.First))
                                    FromFlyoutButton.ImageSize = Group.Buttons(i).FlyoutButtons.FlyoutButtonCollection(k).ImageSize
                                    If String.IsNullOrEmpty(FromFlyoutButton.ImageSize) Then
                                        FromFlyoutButton.ImageSize = "small"
                                    End If
                                    Group.Buttons(i).FlyoutButtons.FlyoutButtonCollection(k) = FromFlyoutButton
                                Next
                            End If
                        Next
                    Next
                    ' Context-menu items keep their own objects; only the id, the source id and
                    ' the caption are taken from or derived via the matching definition.
                    For i = 0 To Ribbon.ContextMenuItems.Count - 1
                        Dim ContextMenuItem As List(Of Button) = (From selectButton As Button In FenraTraAddinGUI.CommandDefinition.Buttondefinition.ButtonCollection Where selectButton.XMLSourceCommandID = Ribbon.ContextMenuItems(i).id).ToList
                        If ContextMenuItem.Count <> 1 Then
                            mFenraTraGlobalCommands.LogMessages.Add("FenraTraGUIModel:ReadFenraTraAddin :: ContextMenu ButtonDefinition with ID=" & Ribbon.ContextMenuItems(i).id.ToString & " not found in " & mAddinXML)
                            Continue For
                        End If
                        ' Moves the item onto the new global id so it refers to the same command
                        ' as the renumbered definition.
                        Ribbon.ContextMenuItems(i).id = ContextMenuItem.First.id
                        Ribbon.ContextMenuItems(i).XMLSourceCommandID = ContextMenuItem.First.XMLSourceCommandID

                        ' The caption becomes menu name, backslash, message text: menu "Tools" and
                        ' a key resolving to "Export" give "Tools\Export". It is written only when
                        ' the lookup is non-empty and the caption is not already that value.
                        If Not String.IsNullOrEmpty(mFenraTraUtilities.GetMessage(Ribbon.ContextMenuItems(i).caption)) AndAlso
                            Ribbon.ContextMenuItems(i).caption <> Ribbon.FenraTraMenuName & "\" & mFenraTraUtilities.GetMessage(Ribbon.ContextMenuItems(i).caption) Then
                            Ribbon.ContextMenuItems(i).caption = Ribbon.FenraTraMenuName & "\" & mFenraTraUtilities.GetMessage(Ribbon.ContextMenuItems(i).caption)
                        End If
                    Next
                Next

                ' A model is added only after all of its references have been resolved, keyed by
                ' its identifier.
                mFenraTraGlobalCommands.FenraTraGUIDescriptions.Add(FenraTraAddinGUI.AddinIdentifier, FenraTraAddinGUI)
            Next
            Return mFenraTraGlobalCommands
        Catch ex As Exception
            ' Any exception drops all descriptions read so far. Callers must check
            ' FenraTraGUIDescriptions for Nothing and read LogMessages, which holds the full
            ' exception text.
            mFenraTraGlobalCommands.LogMessages.Add("FenraTraGUIModel:ReadFenraTraAddin :: " & ex.ToString)
            mFenraTraGlobalCommands.FenraTraGUIDescriptions = Nothing
            Return mFenraTraGlobalCommands
        End Try
    End Function

    ''' <summary>
    ''' Deserializes through the element's own reader, so the element must be the root that
    ''' XmlSerializer expects for T.
    ''' </summary>
    Private Shared Function FromXElement(Of T)(xElement As XElement) As T
        Dim xmlSerializer = New XmlSerializer(GetType(T))
        Return CType(xmlSerializer.Deserialize(xElement.CreateReader()), T)
    End Function

    ''' <summary>
    ''' Serializes obj as type T into an in-memory stream and parses that text back into an
    ''' XElement. Paired with FromXElement, this gives a deep copy.
    ''' </summary>
    Private Shared Function ToXElement(Of T)(obj As Object) As XElement
        Using memoryStream = New MemoryStream()
            Using xmlWriter As TextWriter = New StreamWriter(memoryStream)
                Dim xmlSerializer = New XmlSerializer(GetType(T))
                xmlSerializer.Serialize(xmlWriter, obj)
                Return XElement.Parse(UTF8Encoding.UTF8.GetString(memoryStream.ToArray()))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' This is a hack to provide a configuration-file to the Solidedge and nx-ToolBarImageInstaller, which uses a File (not MemStream)
    ''' </summary>
    ''' <param name="AddinXML">Original Addin-File</param>
    ''' <returns></returns>
    Public Shared Function ReadFenraTraAddinToolBarImageInstaller(ByVal addinXML As String) As FenraTraGlobalCommands
        'Diagnosis and WinMsg
        Dim mFenraTraGlobalCommands As New FenraTraGlobalCommands
        ' There is no Try here, so load and deserialization exceptions reach the caller. Failed
        ' checks return Nothing rather than a result with log entries.
        Dim addinDocument As XDocument = XDocument.Load(addinXML)

        If addinDocument.Descendants("FenraTraAddinGUIModel").Count <> 1 Then
            Return Nothing
        End If

        Dim FenraTraAddinGUI As FenraTraAddinGUIModel = FromXElement(Of FenraTraAddinGUIModel)(addinDocument.Descendants("FenraTraAddinGUIModel").First())

        If (String.IsNullOrEmpty(FenraTraAddinGUI.AddinIdentifier)) Then Return Nothing

        FenraTraAddinGUI.AddinXML = addinXML

        ' This variant does not renumber buttons, translate texts, resolve edge bars or handle
        ' context menus; only ribbon group buttons and flyouts are expanded.
        For Each Ribbon In FenraTraAddinGUI.CommandDefinition.Ribbondefinition.RibbonCollection
            For Each Group In Ribbon.Groups
                Group.resourceID = Group.name
                For i = 0 To Group.Buttons.Count - 1
                    ' Buttons keep their XML ids here, so references are matched on id directly.
                    ' Unmatched or ambiguous entries are skipped without logging.
                    Dim matchingButtons As List(Of Button) = (From selectButton As Button In FenraTraAddinGUI.CommandDefinition.Buttondefinition.ButtonCollection Where selectButton.id = Group.Buttons(i).id).ToList

                    If matchingButtons.Count <> 1 Then Continue For

                    Dim FromButton As Button = FromXElement(Of Button)(ToXElement(Of Button)(matchingButtons.First))
                    FromButton.ImageSize = Group.Buttons(i).ImageSize
                    If String.IsNullOrEmpty(FromButton.ImageSize) Then
                        FromButton.ImageSize = "small"
                    End If
                    ' Only the list is carried over. It is placed in the copy's own FlyoutButtons
                    ' container rather than keeping the group's container object.
                    Dim savedFlyoutButtons As List(Of Button) = Group.Buttons(i).FlyoutButtons.FlyoutButtonCollection
                    Group.Buttons(i) = FromButton
                    Group.Buttons(i).FlyoutButtons.FlyoutButtonCollection = savedFlyoutButtons

                    If Group.Buttons(i).FlyoutButtons.FlyoutButtonCollection.Count > 0 Then

                        ' Flyout entries are resolved on the original id, copied, and default to
                        ' "small" when the reference gives no size.
                        For k = 0 To Group.Buttons(i).FlyoutButtons.FlyoutButtonCollection.Count - 1
                            Dim FlyoutButtons As List(Of Button) = (From selectButton As Button In FenraTraAddinGUI.CommandDefinition.Buttondefinition.ButtonCollection Where selectButton.id = Group.Buttons(i).FlyoutButtons.FlyoutButtonCollection(k).id).ToList
                            If FlyoutButtons.Count <> 1 Then Continue For
                            Dim FromFlyoutButton As Button = FromXElement(Of Button)(ToXElement(Of Button)(FlyoutButtons.First))
                            FromFlyoutButton.ImageSize = Group.Buttons(i).FlyoutButtons.FlyoutButtonCollection(k).ImageSize
                            If String.IsNullOrEmpty(FromFlyoutButton.ImageSize) Then
                                FromFlyoutButton.ImageSize = "small"
                            End If
                            Group.Buttons(i).FlyoutButtons.FlyoutButtonCollection(k) = FromFlyoutButton
                        Next
                    End If
                Next
            Next
        Next
        ' The result holds exactly this one model under its identifier.
        mFenraTraGlobalCommands.FenraTraGUIDescriptions.Add(FenraTraAddinGUI.AddinIdentifier, FenraTraAddinGUI)


        Return mFenraTraGlobalCommands

    End Function


    ''' <summary>
    ''' This is a hack to provide a configuration-file to the Solidedge and nx-ToolBarImageInstaller, which uses a File (not MemStream)
    ''' </summary>
    ''' <param name="MenuFile">Original Addin-File</param>
    ''' <returns></returns>
    Public Shared Function ReadFenraTraAddinToolBarImageInstaller2(ByVal MenuFile As String) As FenraTraGlobalCommands
        'Diagnosis and WinMsg
        Dim mFenraTraGlobalCommands As New FenraTraGlobalCommands
        Try
            ' The path is used exactly as given, with no root directory or xml folder added.
            Dim addinDocument As XDocument = XDocument.Load(MenuFile)

            ' Unlike the variant above, a bad file returns a result with a log entry and an empty
            ' dictionary instead of Nothing.
            If addinDocument.Descendants("FenraTraAddinGUIModel").Count <> 1 Then
                mFenraTraGlobalCommands.LogMessages.Add("FenraTraGUIModel:ReadFenraTraAddin :: Missing Field 'FenraTraAddinGUIModel' in " & MenuFile & ". Action canceled.")
                Return mFenraTraGlobalCommands
            End If

            Dim FenraTraAddinGUI As FenraTraAddinGUIModel = FromXElement(Of FenraTraAddinGUIModel)(addinDocument.Descendants("FenraTraAddinGUIModel").First())

            If String.IsNullOrEmpty(FenraTraAddinGUI.AddinIdentifier) Then
                Return mFenraTraGlobalCommands
            End If

            If mFenraTraGlobalCommands.FenraTraGUIDescriptions.ContainsKey(FenraTraAddinGUI.AddinIdentifier) Then
                Return mFenraTraGlobalCommands
            End If

            FenraTraAddinGUI.AddinXML = MenuFile

            ' globalIDIndex is not reset here, so the new ids continue from whatever value earlier
            ' calls left in the shared counter.
            For Each Button As Button In FenraTraAddinGUI.CommandDefinition.Buttondefinition.ButtonCollection
                Button.AddinIdentifier = FenraTraAddinGUI.AddinIdentifier

                'The original id should still be availeble in Button.XMLSourceCommandID so set a new one.
                Button.XMLSourceCommandID = Button.id
                Button.id = GetNewGlobalID()
            Next

            ' Group buttons and flyouts are resolved as in ReadFenraTraAddin, matched on
            ' XMLSourceCommandID, but with no text translation and no edge bar or context-menu
            ' pass.
            For Each Ribbon In FenraTraAddinGUI.CommandDefinition.Ribbondefinition.RibbonCollection

                Ribbon.FenraTraMenuName = FenraTraAddinGUI.FenraTraMenuName

                For Each Group In Ribbon.Groups
                    Group.resourceID = Group.name

                    For i = 0 To Group.Buttons.Count - 1
                        ' Unmatched references are logged with the file path and left in place as
                        ' bare references.
                        Dim matchingButtons As List(Of Button) = (From selectButton As Button In FenraTraAddinGUI.CommandDefinition.Buttondefinition.ButtonCollection Where selectButton.XMLSourceCommandID = Group.Buttons(i).id).ToList
                        If matchingButtons.Count <> 1 Then
                            mFenraTraGlobalCommands.LogMessages.Add("FenraTraGUIModel:ReadFenraTraAddin :: Ribbon|Group|Button ButtonDefinition with ID=" & Group.Buttons(i).id.ToString & " not found in " & MenuFile)
                            Continue For
                        End If

                        ' A private copy lets each group set its own ImageSize without changing
                        ' the shared definition.
                        Dim FromButton As Button = FromXElement(Of Button)(ToXElement(Of Button)(matchingButtons.First))
                        FromButton.ImageSize = Group.Buttons(i).ImageSize
                        If String.IsNullOrEmpty(FromButton.ImageSize) Then
                            FromButton.ImageSize = "small"
                        End If
                        ' The whole FlyoutButtons object from the group reference is saved and
                        ' restored, as in ReadFenraTraAddin.
                        Dim savedFlyoutButtons As FlyoutButtons = Group.Buttons(i).FlyoutButtons
                        Group.Buttons(i) = FromButton
                        Group.Buttons(i).FlyoutButtons = savedFlyoutButtons

                        If Group.Buttons(i).FlyoutButtons.FlyoutButtonCollection.Count > 0 Then

                            For k = 0 To Group.Buttons(i).FlyoutButtons.FlyoutButtonCollection.Count - 1
                                ' Each flyout entry is looked up by its original XML id among the
                                ' renumbered definitions.
                                Dim FlyoutButtons As List(Of Button) = (From selectButton As Button In FenraTraAddinGUI.CommandDefinition.Buttondefinition.ButtonCollection Where selectButton.XMLSourceCommandID = Group.Buttons(i).FlyoutButtons.FlyoutButtonCollection(k).id).ToList
                                If FlyoutButtons.Count <> 1 Then
                                    mFenraTraGlobalCommands.LogMessages.Add("FenraTraGUIModel:ReadFenraTraAddin :: Ribbon|Group|Button FlyoutButtonDefinition with ID=" & Group.Buttons(i).FlyoutButtons.FlyoutButtonCollection(k).id.ToString & " not found in " & MenuFile)
                                    Continue For
                                End If
                                Dim FromFlyoutButton As Button = FromXElement(Of Button)(ToXElement(Of Button)(FlyoutButtons.First))
                                FromFlyoutButton.ImageSize = Group.Buttons(i).FlyoutButtons.FlyoutButtonCollection(k).ImageSize
                                If String.IsNullOrEmpty(FromFlyoutButton.ImageSize) Then
                                    FromFlyoutButton.ImageSize = "small"
                                End If
                                Group.Buttons(i).FlyoutButtons.FlyoutButtonCollection(k) = FromFlyoutButton
                            Next
                        End If
                    Next
                Next

            Next
            ' A single model is stored under its identifier.
            mFenraTraGlobalCommands.FenraTraGUIDescriptions.Add(FenraTraAddinGUI.AddinIdentifier, FenraTraAddinGUI)
            Return mFenraTraGlobalCommands
        Catch ex As Exception
            ' Only the exception message is logged here. On failure FenraTraGUIDescriptions is set
            ' to Nothing.
            mFenraTraGlobalCommands.LogMessages.Add("FenraTraGUIModel:ReadFenraTraAddin :: " & ex.Message)
            mFenraTraGlobalCommands.FenraTraGUIDescriptions = Nothing
            Return mFenraTraGlobalCommands
        End Try
    End Function

#End Region

End Class
End Namespace
