' Drives saving, check-in and reference handling of Solid Edge models through the PDM connector,
' with the module-level m_Documents collection shared between calls. save gets the active document
' and returns early when there is nothing to do or the model lies outside the vault. Otherwise it
' connects, may save locally, fills m_Documents with a recursive doTraverse over the document
' tree, then checks the collection in and rebuilds the CAD BOM. RefGetAll builds a document tree
' for a model with a shallow pre-traverse, switches to a full-depth traverse when a lookup fails
' or a collected document is reserved, then runs structure checks and appends a configuration
' document for assemblies. RefSetPath turns pairs of old and new reference names into a mapping
' that Solid Edge applies to the model. The helpers build connector requests from transaction-file
' parameter lists to add new files and update references, and copy the returned IDs and lock data
' back onto the input documents.
Imports System.IO
Imports PDMPConnector

Imports XPlmCom = XPlmComDataTypes
Imports XPlmComService

Module MSave

    ''' <summary>
    ''' Documents gathered for one save or config call. save sets it to Nothing at its start and in
    ''' its Finally block, so it holds data only while a call runs. doTraverse adds to it, so it
    ''' must be created before the traversal starts.
    ''' </summary>
    Private m_Documents As XPlmCom.CXPlmDocumentCollection
    ''' <summary>
    ''' Multi-map collection that GetRefConfigInfo creates again, together with m_Documents,
    ''' whenever a ModelFullName is given.
    ''' </summary>
    Private m_DocumentMultiMap As XPlmCom.CXPlmMultiMapDocumentCollection

#Region "SAVE"

    ''' <summary>
    ''' Checkin the current file
    ''' </summary>
    ''' <param name="pInput"></param>
    ''' <param name="saveMode">save mode as of SolidEdge</param>
    ''' <returns>true if successful</returns>
    ''' <remarks></remarks>
    Friend Function save(pInput As XPlmCom.IParameterList, Optional saveMode As Long = 0) As Boolean

        ' The result stays False unless a branch below sets it, and several early exits rely on
        ' this default.
        save = False
        '
        Call logStart(System.Reflection.MethodBase.GetCurrentMethod(), 2)
        Try
            ' pDispatch is the Solid Edge object used for GetFullName and Save. pActiveDoc is the
            ' wrapped document whose parameter list supplies ModelFullName.
            Dim pDispatch As Object = Nothing
            Dim pActiveDoc As XPlmCom.IXPlmDocument
            Dim modelFullName As String = String.Empty
            '
            m_Documents = Nothing
            ' Cleared before any step can set it, so a message from an earlier call is not
            ' reported for this one.
            g_sErrorMsg = String.Empty
            '
            pDispatch = xplmSolidEdge.GetActiveDocument()
            ' With no active dispatch object nothing can be saved, and the result stays False.
            If (pDispatch Is Nothing) Then
                log(2, "Dispatch is nothing")
                Exit Function
            End If
            '
            pActiveDoc = xplmSolidEdge.GetActiveDocument2()
            ' A missing active document counts as success (True), unlike the missing dispatch
            ' above, so the caller goes on without an error.
            If (pActiveDoc Is Nothing) Then
                'no active document
                '
                log(2, "Root document is nothing")
                save = True
                Exit Function
            End If
            '
            modelFullName = pActiveDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            ' Models outside the vault are only logged and reported as success. No connect,
            ' traverse or check-in happens for them.
            If (Not modelInVault(modelFullName)) Then
                '
                'model is NOT in PDM Companion Vault
                '
                'just save it -> Tribon is doing saveAs to path on C:\Windows\TEMP
                log(2, "Open of (" & modelFullName & ") from outside SW PDM")
                save = True
                Exit Function
            End If
            '
            Dim doTraverse As Boolean = (pInput.FieldCollection.getItemByName2("doTraverse") <> "false")
            If (doTraverse) Then
                m_Documents = New XPlmCom.CXPlmDocumentCollection()
            Else
                pActiveDoc = pInput.FieldCollection.getItemByName("RootDocument").value
                m_Documents = pInput.FieldCollection.getItemByName("Documents").value
            End If

            ' pActiveDoc can only be Nothing here when it came from the input's RootDocument
            ' field.
            If (pActiveDoc Is Nothing) Then
                log(2, "Root is nothing")
                Exit Function
            End If
            '
            'select active doc as pInput
            log(4, "Active Doc: ", pActiveDoc.ParameterList, True)
            '
            modelFullName = pActiveDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            ' The connection uses the root's model name, which can differ from the name checked
            ' against the vault above when the root came from the input.
            If (Not connect(modelFullName)) Then
                log(1, "Error: connect(" & modelFullName & ")")
                Exit Function
            End If
            '
            If (doTraverse) Then
                ' sFilename is only logged. The write-access check below uses modelFullName
                ' instead.
                Dim sFilename As String = xplmSolidEdge.GetFullName(pDispatch)
                log(3, "GetFullModelName() = " & sFilename)
                '
                If saveMode = 0 Then
                    'get seDefaultSaveMode from engine set config
                    saveMode = CInt(xplmApp.GetProperty("SolidEdgeDefaultSaveMode"))
                End If
                '
                Dim hasWriteAccess As Boolean = pUtilities.FileAccess(modelFullName, 2)
                '
                If (hasWriteAccess) Then
                    ' The local save runs only when FileAccess reports access for mode 2. Without
                    ' it the save is skipped, yet the log below still reports a local save and
                    ' processing goes on.
                    xplmSolidEdge.Save(pDispatch)
                End If
                log(3, "Model saved locally")
            End If
            '
            ' now traverse document tree
            If (doTraverse) Then
                Dim traverseResult As Boolean
                ' The call is qualified with the module name because doTraverse is also a local
                ' Boolean here. A failed traversal is only logged, and the documents collected
                ' before the failure still go to check-in.
                traverseResult = MSave.doTraverse(pActiveDoc, "not in use")
                If (Not traverseResult) Then
                    log(2, "doTraverse failed")
                End If
            End If
            '
            If (m_Documents Is Nothing) Then
                ' Reached when the input supplied no Documents value, because the traversal branch
                ' always creates the collection.
                log(2, "doTraverse returns nothing")
                save = False
                Exit Function
            End If
            '
            '
            If (Not MAccess.checkin(m_Documents)) Then
                ' A failed check-in still returns True and skips the BOM update, as the workaround
                ' note below explains.
                log(2, "checkin() fails")
                save = True
                'ok we are at FIN. temporary workaround until we have solved the problem with readonly while saving.
                'especially for assm the save operation recognized the model is in use
                'and if I want to save, PDM checkout silently in the background
            ElseIf (Not MBom.createCADBOM()) Then
                ' A BOM failure after a successful check-in returns False.
                save = False
            Else
                save = True
                log(2, "SolidEdge BOM updated")
            End If

        Catch ex As Exception
            ' The exception goes to errorhandler, and save keeps whatever value it had before the
            ' throw, which is False unless a branch had already set it.
            errorhandler(ex)
        Finally
            ' Dropping the collection here keeps documents from one save out of the next call.
            m_Documents = Nothing
            Call logEnd(2)
        End Try

    End Function

    ''' <summary>
    ''' Returns the model's directory when it lies under the local vault folder. Otherwise it can
    ''' ask the connector for a target folder. An empty string means no directory was found. The
    ''' ByRef argument is only read.
    ''' </summary>
    Private Function getBaseDirectoryForSave(ByRef modelPathName As String) As String
        '
        Call MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)
        '
        getBaseDirectoryForSave = String.Empty
        '
        Try
            Dim browse As Boolean = False
            ' GetDirectoryName drops the file name, so the test below compares folders only.
            Dim baseDirectory As String = Path.GetDirectoryName(modelPathName)
            Dim filename As String = Path.GetFileName(modelPathName)
            log(10, "baseDirectory: " & baseDirectory)
            log(10, "LocalVaultDir: " & LocalVaultDir & "\")
            ' The appended backslash stops a sibling folder whose name only starts with the vault
            ' name from matching, and case is ignored. For example, with vault C:\Vault the folder
            ' C:\Vault\A matches but C:\VaultOld does not.
            If (baseDirectory.StartsWith(LocalVaultDir & "\", StringComparison.InvariantCultureIgnoreCase)) Then 'LocalVaultDir has no backslash at the end
                getBaseDirectoryForSave = baseDirectory
                Exit Function
            End If
            If (browse) Then
                'set default directory to local vault root folder
                Dim pInput As XPlmCom.IXPlmDocument = New XPlmCom.CXPlmDocument
                ' The browse request comes from the browseFolder entry of the transaction file,
                ' and the chosen folder comes back in the TargetPath field.
                pInput.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "browseFolder", Nothing)
                If (pInput Is Nothing) Then
                    log(1, "browseFolder not set")
                    Exit Function
                End If
                Dim result As XPlmCom.IXPlmDocument = MUtilities.pdmpConnectorInvoke(pInput, g_ContextIdentifierEnum.browseFolderContext)
                pInput = Nothing
                Dim targetPath As String = result.ParameterList.FieldCollection.getItemByName2("TargetPath")
                ' An empty TargetPath leaves the result as an empty string.
                If Not String.IsNullOrEmpty(targetPath) Then
                    '
                    getBaseDirectoryForSave = targetPath
                End If
            Else
                log(1, "select folder for save disabled")
            End If

            log(2, "BaseDirectory = " & getBaseDirectoryForSave)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            Call MUtilities.logEnd(2)
        End Try

    End Function

    Private Function objectHasAttribute(ByVal iDispatch As Object) As Boolean

        ' Returns False for any object passed in, and the call is still logged at level 10.
        Call logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)
        '
        ' SE doesnt't have attributes on objects
        '
        Call logEnd(10)
        Return False
    End Function

    ''' <summary>
    ''' Recursive traverse the product structur
    ''' - put all filenames in the collection
    ''' - references -> must be replaced while traversing because
    ''' of unmodified memory modell
    ''' </summary>
    ''' <returns></returns>
    Private Function doTraverse(pInputDoc As XPlmCom.IXPlmDocument, baseDirectory As String) As Boolean

        ' Adds each document before its children, so the collection is depth-first pre-order with
        ' the root first. Example: root R with children A (which has child A1) and B gives R, A,
        ' A1, B. A document reached through two parents is added twice.
        doTraverse = False
        Call logStart(System.Reflection.MethodBase.GetCurrentMethod, 4)

        Try

            'recursive traversing the product structure
            m_Documents.Add(pInputDoc)
            '
            If (pInputDoc.Children IsNot Nothing) Then
                For Each xplmDoc As XPlmCom.CXPlmDocument In pInputDoc.Children
                    ' The result of the recursive call is ignored. An exception in a subtree is
                    ' handled by errorhandler inside that call, and the siblings are still
                    ' visited, so the top-level result is False only when the root's own step
                    ' throws.
                    doTraverse(xplmDoc, baseDirectory)
                Next
            Else
                log(6, "no children")
            End If

            doTraverse = True

        Catch ex As Exception
            errorhandler(ex)
        End Try

        Call logEnd(4)

    End Function

    ''' <summary>
    ''' Now preset all items in the list to modified, because they must be all readonly and saved (all are renamed)
    ''' - needed for active children, but with inactive document this isn't neccesary. 
    '''   It works well without this recursive call
    ''' - open documents -> set to modified only PatrcelPath not FullName
    ''' </summary>
    ''' <param name="idoc"></param>
    Private Sub setObjectsToModified(idoc As XPlmCom.IXPlmDocument)

        ' Reads ParcelPath and only logs it when it is set. Exceptions are swallowed without
        ' logging, and logEnd runs in every case.
        Try
            '
            Call logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)
            '
            Dim parcelPath As String = idoc.ParameterList.FieldCollection.getItemByName2("ParcelPath")
            '
            If Not String.IsNullOrEmpty(parcelPath) Then
                'set parcelpath to modified - active parts parcelpath is empty
                Call log(10, "SD: calling setModified for parcel path " & parcelPath)
            End If
        Catch ex As Exception
        Finally
            Call logEnd(10)
        End Try

    End Sub

    ''' <summary>
    ''' save temp windows file location + fileID found to original file location
    ''' </summary>
    Private Function addFiles(xplmDocumentColl As XPlmCom.IXPlmDocumentCollection) As Boolean

        ' Collects the documents that have no FileID into one addFiles request. It then copies the
        ' IDs and lock data the connector returns onto the matching input documents, matched by
        ' ModelFullName.
        Try

            Call logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)

            Dim result As XPlmCom.IXPlmDocument
            Dim addFilesInput As XPlmCom.IXPlmDocument
            Dim addFilesCollection As XPlmCom.IXPlmDocumentCollection = Nothing
            Dim modelDir As String = Nothing
            Dim modelFullNameDocDictAdd As Dictionary(Of String, XPlmCom.IXPlmDocument) = Nothing
            '
            For Each doc As XPlmCom.IXPlmDocument In xplmDocumentColl
                '
                Dim fileID As String = doc.ParameterList.FieldCollection.getItemByName2("FileID")
                ' An empty FileID or "0" marks a document that is not yet in the vault. All other
                ' documents are skipped.
                If String.IsNullOrEmpty(fileID) OrElse "0".Equals(fileID) Then
                    'reincluded, so that a temp documents can be saved. This is necessary to save new drawing newly created in multi configuration environment
                    Dim modelFullName As String = doc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                    If modelFullNameDocDictAdd Is Nothing Then
                        modelFullNameDocDictAdd = New Dictionary(Of String, XPlmCom.IXPlmDocument)
                    End If
                    ' A second document with the same ModelFullName is registered only once.
                    If modelFullNameDocDictAdd.ContainsKey(modelFullName) Then
                        ' The dictionary compares keys with case, unlike the name matching on the
                        ' result further down. Two names that differ only in case therefore both
                        ' go into the request.
                        Continue For
                    End If
                    modelFullNameDocDictAdd.Add(modelFullName, doc)
                    '
                    addFilesInput = New XPlmCom.CXPlmDocument
                    ' The per-file request is filled from the addFile entry of the transaction
                    ' file using this document. When that leaves TargetPath empty, the model's own
                    ' directory from GetPathByFullname is used.
                    addFilesInput.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "addFile", doc)
                    'targetPath can be set multiple times
                    If (String.IsNullOrEmpty(addFilesInput.ParameterList.FieldCollection.getItemByName2("TargetPath"))) Then
                        modelDir = pUtilities.GetPathByFullname(modelFullName)
                        Dim pField As XPlmCom.IField = New XPlmCom.CField
                        pField.name = "TargetPath"
                        pField.value = modelDir
                        addFilesInput.ParameterList.FieldCollection.update2(pField)
                    End If
                    '
                    If (addFilesCollection Is Nothing) Then
                        addFilesCollection = New XPlmCom.CXPlmDocumentCollection()
                    End If
                    '
                    addFilesCollection.Add(addFilesInput)
                End If
            Next

            ' With no new documents no request is sent, and the function still returns True.
            If (addFilesCollection IsNot Nothing) Then

                'prepare input
                Dim pInput As XPlmCom.IXPlmDocument = New XPlmCom.CXPlmDocument
                pInput.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "addFiles", Nothing)
                ' A missing addFiles entry returns False before anything is sent.
                If (pInput.ParameterList Is Nothing) Then
                    Return False
                End If
                pInput.Children = addFilesCollection
                ' The per-file requests travel as children of one addFiles request, so the
                ' connector is called once for all new documents.
                result = MUtilities.pdmpConnectorInvoke(pInput, g_ContextIdentifierEnum.addFilesContext)
                pInput = Nothing
                If (result IsNot Nothing) Then
                    If (result.Children IsNot Nothing) Then
                        ' Each returned document is matched to the first input document with the
                        ' same ModelFullName, ignoring case. FileID and FolderID are copied, and
                        ' the lock computer, user and path go into the mbsLock fields.
                        For Each newlyAddedDoc As XPlmCom.IXPlmDocument In result.Children
                            Dim addedFullName As String = newlyAddedDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                            If Not String.IsNullOrEmpty(addedFullName) Then
                                For Each xplmDoc As XPlmCom.IXPlmDocument In xplmDocumentColl
                                    Dim inputFullName As String = xplmDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                                    If stringEqualsIgnoreCase(addedFullName, inputFullName) Then
                                        Dim fileID As String = newlyAddedDoc.ParameterList.FieldCollection.getItemByName2("FileID")
                                        xplmDoc.ParameterList.FieldCollection.getItemByName("FileID").value = fileID
                                        Dim folderID As String = newlyAddedDoc.ParameterList.FieldCollection.getItemByName2("FolderID")
                                        xplmDoc.ParameterList.FieldCollection.getItemByName("FolderID").value = folderID
                                        Dim lockedOnComputer As String = newlyAddedDoc.ParameterList.FieldCollection.getItemByName2("LockedOnComputer")
                                        xplmDoc.ParameterList.FieldCollection.getItemByName("mbsLockComputer").value = lockedOnComputer
                                        Dim lockedByUser As String = newlyAddedDoc.ParameterList.FieldCollection.getItemByName2("LockedByUser")
                                        'set mbsLocUser in PDMP doc collection so that PUpdateRefColl can use it
                                        xplmDoc.ParameterList.FieldCollection.getItemByName("mbsLockUser").value = lockedByUser
                                        Dim lockPath As String = newlyAddedDoc.ParameterList.FieldCollection.getItemByName2("LockPath")
                                        xplmDoc.ParameterList.FieldCollection.getItemByName("mbsLockPath").value = lockPath
                                        Exit For
                                    End If
                                Next
                            End If
                        Next
                    End If
                End If
            End If

            ' Also True when the connector returns Nothing or no children. Only a missing addFiles
            ' list or an exception returns False.
            Return True

        Catch ex As Exception
            errorhandler(ex)
            Return False
        Finally
            Call logEnd(3)
        End Try

    End Function

    ''' <summary>
    ''' update references funktion expects only reserved objects
    ''' </summary>
    ''' <param name="xplmDocumentColl"></param>
    ''' <returns></returns>
    Private Function updateReferences(xplmDocumentColl As XPlmCom.IXPlmDocumentCollection) As Boolean
        ' Builds one updateReferences request that holds a child for each document reserved in the
        ' current vault, each child carrying that document's own children, and sends it once.
        Dim result As XPlmCom.IXPlmDocument
        Try

            Call logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)

            Dim updateReferenceInput As XPlmCom.IXPlmDocument = New XPlmCom.CXPlmDocument
            updateReferenceInput.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "updateReferences", Nothing)
            For Each xplmDocument As XPlmCom.IXPlmDocument In xplmDocumentColl
                ' Documents not reserved in the current vault are left out of the request.
                If MUtilities.isReservedInCurrentVault(xplmDocument) Then
                    Dim updateReferenceInputLocal As XPlmCom.IXPlmDocument = New XPlmCom.CXPlmDocument
                    updateReferenceInputLocal.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "updateReference", xplmDocument.ParameterList)
                    If (updateReferenceInputLocal.ParameterList Is Nothing) Then
                        ' Returns False at the first document whose updateReference list cannot be
                        ' built, before anything is sent.
                        Return False
                    End If

                    ' mpUpdateRef method of caller already uses already loaded pclist file, so that the visibility doesn't need to be handled pessimistically in updating references.
                    updateReferenceInputLocal.ParameterList.FieldCollection.removeByName("Quantity")    ' needed, but not visible

                    ' Each reserved document gets its own children collection, which stays empty
                    ' when it has no children.
                    updateReferenceInputLocal.Children = New XPlmCom.CXPlmDocumentCollection

                    If xplmDocument.Children IsNot Nothing AndAlso xplmDocument.Children.Count > 0 Then

                        ' Child names are compared in upper case, so two children whose
                        ' ModelFullName differs only in case become one reference entry.
                        Dim addedChildNames As New HashSet(Of String)
                        'recursively set root documents of every entry in root document collection
                        For Each xplmChildDocument As XPlmCom.IXPlmDocument In xplmDocument.Children
                            If xplmChildDocument.ParameterList.FieldCollection IsNot Nothing Then
                                Dim xplmDocumentName As String = xplmChildDocument.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                                If String.IsNullOrEmpty(xplmDocumentName) Then
                                    Call log(2, "ModelFullName not set")
                                End If
                                'avoid putting another item in 'references' with the same name
                                If Not addedChildNames.Contains(xplmDocumentName.ToUpper) Then
                                    addedChildNames.Add(xplmDocumentName.ToUpper) 'now it's contained
                                    '
                                    Dim xplmChildDocumentLocal As XPlmCom.IXPlmDocument = New XPlmCom.CXPlmDocument
                                    xplmChildDocumentLocal.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "updateReference", xplmChildDocument.ParameterList)
                                    Call updateReferenceInputLocal.Children.Add(xplmChildDocumentLocal)
                                End If
                            End If
                        Next
                    End If
                    ' The outer children collection is created with the first reserved document.
                    ' If no document is reserved, the request is sent with no children.
                    If updateReferenceInput.Children Is Nothing Then
                        updateReferenceInput.Children = New XPlmCom.CXPlmDocumentCollection
                    End If
                    updateReferenceInput.Children.Add(updateReferenceInputLocal)
                End If
            Next
            ' The connector result is not inspected, so True means only that no exception
            ' occurred.
            result = MUtilities.pdmpConnectorInvoke(updateReferenceInput, g_ContextIdentifierEnum.updateReferenceContext)
            updateReferenceInput = Nothing
            '
            updateReferences = True
        Catch ex As Exception
            errorhandler(ex)
            updateReferences = False
        Finally
            Call logEnd(3)
        End Try

    End Function

    ''' <summary>
    ''' added to separate actions with missing AppActive
    ''' </summary>
    Private Sub performPropertyUpdate(xplmDocumentColl As XPlmCom.IXPlmDocumentCollection, _
                                      pDispatch As Object, baseDirectory As String, setModifyFlagAndDoSave As Boolean)

        ' Reads local versions for the whole collection first, then saves the dispatch object in
        ' Solid Edge only when setModifyFlagAndDoSave is True.
        Call MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)

        Call MProperties.getLocalVersions(xplmDocumentColl)

        If (setModifyFlagAndDoSave) Then
            log(4, "SE: calling Save")
            xplmSolidEdge.Save(pDispatch)
        End If

        Call MUtilities.logEnd(3)

    End Sub

#End Region

#Region "COMMANDO - REFGETALL"


    Friend Function RefGetAll(pInput As XPlmCom.IXPlmDocument) As XPlmCom.IXPlmDocument
        ' The result stays Nothing when the input is missing, when ModelFullName is empty, when
        ' the traverse yields nothing, or when an exception occurs before the assignment.
        RefGetAll = Nothing
        '
        Try
            '
            Call MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)
            '
            'SE traversed document
            Dim traversedDoc As XPlmCom.IXPlmDocument = Nothing
            ' One options object serves both the pre-traverse and the full traverse, so the filter
            ' set below applies to both and only Level changes.
            Dim traverseOptions As XPlmSolidEdgeConnector.SolidEdgeTraverseOptions = New XPlmSolidEdgeConnector.SolidEdgeTraverseOptions
            '
            'start traverseModelEx -> doTraverse -> goThroughPart | setPartLocal or save modifiedParts 

            If Not (pInput Is Nothing) Then
                Dim modelFullName As String = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                log(3, "ModelFullName: " & modelFullName)
                If Not String.IsNullOrEmpty(modelFullName) Then
                    traverseOptions.Components = False 'dtNOComponents
                    traverseOptions.ShowProgressControl = True
                    traverseOptions.Filter = New XPlmCom.CFieldCollection
                    traverseOptions.Filter.addField("NotStartSolidEdge", "true")   ' (we must set this, else Solid Edge would start)
                    If isAnnihilateInterPartForPerformance() Then
                        'for performance 
                        traverseOptions.Filter.addField("SuppressInterPartRelationship", "true")
                    End If
                    '
                    '
                    Dim needFullTraverse As Boolean = True
                    ' When pre-traversing is off, needFullTraverse stays True and only the
                    ' full-depth traverse runs.
                    If isRefGetAllUsesPreTraversing() Then
                        'reduce first level to assm in order to get target part files
                        Dim modelType As String = xplmSolidEdge.GetModelType3(modelFullName)
                        ' Model type "2" gets Level 3 and its grandchildren are checked. Every
                        ' other type gets Level 2 and its direct children are checked.
                        If "2" = modelType Then
                            traverseOptions.Level = 3 'dtLevel3   ' 2nd level (under parts and assemblies)
                        Else ' must be .dft doc, which also can have level 3
                            traverseOptions.Level = 2 'dtLevel2   ' 1st level
                        End If
                        traversedDoc = xplmSolidEdge.TraverseModel21(modelFullName, traverseOptions)
                        Dim xplmDocumentCollectionToVerifyPreTraversing As New XPlmCom.CXPlmDocumentCollection
                        If traversedDoc.Children IsNot Nothing Then
                            For Each xplmDoc As XPlmCom.IXPlmDocument In traversedDoc.Children
                                If traverseOptions.Level = 3 Then
                                    If xplmDoc.Children IsNot Nothing Then
                                        For Each xplmChildDoc As XPlmCom.IXPlmDocument In xplmDoc.Children
                                            xplmDocumentCollectionToVerifyPreTraversing.Add(xplmChildDoc)
                                        Next
                                    End If
                                Else
                                    xplmDocumentCollectionToVerifyPreTraversing.Add(xplmDoc)
                                End If
                            Next

                        End If
                        ' needFullTraverse starts as True, which means a full-depth traverse. It
                        ' drops to False only when the bulk lookup succeeds and none of the
                        ' collected documents is reserved in the current vault. In that case the
                        ' shallow result is returned as it is. Example: bulk lookup succeeds for 5
                        ' documents, none reserved, so there is no second TraverseModel21 call. If
                        ' 1 of the 5 is reserved, the full traverse runs. If the bulk lookup
                        ' fails, the full traverse runs.
                        If getFileDetailsBulk(xplmDocumentCollectionToVerifyPreTraversing) Then
                            needFullTraverse = False
                            For Each xplmDoc As XPlmCom.IXPlmDocument In xplmDocumentCollectionToVerifyPreTraversing
                                If isReservedInCurrentVault(xplmDoc) Then
                                    needFullTraverse = True
                                    Exit For
                                End If
                            Next
                        End If
                        '
                        '
                    End If

                    '
                    '
                    If needFullTraverse Then 'i.e. need complete new traverse
                        'full depth model
                        traverseOptions.Level = -1 'dtAll depth
                        ' Level -1 asks for the full depth, and its result replaces any
                        ' pre-traverse result.
                        traversedDoc = xplmSolidEdge.TraverseModel21(modelFullName, traverseOptions)
                    End If

                    ' RefGetAll then returns Nothing, because the exit comes before traversedDoc is
                    ' assigned to the result.
                    If IsNothing(traversedDoc) Then
                        log(2, "Error: TraverseModel21 returns Nothing")
                        Exit Function
                    End If
                    If IsNothing(traversedDoc.Children) Then
                        ' An empty children collection is created so that the configuration
                        ' document can be appended below without a null check.
                        traversedDoc.Children = New XPlmCom.CXPlmDocumentCollection()
                    End If
                    'next check for missing files
                    Dim pMissingFiles As XPlmCom.IFieldCollection
                    ' Missing files are only logged and do not stop the tree from being returned.
                    pMissingFiles = xplmSolidEdge.GetMissingFiles()
                    If (Not IsNothing(pMissingFiles)) Then
                        log(1, $"Missing Files: {vbCrLf}", pMissingFiles, False)
                    End If
                    ' 
                    Dim partOrAssemblyDoc As XPlmCom.IXPlmDocument
                    ' Starts as Nothing before it is handed to CheckForAssemblyDrivenGeometry.
                    partOrAssemblyDoc = Nothing
                    '
                    '
                    MUtilities.CheckStructureForFOP(traversedDoc)
                    '
                    Call MUtilities.CheckForAssemblyDrivenGeometry(traversedDoc, partOrAssemblyDoc)
                    '
                    Call MUtilities.CheckRecursion(traversedDoc)

                    log(9, "RefGetAll result doc:", traversedDoc, -1)
                    '
                    If isAssembly(traversedDoc) Then
                        ' For assemblies, the document from makeConfigDoc is appended as the last
                        ' top-level child when one is produced.
                        Dim xplmConfigDoc As XPlmCom.CXPlmDocument = makeConfigDoc(traversedDoc)
                        If (xplmConfigDoc IsNot Nothing) Then
                            '
                            Call traversedDoc.Children.Add(xplmConfigDoc)
                        End If
                    End If
                    '
                Else
                    log(2, "Error: ModelFullName is not set")
                End If

                ' Also reached when ModelFullName is empty, in which case traversedDoc is still
                ' Nothing.
                RefGetAll = traversedDoc

            Else
                log(2, "Error: pInput is NULL")
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            Call MUtilities.logEnd(3)
        End Try

    End Function


#End Region

#Region "COMMANDO - REFSETPATH"

    ''' <summary>
    ''' Caller expects doTraverse - autoload corrected
    ''' </summary>
    ''' <param name="pInput"></param>
    ''' <param name="pOutput"></param>
    ''' <returns></returns>
    Public Function RefSetPath(pInput As XPlmCom.IXPlmDocument, pOutput As XPlmCom.IXPlmDocument) As Boolean
        'caution: filename without path in Soft SE

        RefSetPath = False

        ' Maps each child's mpbRefId (old name) to its mbsPath (new name) and hands the map to
        ' ReplaceReferencedDocument for the model. Returns True whenever pInput is given, even
        ' with an empty model name or no children.
        Try

            Call logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)

            If Not (pInput Is Nothing) Then
                Dim modelFullName As String = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                log(3, "ModelFullName: " & modelFullName)
                If Not String.IsNullOrEmpty(modelFullName) Then

                    log(5, "replace references start")
                    Dim xplmDocumentCollection As XPlmCom.IXPlmDocumentCollection = pInput.Children
                    If xplmDocumentCollection IsNot Nothing AndAlso xplmDocumentCollection.Count > 0 Then
                        ' Field names hold the old reference names, and the values hold the new
                        ' ones.
                        Dim oldNewMappingFileColl As XPlmCom.IFieldCollection = New XPlmCom.CFieldCollection
                        For Each xplmDocument As XPlmCom.IXPlmDocument In xplmDocumentCollection
                            log(5, xplmDocument.ParameterList)
                            ' A child whose old name has a cfg extension, in any case, ends the
                            ' loop, so the children after it are not mapped either.
                            Dim oldName As String = xplmDocument.ParameterList.FieldCollection.getItemByName2("mpbRefId")
                            Dim newName As String = xplmDocument.ParameterList.FieldCollection.getItemByName2("mbsPath")
                            '
                            If pUtilities.GetExtension(oldName).ToLower = "cfg" Then
                                'do not process cfg files
                                Exit For
                            End If
                            '
                            log(5, String.Format("OldName = {0}, NewName = {1}", oldName, newName))
                            ' Names that are equal apart from case are left out. For example,
                            ' part.par and PART.PAR give no mapping entry.
                            If Not stringEqualsIgnoreCase(oldName, newName) Then
                                oldNewMappingFileColl.AddField(oldName, newName)
                            End If
                        Next
                        If oldNewMappingFileColl.Count > 0 Then
                            ' Called only when at least one reference name really changes.
                            xplmSolidEdge.ReplaceReferencedDocument(modelFullName, oldNewMappingFileColl)
                        End If
                    End If
                Else
                    log(2, "Error: ModelFullName is not set")
                End If

                RefSetPath = True
            Else
                log(2, "Error: pInput is NULL")
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            Call logEnd(3)
        End Try

    End Function

    Public Function GetRefConfigInfo(pInput As XPlmCom.IXPlmDocument, pOutput As XPlmCom.IXPlmDocument) As Boolean

        Try

            ' Creates both shared collections again when the input has a ModelFullName and returns
            ' True. With an empty name they keep their earlier contents.
            Call logStart(System.Reflection.MethodBase.GetCurrentMethod, 4)

            Dim modelFullName As String = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            If Not String.IsNullOrEmpty(modelFullName) Then

                ' Replacing the collections drops any documents left over from an earlier call.
                m_Documents = New XPlmCom.CXPlmDocumentCollection()
                m_DocumentMultiMap = New XPlmCom.CXPlmMultiMapDocumentCollection()

            End If

            GetRefConfigInfo = True

        Catch ex As Exception

            ' Exceptions are logged at level 4 and not passed to errorhandler.
            Call log(4, ex)

            ' A bare Throw passes the same exception on with its original stack trace.
            Throw

        Finally

            Call logEnd(4)

        End Try

    End Function
#End Region

End Module
