Imports System.Resources
Imports System.Runtime.InteropServices
Imports XPlmComConnector

Imports XPlmComDataTypes
''' <summary>
''' Each hook receives the action's input document and an output document. Empty hooks leave both
''' unchanged. The class itself is hidden from COM.
''' </summary>
<ComVisible(False)>
Public Class CMainModule

    ''' <summary>
    ''' The constructor is empty and the class declares no fields, so an instance has no setup step.
    ''' The methods that need shared state read fenratraApp and fenratraLogger, which are not
    ''' members of this class.
    ''' </summary>
    Sub New()

    End Sub

    ''' <summary>
    ''' Shows a message and returns normally. pInput is not read, so it works with any input
    ''' document and writes nothing to either document.
    ''' </summary>
    Public Sub testSuccess(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        Try
            ' MsgBox is modal, so the calling action waits until the dialog is closed. pOutput is
            ' left unchanged.
            MsgBox("testSuccess")
        Catch ex As Exception
            ' A bare Throw passes the caught exception on unchanged, with its original stack
            ' trace, so callers see the same exception they would see without the Try.
            Throw
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' The dialog comes first, so it appears even when the RETURN structure or its fields turn out
    ''' to be missing and the assignments below throw.
    ''' </summary>
    Public Sub testAbort(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        Try
            MsgBox("testAbort")
            ' pOutput must already contain a RETURN structure with TYPE and MESSAGE fields. TYPE
            ' "A" with a message is what this test hands back.
            pOutput.ParameterList.StructureCollection.getItemByName("RETURN").FieldCollection.getItemByName("TYPE").Value = "A"
            ' TYPE is written before MESSAGE. If the MESSAGE lookup fails, TYPE is already "A"
            ' when the exception leaves the method.
            pOutput.ParameterList.StructureCollection.getItemByName("RETURN").FieldCollection.getItemByName("MESSAGE").Value = "Abort Message"
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Follows the same order as testAbort: dialog, then TYPE, then MESSAGE. A missing RETURN
    ''' structure makes the first assignment throw after the dialog has closed.
    ''' </summary>
    Public Sub testError(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        Try
            MsgBox("testError")
            ' This is the same RETURN layout as testAbort, with TYPE "E".
            pOutput.ParameterList.StructureCollection.getItemByName("RETURN").FieldCollection.getItemByName("TYPE").Value = "E"
            ' If only the MESSAGE field is missing, the exception is thrown after TYPE has already
            ' been set to "E".
            pOutput.ParameterList.StructureCollection.getItemByName("RETURN").FieldCollection.getItemByName("MESSAGE").Value = "Error Message"
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' The dialog always appears before the exception, and the exception's message is "My
    ''' Exception", so a caller can tell it apart from exceptions thrown by the other tests.
    ''' </summary>
    Public Sub testException(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        Try
            MsgBox("testException")
            ' This always throws, and the Catch passes the same exception on to the caller.
            Throw New Exception("My Exception")
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Sub
    ' Connect to Plm application
    Sub PostAction_initApplication(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        ' The outer Try only rethrows. Since the inner Try catches everything, nothing normally
        ' reaches it.
        Try
            ' Errors while reading XPlmApp are handled here and never reach the caller. With no
            ' logger they pass without any trace, and fenratraApp keeps whatever it held before.
            Try
                'SET ApplicationObject
                If (pInput.ParameterList.FieldCollection.getItemByName("XPlmApp") IsNot Nothing) Then
                    ' The field is looked up a second time rather than kept from the Nothing
                    ' check. Its Value becomes the shared application object that updateFileName
                    ' and updateFileNameOnSave call GetProperty on. When XPlmApp is absent,
                    ' fenratraApp is left as it was.
                    fenratraApp = pInput.ParameterList.FieldCollection.getItemByName("XPlmApp").Value
                End If
            Catch ex As Exception
                ' The logger is checked with IsNot Nothing, so the hook can run before any logger
                ' exists without turning a logging call into a second exception.
                If (fenratraLogger IsNot Nothing) Then
                    fenratraLogger.WriteError(fenratraLoggerTag, EnumLogPriority.LogPriority_Error, ex.ToString())
                End If
            End Try
        Catch ex As Exception
            ' This rethrow sits outside the inner handler, so only failures outside that handler
            ' could reach it.
            Throw
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' The hooks below have empty bodies. Code added to one runs at that point in the matching
    ''' action, with the same pInput and pOutput.
    ''' </summary>
    Sub PreAction_createItem(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
    End Sub
    ''' <summary>
    ''' Both parameters are ByRef. Code added to a hook that assigns a new object to pInput or
    ''' pOutput replaces the variable passed in, not just its contents. Setting fields through
    ''' ParameterList, as testAbort does, changes the existing document instead.
    ''' </summary>
    Sub PostAction_createItem(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_changeItem(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_changeItem(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub

    Sub PreAction_createDocument(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_createDocument(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_changeDocument(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_changeDocument(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub

    Sub PreAction_copyDocument(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_copyDocument(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_changeDocumentUpdateFileName(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_changeDocumentUpdateFileName(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub

    Sub PostAction_ShowWorkspaceBrowser(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub

    Sub PostActionSearchForm_arasLoadFromItemType(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub


''' <summary>
''' The Batch_ hooks have the same two-document signature as the other hooks and return at once
''' without touching either document.
''' </summary>
Sub PreAction_Batch_Convert(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
Sub PostAction_Batch_Convert(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
 Sub PreAction_Batch_ViewableFileCheckin(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
Sub PostAction_Batch_ViewableFileCheckin(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub

    Sub PreAction_findRelatedPart(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_findRelatedPart(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_load(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_load(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    ''' <summary>
    ''' GetDocumentNumber has only a Pre hook here. Code placed in it runs before that action, with
    ''' the same two documents.
    ''' </summary>
    Sub PreAction_GetDocumentNumber(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_SaveDialogOK(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_SaveDialogOK(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_InitAgileConnector(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub

    Sub PreAction_Connect(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_Connect(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    ''' <summary>
    ''' Action_CallUserExit has neither a Pre nor a Post prefix, unlike most hooks. It has the same
    ''' signature and, empty, leaves both documents as they are.
    ''' </summary>
    Sub Action_CallUserExit(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_WorkAblePlmViewCheck(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_WorkAblePlmViewCheck(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_createDocument_invoke(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_createDocument_invoke(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_changeDocument_invoke(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_changeDocument_invoke(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_updateDocument(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_updateDocument(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction__PostTraverseActions(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction__PostTraverseActions(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_OpenDocument(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_OpenDocument(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub

    Sub PreAction_AnalysePLMInformation_ConcurrentCheck(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_AnalysePLMInformation_ConcurrentCheck(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_ShowDocumentInPlmClient_invoke(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_ShowDocumentInPlmClient_invoke(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_assignDocument(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_assignDocument(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub

    ''' <summary>
    ''' AssignDocument_BeforeSave does not follow the PreAction_/PostAction_ naming, but it takes
    ''' the same two documents.
    ''' </summary>
    Sub AssignDocument_BeforeSave(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub

    Sub PreAction_LoadDocument(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_LoadDocument(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_LoadDocument_Execute(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_LoadDocument_Execute(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub


    Sub PreAction_LoadDocumentViaItem(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_LoadDocumentViaItem(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub

    Sub PreAction_LoadRelatedDrawings(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_LoadRelatedDrawings(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    ''' <summary>
    ''' Post_WorkAblePlmViewCheck and PostAction_WorkAblePlmViewCheck are separate members with
    ''' different names. Code added to one does not run when the other is called.
    ''' </summary>
    Sub Post_WorkAblePlmViewCheck(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub

    Sub PreAction_LoadOnlyTopElementDocument(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_LoadOnlyTopElementDocument(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_UpdateChangedParts(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_UpdateChangedParts(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_UpdateChangedParts_Run(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_UpdateChangedParts_Run(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub

    Sub PreAction_GetFileList(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_GetFileList(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub

    Sub PreAction_changeItem_invoke(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_CreateItemItemRelation_invoke(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_CreateItemItemRelation_invoke(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_ChangeItemItemRelation_invoke(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_ChangeItemItemRelation_invoke(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_DeleteItemItemRelation_invoke(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_DeleteItemItemRelation_invoke(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub

    Sub PreAction_CreateDocumentDocumentRelation_invoke(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_CreateDocumentDocumentRelation_invoke(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_ChangeDocumentDocumentRelation_invoke(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_ChangeDocumentDocumentRelation_invoke(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub

    Sub PreAction_assignItem(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_assignItem(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_UpdateBom(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_UpdateBom(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    ''' <summary>
    ''' Action_UpdateBom_GetUserDefinedBOMRow is empty, so it writes nothing into pOutput. Any row
    ''' data a caller expects from it must be added here.
    ''' </summary>
    Sub Action_UpdateBom_GetUserDefinedBOMRow(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_ShowWorkspaceBrowser_Save(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub

    Sub PreAction_Save(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_Save(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_SaveBulk(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_SaveBulk(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_OnWsbOKNotify(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_UpdateBomFromDrawingBomTable(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_UpdateBomFromDrawingBomTable(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub

    Sub PreAction_UpdateArticle(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_UpdateArticle(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub

    Sub PreAction_checkVirtualItem(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_checkVirtualItem(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub

    Sub PreAction_ReserveDocument(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_ReserveDocument(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_updateProperties(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_updateProperties(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_updatePropertiesStructure(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_updatePropertiesStructure(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_updateTitleBox(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_updateTitleBox(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction__updateTitleBoxWorkFunction(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction__updateTitleBoxWorkFunction(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_ViewableCheckin(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_ViewableCheckin(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub

    Sub PreAction_Batch_RunBatchTask(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_Batch_RunBatchTask(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_Batch_SaveAsPart(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_Batch_SaveAsPart(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_Batch_Load(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_Batch_Load(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub


    Sub PreAction_Batch_FileOpen(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_Batch_FileOpen(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub

    Sub PreAction_Batch_PropertyUpdate(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_Batch_PropertyUpdate(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_Batch_Refile(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_Batch_Refile(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub

    Sub PreAction_Batch_Export(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_Batch_Export(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub


    ''' <summary>
    ''' Builds the local checkout path for a document and stores it as ModelFullName. The path is
    ''' the work directory plus the relative checkout path plus a file name. Standard parts and
    ''' templates use their own checkout directories and keep their stored names. Other documents
    ''' get the old name with keyed_name and major_rev appended, unless the session turns renaming
    ''' off.
    ''' </summary>
    Sub updateFileName(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        ' Every Exit Sub inside this Try returns normally without writing ModelFullName. Only
        ' exceptions reach the Catch, which rethrows them unchanged.
        Try

            ' A new utilities object is created on each call, so no path or parameter-list state
            ' carries over between calls.
            Dim xplmUtilities As IXPlmUtilities = New CXPlmUtilities
            Dim parameterListStdPart As CParameterList
            Dim parameterListTemplate As CParameterList
            ' The field object is created up front, but its Value is set only once the full path
            ' is built. An early Exit Sub therefore never adds a half-built field to pInput.
            Dim fieldModelFullName As CField = New CField
            Dim fieldStdPart As CField
            Dim fieldTemplate As CField
            Dim localWorkdir As String
            Dim external_id As String
            Dim cax_fil_old_name As String
            Dim keyed_name As String
            Dim major_rev As String
            Dim item_number As String
            Dim modelNameWoEx As String
            Dim oldModelNameWoEx As String
            Dim extension As String
            Dim cax_rel_checkout_path As String
            Dim standartpartcheckoutDir As String
            Dim templateCheckoutDir As String
            Dim newFileName As String

            ' Renaming starts on. Three later checks can turn it off: renameValue "0", a
            ' standard-part match and a template match. None of them turns it back on.
            Dim renameRequire As Boolean = True

            Dim sessionStructure As IStructure
            ' getItemByName can return Nothing here, which is why the next check tests the
            ' structure before reading its FieldCollection.
            sessionStructure = pInput.ParameterList.StructureCollection.getItemByName("SessionParameter")

            ' Renaming stays on unless SessionParameter exists, has a field collection, and
            ' renameValue is "0". AndAlso keeps a missing structure or collection from being
            ' dereferenced.
            If Not sessionStructure Is Nothing AndAlso Not sessionStructure.FieldCollection Is Nothing AndAlso sessionStructure.FieldCollection.getItemByName2("renameValue") = "0" Then
                ' Turning renaming off here changes only the file name. The directory is still
                ' LocalWorkDir unless a standard-part or template match changes it below.
                renameRequire = False
            End If

            Dim children As CXPlmDocumentCollection = pInput.Children()

            ' fenratraApp must already hold the application object (the engine's initApplication or
            ' PostAction_initApplication sets it). The three directories are read before any early
            ' exit, even on paths that never use them.
            localWorkdir = fenratraApp.GetProperty("LocalWorkDir")
            ' Both special directories are read on every call, so a missing property fails here
            ' even for documents that are neither standard parts nor templates.
            standartpartcheckoutDir = fenratraApp.GetProperty("StandardPartCheckoutDir")
            templateCheckoutDir = fenratraApp.GetProperty("TemplateCheckoutDir")
            ' getItemByName2 gives the field's value directly as text, so these seven reads need
            ' no Value access. Each string is used as-is in the path and name below.
            external_id = pInput.ParameterList.FieldCollection.getItemByName2("external_id")
            cax_fil_old_name = pInput.ParameterList.FieldCollection.getItemByName2("cax_fil_old_name")
            cax_rel_checkout_path = pInput.ParameterList.FieldCollection.getItemByName2("cax_rel_checkout_path")
            keyed_name = pInput.ParameterList.FieldCollection.getItemByName2("keyed_name")
            major_rev = pInput.ParameterList.FieldCollection.getItemByName2("major_rev")
            item_number = pInput.ParameterList.FieldCollection.getItemByName2("item_number")

            ' modelNameWoEx comes from external_id and is used only when renaming is off. The
            ' renamed form uses oldModelNameWoEx instead.
            modelNameWoEx = xplmUtilities.GetNameByPath(external_id)
            modelNameWoEx = xplmUtilities.RemoveExtension(modelNameWoEx)

            ' oldModelNameWoEx is reduced to a bare file name without extension. Any directory in
            ' cax_fil_old_name is therefore dropped before it becomes the base of the renamed
            ' file.
            oldModelNameWoEx = xplmUtilities.GetNameByPath(cax_fil_old_name)
            oldModelNameWoEx = xplmUtilities.RemoveExtension(oldModelNameWoEx)

            ' The extension always comes from external_id, in both branches. A renamed file takes
            ' its base from cax_fil_old_name and its extension from external_id.
            extension = xplmUtilities.GetExtension(external_id)

            'Set ModelFullName
            fieldModelFullName.Name = "ModelFullName"

            ' Only item 1 of the "IsStandardPart" list is used. Its Name is the input field to
            ' test, and its Value is the value that marks a standard part. If the list or the item
            ' is missing, the method returns without writing ModelFullName.
            parameterListStdPart = xplmUtilities.GetXmlParameterList("XPlmArasSolidEdgeTransaction.xml", "IsStandardPart")

            ' Returning here leaves pInput without a new ModelFullName, and no exception tells the
            ' caller. Anything that reads ModelFullName afterwards sees its earlier value, if any.
            If parameterListStdPart Is Nothing Then
                Exit Sub
            End If

            ' Only the first entry of the list is read. Further entries in the IsStandardPart list
            ' have no effect on the result.
            fieldStdPart = parameterListStdPart.FieldCollection(1)

            ' Like the list check above, a missing entry ends the method quietly instead of
            ' failing.
            If fieldStdPart Is Nothing Then
                Exit Sub
            End If

            ' The "IsTemplate" list follows the same rule as "IsStandardPart": item 1 names the
            ' input field and gives the value that marks a template. A missing list or item also
            ' leaves ModelFullName unset.
            parameterListTemplate = xplmUtilities.GetXmlParameterList("XPlmArasSolidEdgeTransaction.xml", "IsTemplate")

            ' If IsStandardPart is configured but IsTemplate is not, the method still returns
            ' here, even for a document that would match the standard-part rule.
            If parameterListTemplate Is Nothing Then
                Exit Sub
            End If

            ' As with the standard-part list, only the first template entry is compared.
            fieldTemplate = parameterListTemplate.FieldCollection(1)
            If fieldTemplate Is Nothing Then
                Exit Sub
            End If


            'Get Destionation Directory
            If pInput.ParameterList.FieldCollection.getItemByName2(fieldStdPart.Name) = fieldStdPart.Value Then
                renameRequire = False
                localWorkdir = standartpartcheckoutDir
            End If

            ' This check runs after the standard-part check. A document that matches both ends up
            ' in TemplateCheckoutDir, because the second assignment to localWorkdir wins.
            If pInput.ParameterList.FieldCollection.getItemByName2(fieldTemplate.Name) = fieldTemplate.Value Then
                renameRequire = False
                localWorkdir = templateCheckoutDir
            End If


            ' cax_rel_checkout_path is placed between the base directory and a closing "\", and
            ' the Replace then merges the doubled separators. For example, "C:\work\" + "\parts" +
            ' "\" gives "C:\work\\parts\", which becomes "C:\work\parts\".
            Dim isNetworkPath As Boolean = Left(localWorkdir, 2) = "\\"
            ' With an empty cax_rel_checkout_path, "C:\work\" + "" + "\" gives "C:\work\\", which
            ' the Replace turns back into "C:\work\". A base without a trailing "\" also ends up
            ' with exactly one.
            localWorkdir = localWorkdir + cax_rel_checkout_path + "\"
            ' Replace works left to right on pairs without overlap, so three backslashes in a row
            ' become two, not one. Only doubled separators are merged fully.
            localWorkdir = Replace(localWorkdir, "\\", "\")
            If isNetworkPath Then
                localWorkdir = "\" + localWorkdir
            End If

            'Set new model name
            If renameRequire Then
                ' With oldModelNameWoEx "bracket", keyed_name "1001", major_rev "A" and extension
                ' "par", this gives "bracket_1001_A.par". The name is built from cax_fil_old_name,
                ' not from external_id.
                newFileName = oldModelNameWoEx + "_" + keyed_name + "_" + major_rev + "." + extension
            Else
                ' Without renaming, the name comes from external_id, so the checked-out file keeps
                ' its stored name.
                newFileName = modelNameWoEx + "." + extension
            End If

            ' Characters that Windows does not allow in file names become "_". Only the file name
            ' is cleaned, so the "\" separators in localWorkdir stay. Any "\" or "/" in keyed_name
            ' or major_rev becomes "_" instead of creating a subfolder.
            newFileName = newFileName.Replace("\", "_")
            ' The replacements run one after another on the whole name, so their order does not
            ' matter. Each of the nine characters is turned into "_" wherever it appears.
            newFileName = newFileName.Replace("/", "_")
            newFileName = newFileName.Replace(":", "_")
            newFileName = newFileName.Replace("*", "_")
            newFileName = newFileName.Replace("?", "_")
            newFileName = newFileName.Replace("<", "_")
            newFileName = newFileName.Replace(">", "_")
            newFileName = newFileName.Replace("|", "_")
            newFileName = newFileName.Replace("""", "_")

            ' The directory part is not cleaned. Characters such as ":" in LocalWorkDir or in
            ' cax_rel_checkout_path are kept as they are.
            fieldModelFullName.Value = localWorkdir + newFileName

            ' The result is written into pInput's parameter list, not pOutput. Update2 is used
            ' here, while updateFileNameOnSave uses Add.
            pInput.ParameterList.FieldCollection.Update2(fieldModelFullName)


        Catch ex As Exception
            ' Exceptions from GetProperty, the parameter lists or Update2 leave the method
            ' unchanged. The field may or may not have been written, depending on where the
            ' failure happened.
            Throw
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Adds NewModelFullName and NewModelName to pInput. They start as the current ModelFullName
    ''' and its file name, and the two field objects are then given the renamed path and name.
    ''' </summary>
    Sub updateFileNameOnSave(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        ' Unlike updateFileName, there is no early return. Every run reaches the Add calls unless
        ' an exception is thrown first.
        Try

            Dim xplmUtilities As IXPlmUtilities = New CXPlmUtilities
            Dim fieldNewModelFullName As CField = New CField
            Dim fieldNewModelName As CField = New CField
            Dim localWorkdir As String
            Dim modelFullName As String
            Dim modelName As String
            Dim cax_fil_old_name As String
            Dim modelNameWoEx As String
            Dim keyed_name As String
            Dim major_rev As String
            Dim extension As String

            ' fenratraApp must already be set, as in updateFileName. Otherwise this first
            ' GetProperty call fails and nothing is added to pInput.
            localWorkdir = fenratraApp.GetProperty("LocalWorkDir")

            ' updateFileName writes ModelFullName into pInput. Running it first on the same
            ' document gives this method the checkout path to start from.
            modelFullName = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            modelName = xplmUtilities.GetNameByPath(modelFullName)

            fieldNewModelFullName.Name = "NewModelFullName"
            ' At this point both new fields equal the current path and name. For example,
            ' ModelFullName "C:\work\parts\bracket.par" gives NewModelName "bracket.par".
            fieldNewModelFullName.Value = modelFullName

            fieldNewModelName.Name = "NewModelName"
            fieldNewModelName.Value = modelName


            ' The two fields are added with their starting values. The Value assignments at the
            ' end of the Try act on these same field objects.
            pInput.ParameterList.FieldCollection.Add(fieldNewModelFullName)
            pInput.ParameterList.FieldCollection.Add(fieldNewModelName)

            ' The old name is cut down to its file name before the extension is taken, so
            ' directory parts of cax_fil_old_name never reach the new name.
            cax_fil_old_name = pInput.ParameterList.FieldCollection.getItemByName2("cax_fil_old_name")
            ' For example, "C:\old\bracket.par" becomes "bracket.par". The base and extension
            ' below are then both taken from that bare name.
            cax_fil_old_name = xplmUtilities.GetNameByPath(cax_fil_old_name)

            modelNameWoEx = xplmUtilities.RemoveExtension(cax_fil_old_name)
            keyed_name = pInput.ParameterList.FieldCollection.getItemByName2("keyed_name")
            major_rev = pInput.ParameterList.FieldCollection.getItemByName2("major_rev")
            ' The extension comes from cax_fil_old_name here, not from external_id as in
            ' updateFileName. The two methods can therefore produce different extensions for the
            ' same document.
            extension = xplmUtilities.GetExtension2(cax_fil_old_name)

            ' Unlike updateFileName, this always renames and always uses LocalWorkDir. It ignores
            ' cax_rel_checkout_path, renameValue, the standard-part and template checks, and the
            ' character replacement. No separator is added, so LocalWorkDir must end with "\". For
            ' example, "C:\work\" + "bracket" + "_1001_A" + ".par" gives
            ' "C:\work\bracket_1001_A.par".
            modelFullName = localWorkdir + modelNameWoEx + "_" + keyed_name + "_" + major_rev + "." + extension
            ' modelName is taken again from the new full path, so NewModelName always matches the
            ' file-name part of NewModelFullName, for example "bracket_1001_A.par".
            modelName = xplmUtilities.GetNameByPath(modelFullName)

            fieldNewModelFullName.Value = modelFullName

            fieldNewModelName.Value = modelName


        Catch ex As Exception
            ' If anything fails after the Add calls, pInput already holds NewModelFullName and
            ' NewModelName with their starting values.
            Throw
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' xCSH_PreSave and xCSH_PostSave use the hook signature and, while empty, return without
    ''' touching either document.
    ''' </summary>
    Sub xCSH_PreSave(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub xCSH_PostSave(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub

    Sub PreAction_updateItem(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_updateItem(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_checkoutFiles(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_checkoutFiles(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_SolidEdgeEvent_BeforeDocumentClose(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_SolidEdgeEvent_BeforeDocumentClose(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_SolidEdgeEvent_BeforeDocumentSave(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_SolidEdgeEvent_BeforeDocumentSave(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_SolidEdgeEvent_BeforeQuit(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_SolidEdgeEvent_BeforeQuit(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_SolidEdgeEvent_OnFileNewUI(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_SolidEdgeEvent_OnFileNewUI(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_SolidEdgeEvent_OnFileOpenUI(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_SolidEdgeEvent_OnFileOpenUI(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_SolidEdgeEvent_OnFileSaveAsUI(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_SolidEdgeEvent_OnFileSaveAsUI(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_SolidEdgeEvent_StartNotify(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_SolidEdgeEvent_StartNotify(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_SolidEdgeEvent_ExitNotify(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_SolidEdgeEvent_ExitNotify(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_SolidEdgeEvent_AfterActiveDocumentChange(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_SolidEdgeEvent_AfterActiveDocumentChange(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_SolidEdgeEvent_AfterCommandRun(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_SolidEdgeEvent_AfterCommandRun(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_SolidEdgeEvent_AfterDocumentOpen(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_SolidEdgeEvent_AfterDocumentOpen(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_SolidEdgeEvent_AfterDocumentSave(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_SolidEdgeEvent_AfterDocumentSave(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_SolidEdgeEvent_BeforeCommandRun(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_SolidEdgeEvent_BeforeCommandRun(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_SolidEdgeEvent_SelectSetChanged(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_SolidEdgeEvent_SelectSetChanged(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub

    ''' <summary>
    ''' CustomerSearch1 to CustomerSearch5 take the same two documents as the other hooks. Each is
    ''' empty, so none of them writes search results into pOutput.
    ''' </summary>
    Sub CustomerSearch1(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub CustomerSearch2(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub CustomerSearch3(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub

    Sub CustomerSearch4(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub

    Sub CustomerSearch5(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_LoadPreview(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PreAction_checkinFiles(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub PostAction_checkinFiles(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub LoadDocumentViaItem_PostSelectItemDocumentRelations(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)

    End Sub
    Sub TestComLog(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        ' No dialog or logger call here is wrapped in its own check, so the method needs neither a
        ' logger nor an application object to run.
        Try
            ' With no logger, fenratraLogger?.LogLevel is Nothing and the comparison is Nothing. An If
            ' treats that as False, so no message box appears.
            If fenratraLogger?.LogLevel < EnumLogLevel.LogLevel_Error Then
                MsgBox("WelriVik is not Enabled")
            End If

            ' Every logger call uses ?. so the method runs without a logger. The Leave in Finally
            ' pairs with this Enter even when an exception is thrown.
            fenratraLogger?.Enter(fenratraLoggerTag, EnumLogPriority.LogPriority_Info, System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' The same fenratraLoggerTag is used for Enter, WriteInfo, the parameter list and
            ' Leave, so all entries from this method share one tag.
            fenratraLogger?.WriteInfo(fenratraLoggerTag, EnumLogPriority.LogPriority_Info, "Test log message from CSE")

            ' have to pass false because need to cast from Interop.XPlmComDataTypes to DLL objects (casting between two COM interfaces not allowed)
            fenratraLogger?.WriteParameterList(fenratraLoggerTag, EnumLogPriority.LogPriority_Parameter, pInput.ParameterList, False)
        Catch ex As Exception
            ' The error is logged first and then rethrown with its original stack trace.
            fenratraLogger?.WriteError(fenratraLoggerTag, EnumLogPriority.LogPriority_Error, ex.ToString())
            ' The exception is logged before this rethrow. A logger that exists therefore records
            ' the failure, and the caller still receives the exception.
            Throw
        Finally
            ' Leave runs on both the normal path and the exception path, so every Enter above is
            ' matched by exactly one Leave.
            fenratraLogger?.Leave(fenratraLoggerTag, EnumLogPriority.LogPriority_Info)
        End Try
    End Sub

    ''' <summary>
    ''' From here on, hooks take IXPlmDocument instead of CXPlmDocument.
    ''' </summary>
    Sub PreAction_SearchCAD(ByRef pInput As IXPlmDocument, ByRef pOutput As IXPlmDocument)

    End Sub
    ''' <summary>
    ''' These hooks take the interface type, so code added here can use only IXPlmDocument members.
    ''' The CXPlmDocument hooks above use the class type directly.
    ''' </summary>
    Sub PreAction_SearchPart(ByRef pInput As IXPlmDocument, ByRef pOutput As IXPlmDocument)

    End Sub

    Sub PreAction_SearchLoadFromClient(ByRef pInput As IXPlmDocument, ByRef pOutput As IXPlmDocument)

    End Sub


    Sub PreAction_SearchLoadHistory(ByRef pInput As IXPlmDocument, ByRef pOutput As IXPlmDocument)

    End Sub


    Sub PreAction_SearchAssign(ByRef pInput As IXPlmDocument, ByRef pOutput As IXPlmDocument)

    End Sub

    Sub PreAction_RunMacro(ByRef pInput As IXPlmDocument, ByRef pOutput As IXPlmDocument)

    End Sub
    Sub PostAction_RunMacro(ByRef pInput As IXPlmDocument, ByRef pOutput As IXPlmDocument)

    End Sub

    Sub PreAction_RunMacro2(ByRef pInput As IXPlmDocument, ByRef pOutput As IXPlmDocument)

    End Sub
    Sub PostAction_RunMacro2(ByRef pInput As IXPlmDocument, ByRef pOutput As IXPlmDocument)

    End Sub

    Sub PostAction_selectWorkspace(ByRef pInput As IXPlmDocument, ByRef pOutput As IXPlmDocument)

    End Sub

    Sub On_isModelVersionApproved(ByRef pInput As IXPlmDocument, ByRef pOutput As IXPlmDocument)
        ' Reads MODEL_Version and CAD_Version into locals and writes nothing to pInput or pOutput.
        ' Any exception from the lookups is rethrown unchanged.
        Try

            Dim fieldNewCadVersion As CField = New CField
            Dim fieldCadVersion As CField = New CField
            Dim fieldModelVersion As CField
            Dim fieldCadVersion2 As CField

            ' getItemByName returns the field object, not its value. A missing field is not an
            ' error here because the result is never dereferenced.
            fieldModelVersion = pInput.ParameterList.FieldCollection.getItemByName("MODEL_Version")

            fieldCadVersion2 = pInput.ParameterList.FieldCollection.getItemByName("CAD_Version")


        Catch ex As Exception
            ' The only calls that can fail here are the two lookups, so an exception from either
            ' is passed on to the caller as is.
            Throw
        End Try
    End Sub
End Class
