' Runs check-out, check-in and undo check-out of Solid Edge documents against the vault through
' the PDM connector, then brings the open documents in line with the result. Each operation builds
' a request document from transaction templates in transactionFile: a parent parameter list with
' one child for the model and, where makeConfigDoc yields one, a second child for its
' configuration file. After pdmpConnectorInvoke returns, getOutputTables and tableGetValues copy
' the named result tables out of the first result child. The callers then change file read-only
' states and either reload the active document or refresh the data tree view. Shared state is
' g_sErrorMsg, which checkout and checkin set for the caller, and g_internalReload, which reload
' raises while it closes and reopens a document.
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths

Imports System.IO
Imports System.Reflection
Imports XPlmComDataTypes

Module MAccess
    ''' <summary>
    ''' Checkout:
    ''' Preconditions:
    '''     - Document is already known in Vault
    ''' Description:
    '''     - Checks out the file plus configuration and sets the
    '''       checked out files to writable
    ''' Postconditions:
    '''     - The User has checked out the latest version of the file and
    '''       the file plus configuration is set to RW
    ''' </summary>
    ''' <param name="pDoc">The xPLM document to work on</param>
    ''' <returns>true if checkout is done successfully</returns>
    Public Function checkout(ByRef pDoc As XPlmComDataTypes.IXPlmDocument) As Boolean
        Dim ModelFullName As String
        Dim ActiveDocName As String
        checkout = False

        Try
            logStart(MethodBase.GetCurrentMethod(), 2)

            If pDoc Is Nothing Then
                log(2, "Input parameter doc is nothing")
                Exit Try
            End If
            log(10, pDoc.ParameterList)
            ' The model path comes from the document's own parameter list and is used for the
            ' vault test, the connection and the error message.
            ModelFullName = pDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")

            ' The active document name is captured before the connector call, so each returned
            ' locked file can be matched against the document that was active when checkout
            ' started.
            ActiveDocName = xplmSolidEdge.GetFullName(xplmSolidEdge.GetActiveDocument())
            ' A model outside the vault ends here with the result still False and no connector
            ' call made.
            If Not modelInVault(ModelFullName) Then
                log(2, "Open of (" & ModelFullName & ") from outside SW PDM")
                Exit Try
            End If

            If Not connect(ModelFullName) Then
                log(2, "Connect(" & ModelFullName & ") fails")
                Exit Try
            End If

            Dim pDocOutCheckout As xPlmComDataTypes.IXPlmDocument
            ' doCheckout returns Nothing when a template is missing or an exception occurs;
            ' getOutputTables then returns False, so that case takes the cancel branch below.
            pDocOutCheckout = doCheckout(pDoc)

            ' All four tables start empty. getOutputTables fills the OK table in place and
            ' replaces the other three through ByRef with clones.
            Dim fieldCollectionTableOK As XPlmComDataTypes.IFieldCollectionTable = New XPlmComDataTypes.CFieldCollectionTable
            Dim fieldCollectionTableUnprocessed As XPlmComDataTypes.IFieldCollectionTable = New XPlmComDataTypes.CFieldCollectionTable
            Dim fieldCollectionTableFailed As XPlmComDataTypes.IFieldCollectionTable = New XPlmComDataTypes.CFieldCollectionTable
            Dim fieldCollectionTableAlternate As XPlmComDataTypes.IFieldCollectionTable = New XPlmComDataTypes.CFieldCollectionTable

            'fill the FieldCollectionTables with the values from the pOutput (result of invokeMethod())

            If Not getOutputTables(pDocOutCheckout, "Egflf_GetLocked", fieldCollectionTableOK, "Egflf_GetUnprocessed", fieldCollectionTableUnprocessed,
                                     "Egflf_GetFailed", fieldCollectionTableFailed, "Egflf_GetRetrieved", fieldCollectionTableAlternate) Then
                ' Locked rows go to the OK table and retrieved rows to the alternate table. If all
                ' four result tables are absent or empty, the outcome is treated as a cancel.
                log(2, "getOutputTables for checkout failed (Cancel)")
                ' The failed table is replaced only when it has rows, so the catalog message is
                ' set only then; otherwise g_sErrorMsg keeps its earlier value.
                If fieldCollectionTableFailed IsNot Nothing AndAlso fieldCollectionTableFailed.Count > 0 Then
                    g_sErrorMsg = String.Format(xplmApp.GetMessage("PDMP0084"), ModelFullName)
                End If
                Exit Try
            Else
                If fieldCollectionTableOK IsNot Nothing Then
                    Dim reloaded As Boolean = False
                    For Each fc As XPlmComDataTypes.IFieldCollection In fieldCollectionTableOK
                        Dim ModelFullNameOK As String = fc.getItemByName2("ModelFullName")
                        If stringEqualsIgnoreCase(ModelFullNameOK, ActiveDocName) Then
                            ' The lock test only sets and logs a message; the reload below is
                            ' still attempted.
                            If isLocked(ModelFullNameOK) = True Then
                                g_sErrorMsg = "The file (" + ModelFullNameOK + ") is locked by another process."
                                log(1, g_sErrorMsg)
                            End If
                            Try
                                ' reload closes the active document without saving, clears its
                                ' read-only state and reopens it; its outcome decides whether the
                                ' tree view still needs a refresh.
                                reloaded = reload(ModelFullNameOK, True) 'reload sets also to writable
                            Catch ex As Exception
                                log(1, ex)
                            End Try
                        Else
                            Dim readOnlyState As Boolean = False
                            ' Locked files other than the active document only get their read-only
                            ' state changed and are not reopened.
                            xplmSolidEdge.SetReadOnlyState2(ModelFullNameOK, readOnlyState) 'only set writable for linked documents
                        End If
                    Next
                    ' If the active document was not among the locked rows, or its reload returned
                    ' False, the tree view is refreshed for the document as it stands.
                    If Not reloaded Then  'active Document reloaded
                        setDataTreeListView(xplmSolidEdge.GetActiveDocument())
                    End If
                End If
            End If
            ' Reached only when the connector call returned at least one filled result table.
            ' The early exits, a cancel and exceptions leave the result False.
            checkout = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(2)
        End Try
    End Function

    ''' <summary>
    ''' Acts only when the given path is the active document or bForceReload is set: it closes the
    ''' active document without saving, optionally changes the given file's read-only state, reopens
    ''' the same path and returns True. Otherwise it only updates the active document's model links
    ''' and returns False.
    ''' </summary>
    Friend Function reload(ByVal sModelFullName As String, Optional bSetWritable As Boolean = False, Optional bForceReload As Boolean = False) As Boolean
        ' This function reloads the currently loaded Solid Edge document if it is the same as the document 
        ' passed in. The purpose by doing this is that Solid Edge loses the current document reference.
        Dim documentFullName As String
        Dim readOnlyState As Boolean
        Dim SaveChanges As Boolean
        reload = False
        logStart(MethodBase.GetCurrentMethod(), 3)
        Try
            ' The flag stays set for the whole close and reopen and is cleared in Finally,
            ' including after an exception.
            g_internalReload = True
            SaveChanges = False
            readOnlyState = False
            log(5, sModelFullName & " set writable: " & bSetWritable.ToString)
            ' Both sides are lowercased, so "C:\Vault\A.par" and "c:\vault\a.par" count as the
            ' same document.
            documentFullName = xplmSolidEdge.GetFullName(xplmSolidEdge.GetActiveDocument()).ToLower
            If bForceReload OrElse sModelFullName.ToLower = documentFullName Then
                ' SaveChanges is False, so unsaved edits in the active document are discarded.
                xplmSolidEdge.Close(documentFullName, SaveChanges)
                If bSetWritable Then
                    Try
                        ' A failure to change the state is only logged; the document is still
                        ' reopened.
                        xplmSolidEdge.SetReadOnlyState2(sModelFullName, readOnlyState)
                    Catch ex As Exception
                        log(1, ex.Message)
                    End Try
                End If
                ' The lowercased active path is reopened, even when bForceReload made
                ' sModelFullName differ from it.
                xplmSolidEdge.Open(documentFullName)
                reload = True
            Else
                xplmSolidEdge.UpdateModelLinks(xplmSolidEdge.GetActiveDocument())
            End If
        Catch ex As Exception
            errorhandler(ex)
        Finally
            g_internalReload = False
            logEnd(2)
        End Try
    End Function

    ''' <summary>
    ''' Builds the checkout request from the "checkoutFiles" template with one "checkoutFile" child
    ''' for the document and one for its configuration file, and returns the connector's answer. It
    ''' returns Nothing without calling the connector if any template lookup fails.
    ''' </summary>
    Friend Function doCheckout(doc As xPlmComDataTypes.IXPlmDocument) As xPlmComDataTypes.IXPlmDocument
        doCheckout = Nothing
        logStart(MethodBase.GetCurrentMethod(), 3)
        Try
            Dim pDocIn As IXPlmDocument
            pDocIn = New CXPlmDocument
            pDocIn.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "checkoutFiles", Nothing)
            If pDocIn.ParameterList Is Nothing Then
                Return Nothing
            End If

            Dim pDocInChild As xPlmComDataTypes.IXPlmDocument
            'Parent has a child
            pDocInChild = New CXPlmDocument
            ' The child's parameter list is filled from the template using the given document's
            ' values.
            pDocInChild.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "checkoutFile", doc)
            If (pDocInChild.ParameterList Is Nothing) Then Return Nothing
            If (pDocIn.Children Is Nothing) Then pDocIn.Children = New CXPlmDocumentCollection
            pDocIn.Children.Add(pDocInChild)

            ' Without a configuration document, the request carries only the model child.
            Dim Cfgdoc As CXPlmDocument = makeConfigDoc(doc)
            If Cfgdoc IsNot Nothing Then
                Dim configFileChild As IXPlmDocument
                'Parent has a child
                configFileChild = New CXPlmDocument
                configFileChild.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "checkoutFile", Cfgdoc)
                ' A missing template for the configuration child cancels the whole request, even
                ' though the model child is already built.
                If (configFileChild.ParameterList Is Nothing) Then Return Nothing
                pDocIn.Children.Add(configFileChild)
            End If

            Dim docOutCheckout As xPlmComDataTypes.IXPlmDocument
            ' The result tables that callers read sit in the first child of this returned
            ' document.
            docOutCheckout = pdmpConnectorInvoke(pDocIn, g_ContextIdentifierEnum.checkoutContext)
            pDocIn = Nothing

            Return docOutCheckout
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(3)
        End Try
    End Function

    ''' <summary>
    ''' Appends indented file names to the caller's string. For example, twelve rows give nine names
    ''' and one "...." line, and rows eleven and twelve add nothing.
    ''' </summary>
    Private Sub addFilesToMessageString(ByRef msgString As String, ByVal fct As XPlmComDataTypes.IFieldCollectionTable)
        logStart(MethodBase.GetCurrentMethod(), 10)
        Dim i As Integer = 0
        Dim fc As XPlmComDataTypes.IFieldCollection
        For Each fc In fct
            If i < 9 Then
                msgString &= "    " & fc.getItemByName2("ModelFullName") & Environment.NewLine
            ElseIf i = 9 Then
                msgString &= "     ...." & Environment.NewLine
            End If
            i += 1
        Next
        logEnd(10)
    End Sub

    ''' <summary>
    ''' Only the first document of the collection (index 1) is checked in, together with its
    ''' configuration file. The whole collection is passed on to set read-only states on other open
    ''' documents. The result is False for a null or empty collection, a missing template, a cancel
    ''' or an exception.
    ''' </summary>
    Friend Function checkin(ByVal pDocColl As xPlmComDataTypes.IXPlmDocumentCollection) As Boolean
        checkin = False
        Try
            logStart(MethodBase.GetCurrentMethod(), 3)
            If pDocColl IsNot Nothing Then
                If pDocColl.Count > 0 Then
                    Dim pDoc As xPlmComDataTypes.IXPlmDocument = pDocColl.Item(1)
                    Dim CfgDoc As CXPlmDocument = makeConfigDoc(pDoc)
                    Dim root_ModelFullName As String = pDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                    ' The configuration path is kept so its row can be skipped when the results
                    ' are handled.
                    Dim config_ModelFullName As String = pDoc.ParameterList.FieldCollection.getItemByName2("ModelCfgFullName")

                    'switch to writable
                    Dim root_readOnlyState As Boolean = True
                    ' The root's read-only state is changed before the request; on cancel it is
                    ' set again with False.
                    xplmSolidEdge.SetReadOnlyState2(root_ModelFullName, root_readOnlyState)
                    If Not SetReadOnlyStateOpenDocs(root_ModelFullName, pDocColl) Then
                        log(2, "Error SetReadOnlyStateOpenDocs()")
                    End If
                    If CfgDoc IsNot Nothing Then
                        ' A locked configuration file is only logged and does not stop the
                        ' check-in.
                        If isLocked(config_ModelFullName) Then
                            log(2, "Config File: (" + config_ModelFullName + ")is locked by another process.")
                        End If
                    End If

                    Dim pDocIn As xPlmComDataTypes.IXPlmDocument
                    pDocIn = New CXPlmDocument
                    pDocIn.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "checkinFiles", Nothing)
                    ' Exit Try here leaves the result False without calling the connector.
                    If (pDocIn.ParameterList Is Nothing) Then Exit Try

                    Dim pDocInChild As xPlmComDataTypes.IXPlmDocument
                    'Parent has a child
                    pDocInChild = New CXPlmDocument
                    pDocInChild.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "checkinFile", pDoc)
                    If (pDocInChild.ParameterList Is Nothing) Then Exit Try
                    If (pDocIn.Children Is Nothing) Then pDocIn.Children = New CXPlmDocumentCollection
                    pDocIn.Children.Add(pDocInChild)

                    Dim ofcOK As IFieldCollectionTable
                    Dim ofcUnprocessed As IFieldCollectionTable
                    Dim fieldCollectionTableFailed As IFieldCollectionTable
                    Dim ofcUndoLocked As IFieldCollectionTable

                    If CfgDoc IsNot Nothing Then
                        Dim configFileChild As IXPlmDocument
                        'Parent has a child
                        configFileChild = New CXPlmDocument
                        configFileChild.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "checkinFile", CfgDoc)
                        If (configFileChild.ParameterList Is Nothing) Then Exit Try
                        pDocIn.Children.Add(configFileChild)
                    End If
                    ' The checkin context tells the connector which operation the request belongs
                    ' to.
                    Dim pOutput As IXPlmDocument = pdmpConnectorInvoke(pDocIn, g_ContextIdentifierEnum.checkinContext)

                    pDocIn = Nothing

                    ofcOK = New CFieldCollectionTable
                    ofcUnprocessed = New CFieldCollectionTable
                    fieldCollectionTableFailed = New CFieldCollectionTable
                    ofcUndoLocked = New CFieldCollectionTable

                    'fill the FieldCollectionTables with the values from the pOutput (result of invokeMethod())

                    If getOutputTables(pOutput, "Euflf_GetUnlocked", ofcOK, "Euflf_GetUnprocessed", ofcUnprocessed, Nothing, fieldCollectionTableFailed,
                                       "Euflf_GetUndoLocked", ofcUndoLocked) Then
                        '---Reload of not closed exported documenten---
                        If ofcOK IsNot Nothing Then
                            ' Unlocked rows fill the OK table and undo-locked rows the alternate
                            ' table. The failed table name is Nothing, so tableGetValues never
                            ' looks that table up here.
                            Dim reloaded As Boolean = False
                            Dim filesToGetDetails As New CXPlmDocumentCollection
                            For Each fc As XPlmComDataTypes.IFieldCollection In ofcOK
                                Dim ModelFullName As String = fc.getItemByName2("ModelFullName")
                                ' The case-insensitive match drops the configuration file's row,
                                ' so only model files go on to the detail query.
                                If stringEqualsIgnoreCase(ModelFullName, config_ModelFullName) Then ' the config doc was already written
                                    log(4, "Ignore the Config File: " + ModelFullName)
                                Else
                                    log(4, "CheckedIn: " + ModelFullName)
                                    Dim pDetailsDoc As New CXPlmDocument
                                    pDetailsDoc.ParameterList = New CParameterList
                                    ' Each result row's fields are copied into a fresh document,
                                    ' so the bulk detail query works on separate objects.
                                    pDetailsDoc.ParameterList.FieldCollection.Update(fc)
                                    filesToGetDetails.Add(pDetailsDoc)
                                End If
                            Next
                            ' If the bulk query fails, no read-only state changes or reload
                            ' happen, yet the check-in still ends as True after the tree refresh.
                            If getFileDetailsBulk(filesToGetDetails) Then

                                For Each pDocument As IXPlmDocument In filesToGetDetails
                                    ' Only files reserved in the current vault get their read-only
                                    ' state changed or are reloaded.
                                    If isReservedInCurrentVault(pDocument) Then 'CheckIn from a folder which is used for the version in Vault
                                        root_readOnlyState = False
                                        Dim filename As String = pDocument.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                                        ' A missing local file is only logged; the state change
                                        ' below is still tried.
                                        If Not File.Exists(filename) Then
                                            log(1, "Missing file in local vault: " & filename)
                                        End If
                                        Try
                                            If stringEqualsIgnoreCase(filename, root_ModelFullName) Then
                                                If isLocked(root_ModelFullName) Then
                                                    g_sErrorMsg = "The file (" + root_ModelFullName + ") is locked by another process."
                                                    log(1, g_sErrorMsg)
                                                End If
                                                ' The root is reloaded and made writable; every
                                                ' other reserved file only has its read-only state
                                                ' changed.
                                                reloaded = reload(root_ModelFullName, True)
                                            Else
                                                xplmSolidEdge.SetReadOnlyState2(filename, root_readOnlyState)
                                            End If
                                        Catch ex As Exception
                                            ' Errors are logged per file, so the loop goes on with
                                            ' the remaining documents.
                                            log(1, filename & vbNewLine & ex.Message)
                                        End Try
                                    End If
                                Next
                            End If
                            If Not reloaded Then
                                setDataTreeListView(xplmSolidEdge.GetActiveDocument())
                            End If
                        Else
                            log(1, "nothing selected for checkin")
                        End If
                    Else
                        log(1, "checkin not successfully returned (Cancel)")
                        ' On cancel the root's state is set with False and the result stays False.
                        root_readOnlyState = False
                        Try
                            xplmSolidEdge.SetReadOnlyState2(root_ModelFullName, root_readOnlyState)
                        Catch ex As Exception
                        End Try
                        Exit Try
                    End If
                    ' Reached after any non-empty result, whether or not the detail query
                    ' succeeded.
                    checkin = True
                End If
            End If
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(3)
        End Try
    End Function

    ''' <summary>
    ''' Reverts a check-out: it sends the undo request, downloads the undo-locked files into the
    ''' local cache and then reloads or refreshes the active document. It returns True only after a
    ''' non-empty result; every early exit returns False.
    ''' </summary>
    Friend Function undoCheckOut(ByVal pDoc As xPlmComDataTypes.IXPlmDocument) As Boolean
        undoCheckOut = False
        Try
            Dim ModelFullName As String = String.Empty
            logStart(MethodBase.GetCurrentMethod(), 2)

            If pDoc IsNot Nothing Then
                ModelFullName = pDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                If Not modelInVault(ModelFullName) Then
                    log(2, "Open of (" & ModelFullName & ") from outside SW PDM")
                    ' Exit Try keeps the initial False. The connect failure below jumps to EndSub
                    ' instead; Finally still runs on the way out.
                    Exit Try
                End If
                If Not connect(ModelFullName) Then
                    log(2, "Connect(" & ModelFullName & ") fails")
                    GoTo EndSub
                End If

                ' set the file to read-write
                Dim readOnlyState As Boolean = True
                Try
                    ' Any error while changing the state is ignored, so the undo request is still
                    ' sent.
                    xplmSolidEdge.SetReadOnlyState2(ModelFullName, readOnlyState)
                Catch ex As Exception
                End Try

                Dim pDocInUndoCheckOut As xPlmComDataTypes.IXPlmDocument
                pDocInUndoCheckOut = New CXPlmDocument
                pDocInUndoCheckOut.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "undoCheckoutFiles", Nothing)
                If (pDocInUndoCheckOut.ParameterList Is Nothing) Then
                    undoCheckOut = False
                    GoTo EndSub
                End If

                Dim pDocInUndoCheckOutChild As xPlmComDataTypes.IXPlmDocument
                Dim pDocOutUndoCheckOut As xPlmComDataTypes.IXPlmDocument
                Dim ofcOK As IFieldCollectionTable
                Dim ofcUnprocessed As IFieldCollectionTable
                Dim fieldCollectionTableFailed As IFieldCollectionTable
                Dim ofcUnlocked As IFieldCollectionTable

                'Parent has a child
                pDocInUndoCheckOutChild = New CXPlmDocument
                pDocInUndoCheckOutChild.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "undoCheckoutFile", pDoc)
                If (pDocInUndoCheckOutChild.ParameterList Is Nothing) Then
                    log(2, "undoCheckoutFile is not available")
                    undoCheckOut = False
                    GoTo EndSub
                End If
                If (pDocInUndoCheckOut.Children Is Nothing) Then pDocInUndoCheckOut.Children = New CXPlmDocumentCollection
                pDocInUndoCheckOut.Children.Add(pDocInUndoCheckOutChild)
                pDocOutUndoCheckOut = pdmpConnectorInvoke(pDocInUndoCheckOut, g_ContextIdentifierEnum.undoCheckoutContext)
                pDocInUndoCheckOut = Nothing

                If pDocOutUndoCheckOut IsNot Nothing AndAlso pDocOutUndoCheckOut.Children IsNot Nothing AndAlso pDocOutUndoCheckOut.Children.Count > 0 Then
                    ' Only the first result child is logged, at level 5.
                    log(5, "undoCheckoutFile result:", pDocOutUndoCheckOut.Children.Item(1).ParameterList, True)
                End If

                ' result data
                ofcOK = New CFieldCollectionTable
                ofcUnprocessed = New CFieldCollectionTable
                fieldCollectionTableFailed = New CFieldCollectionTable
                ofcUnlocked = New CFieldCollectionTable

                ' Undo-locked rows fill the OK table and unlocked rows the alternate table; the
                ' failed table is not looked up.
                If getOutputTables(pDocOutUndoCheckOut, "Euflf_GetUndoLocked", ofcOK, "Euflf_GetUnprocessed", ofcUnprocessed, Nothing, fieldCollectionTableFailed,
                                   "Euflf_GetUnLocked", ofcUnlocked) Then
                    'collect the undolocked files and note whether some are not in the local folder
                    Dim isMissingFiles As Boolean = False
                    Dim dicUndoLockedDocuments As Dictionary(Of String, xPlmComDataTypes.IXPlmDocument) = Nothing
                    ' Each undo-locked row is wrapped in a document and keyed by its exact path. A
                    ' repeated path is kept once, but paths that differ only in case both stay,
                    ' because the dictionary uses its default case-sensitive comparer.
                    For Each fc As XPlmComDataTypes.IFieldCollection In ofcOK
                        Dim filename As String = fc.getItemByName2("ModelFullName")
                        If Not File.Exists(filename) Then
                            isMissingFiles = True
                        End If
                        log(5, "Missing file:" + filename)
                        If dicUndoLockedDocuments Is Nothing Then dicUndoLockedDocuments = New Dictionary(Of String, xPlmComDataTypes.IXPlmDocument)
                        Dim doc As IXPlmDocument = New CXPlmDocument
                        doc.ParameterList = New CParameterList
                        ' The row's field collection is assigned directly rather than copied.
                        doc.ParameterList.FieldCollection = fc
                        If Not dicUndoLockedDocuments.ContainsKey(filename) Then dicUndoLockedDocuments.Add(filename, doc)
                    Next
                    'the files will be downloaded
                    If dicUndoLockedDocuments IsNot Nothing AndAlso dicUndoLockedDocuments.Count > 0 Then
                        Dim pDocInGetFilesLocalCache As xPlmComDataTypes.IXPlmDocument = New CXPlmDocument
                        pDocInGetFilesLocalCache.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "getFilesInLocalCache", Nothing)
                        ' When every file already exists locally, ShowDlg is set to "false"; if
                        ' any file is missing, the template's value stays.
                        If Not isMissingFiles Then
                            pDocInGetFilesLocalCache.ParameterList.FieldCollection.getItemByName("ShowDlg").Value = "false"
                        End If
                        ' add the dictionary as children to the document
                        For Each de In dicUndoLockedDocuments
                            Dim pDocChild As xPlmComDataTypes.IXPlmDocument = New xPlmComDataTypes.CXPlmDocument
                            ' Each child's parameter list is filled from the "getFileInLocalCache"
                            ' template with that file's fields.
                            Dim pParameterList As IParameterList = pUtilities.GetXmlParameterList(transactionFile, "getFileInLocalCache", de.Value)
                            pDocChild.ParameterList = pParameterList
                            If (pDocInGetFilesLocalCache.Children Is Nothing) Then
                                pDocInGetFilesLocalCache.Children = New xPlmComDataTypes.CXPlmDocumentCollection()
                            End If
                            pDocInGetFilesLocalCache.Children.Add(pDocChild)
                        Next
                        ' This download goes straight to pdmpConnector.InvokeMethod without a
                        ' context, and its result is not read, so the undo counts as successful
                        ' whatever the download returns.
                        pdmpConnector.InvokeMethod(pDocInGetFilesLocalCache)
                    End If
                    ' This comparison ignores case, like the other name checks in this
                    ' module. The reload does not pass bSetWritable, so the file keeps the
                    ' read-only state set before the undo.
                    If stringEqualsIgnoreCase(ModelFullName, xplmSolidEdge.GetFullName(xplmSolidEdge.GetActiveDocument())) Then
                        reload(ModelFullName)
                    Else
                        ' If another document is active and has unsaved changes, the forced reload
                        ' closes it without saving and reopens it, so those changes are lost.
                        If xplmSolidEdge.IsDirty(xplmSolidEdge.GetActiveDocument) Then
                            reload(ModelFullName, False, True)
                        End If
                        setDataTreeListView(xplmSolidEdge.GetActiveDocument())
                    End If
                Else
                    log(1, "undo checkout not successfully returned (Cancel)")
                    readOnlyState = False
                    ' On cancel the state is set with False and the result is False; an exception
                    ' here goes to the outer Catch.
                    xplmSolidEdge.SetReadOnlyState2(ModelFullName, readOnlyState)
                    Exit Try
                End If
                undoCheckOut = True
            Else
                log(2, "Active doc is nothing")
            End If
        Catch ex As Exception
            errorhandler(ex)
            undoCheckOut = False
        Finally
            logEnd(2)
        End Try
        ' Exit Function skips the EndSub label so a successful run keeps True.
        Exit Function
EndSub:
        ' Reached only through the GoTo jumps above, after Finally has already run.
        undoCheckOut = False
    End Function

    ''' <summary>
    ''' Returns True when the model path appears, ignoring case, in the Egflf_GetLocked table of the
    ''' first result child. pOutput and its Children are used without a null test.
    ''' </summary>
    Public Function objectWasCheckedOut(ByVal pOutput As xPlmComDataTypes.IXPlmDocument, ByVal modelFullName As String) As Boolean

        logStart(MethodBase.GetCurrentMethod, 10)

        Dim tableOutput As IFieldCollectionTable

        tableOutput = tableGetValues("Egflf_GetLocked", pOutput.Children.Item(1).ParameterList)
        If tableOutput IsNot Nothing Then
            For Each fc As XPlmComDataTypes.IFieldCollection In tableOutput
                Dim lockedFullName As String = fc.getItemByName2("ModelFullName")
                If stringEqualsIgnoreCase(modelFullName, lockedFullName) Then
                    log(10, "Object was checked out")
                    logEnd(10)
                    Return True   'checked out
                End If
            Next
        End If
        log(10, "Object NOT checked out")
        logEnd(10)
        Return False        'otherwise not checked out
    End Function
    ''' <summary>
    ''' Test whether the Windows system shows this file as locked
    ''' </summary>
    ''' <param name="filename">file to check</param>
    ''' <returns>True is locked. False otherwise</returns>
    Friend Function isLocked(ByRef filename As String) As Boolean
        ' The file is opened for read and write with FileShare.None and closed at once. A file
        ' that does not exist returns False, and any exception on open returns True, whether it
        ' comes from a sharing violation or from denied access.
        isLocked = False
        Try
            ' Does the file exist
            If File.Exists(filename) Then
                Using inStream As FileStream = New FileStream(filename, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                End Using
            End If
        Catch ex As Exception
            log(10, ex)
            Return True
        End Try
    End Function

    'This method fills the handed over tables with the values from the stated tables in the method result. FieldCollectionTables differ from
    'the Tables specified in the *.xml files (definition of Transaction) because the FieldCollectionTable does not know its name 
    'The name of the target table is stored as parameter of the FieldCollectionTable (which the FieldCollections (transmitted by files)
    'know too
    'Looks up every FieldCollectionTable by the hard coded name of the target table
    'If a FieldCollectionTable with entries is found the method fills the handed over target table with its entries
    ' Returns True if any of the Tables was filled and False if not

    Private Function getOutputTables(pOutput As IXPlmDocument, _
                                     tableNameOK As String, _
                                     ByRef fieldCollectionTableOK As xPlmComDataTypes.IFieldCollectionTable, _
                                     tableNameUnprocessed As String, _
                                     ByRef fieldCollectionTableUnprocessed As xPlmComDataTypes.IFieldCollectionTable, _
                                     tableNameFailed As String, _
                                     ByRef fieldCollectionTableFailed As xPlmComDataTypes.IFieldCollectionTable, _
                                     tableNameAlternate As String, _
                                     ByRef fieldCollectionTableAlternate As xPlmComDataTypes.IFieldCollectionTable _
                                      ) As Boolean

        Dim start As Stopwatch
        logStart(MethodBase.GetCurrentMethod(), 7)
        getOutputTables = False
        ' If the output, its children, the first child or its parameter list is missing, the
        ' result is False and the caller's tables are left unchanged.
        If Not (pOutput Is Nothing OrElse pOutput.Children Is Nothing OrElse pOutput.Children.Item(1) Is Nothing OrElse
       pOutput.Children.Item(1).ParameterList Is Nothing) Then

            If doPerformanceMeasurement Then
                start = Stopwatch.StartNew()
            End If

            Dim tableOK As IFieldCollectionTable = tableGetValues(tableNameOK, pOutput.Children.Item(1).ParameterList)
            If tableOK IsNot Nothing Then
                log(7, "Result: " & tableNameOK & " # = " & tableOK.Count)
                ' The OK table is updated in place, so the caller's object keeps its identity; the
                ' other three are replaced by clones through ByRef.
                fieldCollectionTableOK.Update(tableOK)
            End If

            Dim tableUnprocessed As IFieldCollectionTable = tableGetValues(tableNameUnprocessed, pOutput.Children.Item(1).ParameterList)
            If tableUnprocessed IsNot Nothing Then
                log(7, "Result: " & tableNameUnprocessed & " # = " & tableUnprocessed.Count)
                fieldCollectionTableUnprocessed = tableUnprocessed.clone
            End If

            Dim tableFailed As IFieldCollectionTable = tableGetValues(tableNameFailed, pOutput.Children.Item(1).ParameterList)
            If tableFailed IsNot Nothing Then
                log(7, "Result: " & tableNameFailed & " # = " & tableFailed.Count)
                fieldCollectionTableFailed = tableFailed.clone
            End If

            Dim tableAlternate As IFieldCollectionTable = tableGetValues(tableNameAlternate, pOutput.Children.Item(1).ParameterList)
            If tableAlternate IsNot Nothing Then
                log(7, "Result:" & tableNameAlternate & " # = " & tableAlternate.Count)
                fieldCollectionTableAlternate = tableAlternate.clone
            End If

            ' Any one non-empty table makes the result True. For example, if only the unprocessed
            ' table has rows, the result is True although the OK table is empty.
            getOutputTables = (tableOK IsNot Nothing) Or (tableUnprocessed IsNot Nothing) Or (tableFailed IsNot Nothing) Or (tableAlternate IsNot Nothing)
        End If
        logEnd(7)
    End Function

    Private Function tableGetValues(tableName As String, pParameterList As xPlmComDataTypes.IParameterList) As IFieldCollectionTable
        logStart(MethodBase.GetCurrentMethod(), 10)
        ' A null or empty table name returns Nothing without a lookup.
        If Not String.IsNullOrEmpty(tableName) Then
            Dim tb As ITable = pParameterList.getTable(tableName)
            ' A table with zero rows is treated the same as a table that does not exist.
            If tb IsNot Nothing AndAlso tb.FieldCollectionTable IsNot Nothing AndAlso tb.FieldCollectionTable.Count > 0 Then
                logEnd(10)
                Return tb.FieldCollectionTable 'FieldCollectionTable with entries
            End If
        End If
        logEnd(10)
        Return Nothing 'no corresponding FieldCollectionTable could be found or this one had no entries to fill the table
    End Function

    ''' <summary>
    ''' Maps each row by its upper-cased path, so "A.par" and "a.PAR" share a key, and
    ''' Dictionary.Add throws ArgumentException on the second of them.
    ''' </summary>
    Private Function fillProcessedDictionary(fct As xPlmComDataTypes.IFieldCollectionTable) As Dictionary(Of String, xPlmComDataTypes.IFieldCollection)
        Dim dic As New Dictionary(Of String, xPlmComDataTypes.IFieldCollection)
        For Each fc As xPlmComDataTypes.IFieldCollection In fct
            Dim sMODELFULLNAME As String = fc.getItemByName2("ModelFullName")
            Dim sModelFullNameUpper As String = sMODELFULLNAME.ToUpper
            dic.Add(sModelFullNameUpper, fc)
        Next
        Return dic
    End Function

    ''' <summary>
    ''' This function loooks for the state of the file, whether it is in a checkout state
    ''' </summary>
    ''' <param name="iRoot">the file to be checked</param>
    ''' <returns>true in case of a checkout state</returns>
    Friend Function isCheckedOut(iRoot As xPlmComDataTypes.IXPlmDocument) As Boolean
        ' The details are fetched for a one-item collection holding the same object that
        ' MUtilities.isCheckedOut reads afterwards. A failed fetch or an exception returns False.
        isCheckedOut = False
        Try
            Dim files As New CXPlmDocumentCollection
            files.Add(iRoot)
            If Not getFileDetails(files) Then
                log(2, "getFileDetails() failed")
                Exit Try
            End If

            Return (MUtilities.isCheckedOut(iRoot))
        Catch ex As Exception
            errorhandler(ex)
        End Try
    End Function


End Module
