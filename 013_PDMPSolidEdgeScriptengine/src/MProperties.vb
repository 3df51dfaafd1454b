Module MProperties
    Public Function showProperties(ByVal pDoc As XPlmComDataTypes.IXPlmDocument) As Boolean
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 2)
        ' The result stays False unless every step up to the data card request completes. Each
        ' Exit Try below leaves the block with False still set, and the Finally still closes the
        ' log scope.
        showProperties = False
        Try
            If pDoc IsNot Nothing Then
                log(2, pDoc.ParameterList)
                ' The model path is read from the document's "ModelFullName" field. It gates both
                ' the vault check and the connection, which must succeed in that order before any
                ' data card is requested.
                Dim aModelFullName As String = pDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                If Not modelInVault(aModelFullName) Then
                    log(2, "Open of (" & aModelFullName & ") from outside SW PDM")
                    Exit Try
                End If
                If connect(aModelFullName) = False Then
                    log(2, "connect failed")
                    Exit Try
                End If
                ' A failed data card request is only logged. Once the model is in the vault and
                ' the connection succeeded, the function still returns True.
                If ShowDataCard(pDoc) = False Then
                    log(2, "ShowDataCard() failed")
                End If
            Else
                ' With no input document nothing is attempted, and the function returns False.
                log(2, "Input is Nothing")
                Exit Try
            End If
            showProperties = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(2)
        End Try
    End Function
    Friend Function ShowDataCard(ByVal xplmDocument As XPlmComDataTypes.IXPlmDocument) As Boolean
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 2)
        ' The request is a parent document from "showFileCards" with one child built from
        ' "showFileCard" for the given file. It follows the same parent-and-children shape that
        ' the batch methods below use for many files.
        Dim paramDoc As New XPlmComDataTypes.CXPlmDocument
        paramDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "showFileCards", Nothing)
        Dim paramFile As XPlmComDataTypes.IXPlmDocument = New XPlmComDataTypes.CXPlmDocument
        paramFile.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "showFileCard", xplmDocument)
        ' Only the per-file parameter list is checked here. When the transaction file yields
        ' nothing for this file, the request is never sent and False is returned.
        If paramFile.ParameterList Is Nothing Then
            logEnd(2)
            Return False
        End If
        If paramDoc.Children Is Nothing Then paramDoc.Children = New XPlmComDataTypes.CXPlmDocumentCollection
        paramDoc.Children.Add(paramFile)
        ' Success means only that the connector returned a document. The reply's content is not
        ' inspected.
        Dim retDoc As XPlmComDataTypes.IXPlmDocument = pdmpConnectorInvoke(paramDoc, g_ContextIdentifierEnum.showFileCardContext)
        paramDoc = Nothing
        If retDoc Is Nothing Then
            ShowDataCard = False
        Else
            ShowDataCard = True
        End If
        logEnd(2)
    End Function

    Friend Function getFileDetails(ByVal docColl As XPlmComDataTypes.IXPlmDocumentCollection) As Boolean
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)
            'build call with variables
            Dim paramDoc As New XPlmComDataTypes.CXPlmDocument
            paramDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "getFileDetails", Nothing)
            ' Return inside the Try still runs the Finally, so the log scope opened above is
            ' closed on every early exit.
            If paramDoc.ParameterList Is Nothing Then
                Return False
            End If
            ' With an empty collection no children are added, so Children stays Nothing and the
            ' request is sent with the parent list alone.
            For Each doc As XPlmComDataTypes.IXPlmDocument In docColl
                Dim paramFile As XPlmComDataTypes.IXPlmDocument = New XPlmComDataTypes.CXPlmDocument
                paramFile.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "getFileDetail", doc)
                ' A single file whose parameter list cannot be built aborts the whole batch before
                ' anything is sent.
                If paramFile.ParameterList Is Nothing Then
                    Return False
                End If
                If paramDoc.Children Is Nothing Then paramDoc.Children = New XPlmComDataTypes.CXPlmDocumentCollection
                paramDoc.Children.Add(paramFile)
            Next
            Dim retDoc As XPlmComDataTypes.IXPlmDocument = pdmpConnectorInvoke(paramDoc, g_ContextIdentifierEnum.getFileDetailContext)
            paramDoc = Nothing
            If retDoc Is Nothing Then
                log(2, "pdmpConnectorInvoke(getFileDetails) failed")
                getFileDetails = False
                Exit Try
            End If
            ' Reply children are matched to inputs by position, using 1-based indexes into both
            ' collections. The connector must answer in request order. For example, with three
            ' input files, reply child 2 is merged into the second input document's fields.
            If retDoc.Children IsNot Nothing Then
                For ii As Integer = 1 To retDoc.Children.Count
                    Dim retFile As XPlmComDataTypes.IXPlmDocument = retDoc.Children(ii)
                    Dim doc As XPlmComDataTypes.IXPlmDocument = docColl.Item(ii)
                    ' The input documents are updated in place, so the caller reads the details
                    ' from the same collection it passed in.
                    doc.ParameterList.FieldCollection.Update(retFile.ParameterList.FieldCollection)
                    log(2, "after Invoke getFileDetail:", doc.ParameterList, True)
                Next
            End If
            getFileDetails = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(3)
        End Try
    End Function

    Public Function getFileDetailsBulk(ByVal docColl As XPlmComDataTypes.IXPlmDocumentCollection) As Boolean
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 5)
            'build call with variables
            Dim paramDoc As New XPlmComDataTypes.CXPlmDocument
            paramDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "getFileDetailsBulk", Nothing)
            If paramDoc.ParameterList Is Nothing Then
                Return False
            End If
            For Each doc As XPlmComDataTypes.IXPlmDocument In docColl
                Dim paramFile As XPlmComDataTypes.IXPlmDocument = New XPlmComDataTypes.CXPlmDocument
                paramFile.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "getFileDetailBulk", doc)
                If paramFile.ParameterList Is Nothing Then
                    Return False
                End If
                If paramDoc.Children Is Nothing Then
                    paramDoc.Children = New XPlmComDataTypes.CXPlmDocumentCollection
                End If
                paramDoc.Children.Add(paramFile)
            Next
            Dim retDoc As XPlmComDataTypes.IXPlmDocument = pdmpConnectorInvoke(paramDoc, g_ContextIdentifierEnum.getFileDetailContext)
            paramDoc = Nothing
            If retDoc Is Nothing Then
                Return False
            End If
            ' Results are merged back by position, exactly as in getFileDetails. The difference is
            ' that no per-file log entry is written.
            If retDoc.Children IsNot Nothing Then
                For ii As Integer = 1 To retDoc.Children.Count
                    Dim retFile As XPlmComDataTypes.IXPlmDocument = retDoc.Children(ii)
                    Dim doc As XPlmComDataTypes.IXPlmDocument = docColl.Item(ii)
                    doc.ParameterList.FieldCollection.Update(retFile.ParameterList.FieldCollection)
                Next
            End If
            getFileDetailsBulk = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(5)
        End Try
    End Function

    ''' <summary>
    ''' Inapp Actualize of ReleaseLevel for assemblies
    ''' </summary>
    Public Function getLocalVersions(ByVal docColl As XPlmComDataTypes.IXPlmDocumentCollection) As Boolean
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 5)
            'build call with variables
            Dim paramDoc As New XPlmComDataTypes.CXPlmDocument
            paramDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "getLocalVersions", Nothing)
            If paramDoc.ParameterList Is Nothing Then
                Return False
            End If
            ' Unlike the other batch calls, the request carries one child, built from
            ' "getLocalVersion" with no source document. The input files are not listed one per
            ' child.
            Dim paramFile As XPlmComDataTypes.IXPlmDocument = Nothing
            Dim doc As XPlmComDataTypes.IXPlmDocument = New XPlmComDataTypes.CXPlmDocument
            doc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "getLocalVersion", paramFile)
            If doc.ParameterList Is Nothing Then
                Return False
            End If
            If paramDoc.Children Is Nothing Then paramDoc.Children = New XPlmComDataTypes.CXPlmDocumentCollection
            paramDoc.Children.Add(doc)

            ' Inputs are indexed by a "FolderID:FileID" key so reply entries can be matched by
            ' identity rather than by position. For example, folder 12 and file 345 give the key
            ' "12:345". When two inputs share a key, only the first one is kept and receives the
            ' update.
            Dim fileDict As New Dictionary(Of String, XPlmComDataTypes.IXPlmDocument)
            For Each inputDoc As XPlmComDataTypes.IXPlmDocument In docColl
                Dim fileID As String = inputDoc.ParameterList.FieldCollection.getItemByName2("FileID")
                Dim folderID As String = inputDoc.ParameterList.FieldCollection.getItemByName2("FolderID")
                If Not fileDict.ContainsKey(folderID & ":" & fileID) Then
                    fileDict.Add(folderID & ":" & fileID, inputDoc)
                End If
            Next

            Dim retDoc As XPlmComDataTypes.IXPlmDocument = pdmpConnectorInvoke(paramDoc, g_ContextIdentifierEnum.getLocalVersionContext)
            paramDoc = Nothing
            If retDoc Is Nothing Then Return False
            If retDoc.Children IsNot Nothing Then
                ' Reply entries whose key matches no input are skipped. Inputs with no reply entry
                ' keep their fields unchanged.
                For Each replyDoc As XPlmComDataTypes.IXPlmDocument In retDoc.Children
                    Dim fileID As String = replyDoc.ParameterList.FieldCollection.getItemByName2("FileID")
                    Dim folderID As String = replyDoc.ParameterList.FieldCollection.getItemByName2("FolderID")
                    If fileDict.ContainsKey(folderID & ":" & fileID) Then
                        Dim matching As XPlmComDataTypes.IXPlmDocument = fileDict.Item(folderID & ":" & fileID)
                        If matching IsNot Nothing Then
                            matching.ParameterList.FieldCollection.Update(replyDoc.ParameterList.FieldCollection)
                        End If
                    End If
                Next
            End If
            getLocalVersions = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(5)
        End Try
    End Function

    Public Function getFileVariables(ByVal docColl As XPlmComDataTypes.IXPlmDocumentCollection) As Boolean
        ' The same batch pattern is used with the "getVariables" and "getVariable" parameter
        ' lists. Replies are merged back into the inputs by position.
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)
            'build call with variables
            Dim paramDoc As New XPlmComDataTypes.CXPlmDocument
            paramDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "getVariables", Nothing)
            If paramDoc.ParameterList Is Nothing Then
                Return False
            End If
            For Each doc As XPlmComDataTypes.IXPlmDocument In docColl
                Dim paramFile As XPlmComDataTypes.IXPlmDocument = New XPlmComDataTypes.CXPlmDocument
                paramFile.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "getVariable", doc)
                If paramFile.ParameterList Is Nothing Then
                    Return False
                End If
                If paramDoc.Children Is Nothing Then
                    paramDoc.Children = New XPlmComDataTypes.CXPlmDocumentCollection
                End If
                paramDoc.Children.Add(paramFile)
            Next
            Dim retDoc As XPlmComDataTypes.IXPlmDocument = pdmpConnectorInvoke(paramDoc, g_ContextIdentifierEnum.getVariableContext)
            paramDoc = Nothing
            If retDoc Is Nothing Then
                Return False
            End If
            If retDoc.Children IsNot Nothing Then
                For ii As Integer = 1 To retDoc.Children.Count
                    Dim retFile As XPlmComDataTypes.IXPlmDocument = retDoc.Children(ii)
                    ' This assumes the reply lists one child per input in the same order. Child ii
                    ' updates docColl item ii.
                    Dim doc As XPlmComDataTypes.IXPlmDocument = docColl.Item(ii)
                    doc.ParameterList.FieldCollection.Update(retFile.ParameterList.FieldCollection)
                Next
            End If
            getFileVariables = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(3)
        End Try
    End Function

    Friend Function getAttributes(ByVal aModelFullName As String) As XPlmComDataTypes.IXPlmDocument
        ' The result stays Nothing on every failure path. Exceptions here are only logged, so
        ' callers must test for Nothing.
        getAttributes = Nothing
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)
        Try
            Dim pStructureColl As XPlmComDataTypes.IStructureCollection
            Dim openInSolidEdge As Boolean = False

            Dim aTargetParam As XPlmComDataTypes.IParameterList = Nothing
            Dim xplmDocument As XPlmComDataTypes.IXPlmDocument = Nothing
            ' Properties are read through GetProperties2 only when a Solid Edge process id is
            ' found and isLocked reports the model. Otherwise they are read with
            ' GetPropertiesRevManager.
            If getSolidEdgeProcId() <> 0 Then
                If isLocked(aModelFullName) Then openInSolidEdge = True
            End If

            If openInSolidEdge = True Then
                pStructureColl = xplmSolidEdge.GetProperties2(aModelFullName)
            Else
                pStructureColl = xplmSolidEdge.GetPropertiesRevManager(aModelFullName)
            End If

            If pStructureColl IsNot Nothing Then

                xplmDocument = New XPlmComDataTypes.CXPlmDocument
                xplmDocument.ParameterList = New XPlmComDataTypes.CParameterList
                xplmDocument.ParameterList.StructureCollection = pStructureColl

                ' The raw property structures are wrapped in a document so the
                ' "getAttribGetStructureCollection" list can be built from them.
                aTargetParam = pUtilities.GetXmlParameterList(transactionFile, "getAttribGetStructureCollection", xplmDocument)
                If aTargetParam Is Nothing Then
                    ' Without that list, the raw structures are returned untransformed.
                    aTargetParam = New XPlmComDataTypes.CParameterList
                    aTargetParam.StructureCollection = pStructureColl
                    log(5, "aTargetParam does not exist")
                Else
                    log(5, aTargetParam)
                End If

                ' fill custom struc
                If (IsNothing(aTargetParam.getStructure("Custom"))) Then
                    Dim aStru As New XPlmComDataTypes.CStructure
                    aStru.Name = "Custom"
                    aStru.FieldCollection.Update(pStructureColl.getItemByName("Custom").FieldCollection)
                    aTargetParam.StructureCollection.Add(aStru)
                Else
                    aTargetParam.getStructure("Custom").FieldCollection.Update(pStructureColl.getItemByName("Custom").FieldCollection)
                End If

                getAttributes = New XPlmComDataTypes.CXPlmDocument
                getAttributes.ParameterList = aTargetParam
            Else
                ' This branch runs whichever read method was chosen above returned Nothing.
                log(2, "SolidEdge.GetPropertiesRevManager() returns Nothing")
            End If
        Catch ex As Exception
            log(1, ex)
        Finally
            logEnd(3)
        End Try
    End Function

    Friend Function setAttribute(ByVal modelFullName As String, ByVal pInStructureColl As XPlmComDataTypes.IStructureCollection) As Boolean
        setAttribute = False
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)
        Try
            ' Output structures are collected here by target structure name, so several input
            ' entries that map to the same structure end up as fields of one structure.
            Dim pStructColl As XPlmComDataTypes.IStructureCollection = New XPlmComDataTypes.CStructureCollection
            ' The "getAttribSetStructureCollection" list drives the renaming below. When it is
            ' absent, names pass through unchanged.
            Dim aTransformationList As XPlmComDataTypes.IParameterList = pUtilities.GetXmlParameterList(transactionFile, "getAttribSetStructureCollection", Nothing)
            If IsNothing(aTransformationList) = False Then
                If comLog?.Enabled = True Then
                    log(5, aTransformationList)
                End If
            End If
            ' Start Solid if locked
            If getSolidEdgeProcId() <> 0 Then
                Dim alreadyLocked As Boolean = isLocked(modelFullName)
                If alreadyLocked = True Then
                    xplmSolidEdge.InitSolidEdge()
                End If
            End If

            ' Each input structure describes one attribute. Its name is in "mbsAttribName", its
            ' value is in "moValue", and the structure's own name identifies the property group.
            For Each pOldStruc As XPlmComDataTypes.IStructure In pInStructureColl
                Dim strucName As String = pOldStruc.Name
                Dim fieldName As String = pOldStruc.FieldCollection.getItemByName("mbsAttribName").StringValue
                Dim fieldValue As Object = pOldStruc.FieldCollection.getItemByName("moValue").Value
                If aTransformationList IsNot Nothing Then
                    ' The top-level field named after the input structure gives the target
                    ' structure name. Field names are mapped only when that lookup succeeds,
                    ' through the transformation structure of the same name. For example, a field
                    ' "A" = "B" plus a structure "A" whose field "Title" = "Name" sends attribute
                    ' Title of group A to field Name in group B.
                    Dim transStrucName As String = aTransformationList.FieldCollection.getItemByName2(pOldStruc.Name)
                    If String.IsNullOrEmpty(transStrucName) = False Then
                        strucName = transStrucName
                        Dim pTrafoStruc As XPlmComDataTypes.IStructure = aTransformationList.getStructure(pOldStruc.Name)
                        If pTrafoStruc IsNot Nothing Then
                            Dim transFieldName As String = pTrafoStruc.FieldCollection.getItemByName2(fieldName)
                            If String.IsNullOrEmpty(transFieldName) = False Then
                                fieldName = transFieldName
                            Else
                                ' An unmapped attribute keeps its original field name and is still
                                ' written.
                                log(5, String.Format("property '{0}' is not configured", fieldName))
                            End If
                        End If
                    End If
                Else
                    strucName = pOldStruc.Name
                End If


                ' New target structures are created on first use, and later attributes for the
                ' same group reuse them.
                Dim pNewStruc As XPlmComDataTypes.IStructure = pStructColl.getItemByName(strucName)
                If pNewStruc Is Nothing Then
                    pNewStruc = New XPlmComDataTypes.CStructure
                    pNewStruc.Name = strucName
                    pStructColl.Add(pNewStruc)
                End If
                Dim pNewField As New XPlmComDataTypes.CField
                pNewField.Name = fieldName
                pNewField.Value = fieldValue
                ' Update2 merges the field into the target structure.
                pNewStruc.FieldCollection.Update2(pNewField)
            Next
            ' Nothing is written when the input collection was empty.
            If pStructColl.Count > 0 Then
                xplmSolidEdge.SetPropertiesRevManager(modelFullName, pStructColl)
            End If
            setAttribute = True
        Catch ex As Exception
            ' Exceptions are only logged, so False then signals the failure.
            log(1, ex)
        Finally
            logEnd(3)
        End Try
    End Function

    '''<example>ISolidEdge.TraverseModel2Options</example> 
    Friend Function getConfigurations(ByVal pInputDoc As XPlmComDataTypes.IXPlmDocument) As XPlmComDataTypes.IXPlmDocument
        ' The function returns Nothing when the model path is empty, the connection fails, or the
        ' traversal yields no parameter list.
        getConfigurations = Nothing
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)
        Dim bConnected As Boolean
        Try
            ' A Nothing input or parameter list throws here. The exception is caught and logged,
            ' and Nothing is returned.
            Dim aModelFullName As String = pInputDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")

            Dim aDir As String 'String
            Dim aModelName As String
            Dim aOptions As XPlmSolidEdgeConnector.ISolidEdgeTraverseOptions = New XPlmSolidEdgeConnector.SolidEdgeTraverseOptions
            Dim aModelConfigurationName As String = String.Empty
            log(2, "ModelFullName: " & aModelFullName)
            If String.IsNullOrEmpty(aModelFullName) Then
                Exit Try
            End If
            aDir = System.IO.Path.GetDirectoryName(aModelFullName)
            aModelName = System.IO.Path.GetFileNameWithoutExtension(aModelFullName)
            'always make an connect to pdmp
            bConnected = connect(aModelFullName)
            If bConnected = False Then
                log(2, "connect() failed")
                Exit Try
            End If
            ' Traversal is limited to level 2 with components excluded and no progress display.
            ' The "NotStartSolidEdge" filter asks the connector not to start Solid Edge.
            aOptions.Level = 2
            aOptions.Components = False
            aOptions.ShowProgressControl = False
            aOptions.Filter = New XPlmComDataTypes.CFieldCollection()
            aOptions.Filter.AddField("NotStartSolidEdge", "true") ' no solid edge startup
            getConfigurations = xplmSolidEdge.TraverseModel2(aModelFullName, aOptions)
            If getConfigurations Is Nothing OrElse getConfigurations.ParameterList Is Nothing Then
                log(2, "SolidEdge.TraverseModel2(" & aModelFullName & ") returns Nothing")
                Exit Try
            End If
            ' The configuration name read here is used only for the log output below.
            aModelConfigurationName = getConfigurations.ParameterList.FieldCollection.getItemByName2("ModelConfigurationName")
            ' 330 Assembly Family
            Dim aTable As XPlmComDataTypes.ITable = getConfigurations.ParameterList.getTable("AssemblyFamilyMembers")
            Dim aStru As XPlmComDataTypes.CStructure = Nothing
            Dim aMemberName As String = String.Empty
            Dim aCount As Integer = 1

            ' Each non-empty "MemberName" in the family table becomes a field whose name and value
            ' are both the member name. Rows are read with 1-based indexes up to the table's
            ' count. For example, rows "A", "" and "B" produce the fields A=A and B=B.
            If aTable IsNot Nothing Then
                aStru = New XPlmComDataTypes.CStructure
                aStru.Name = "ModelConfigurationNames"
                Dim FieldCollectionCount As Integer = aTable.FieldCollectionTable.Count
                aCount = 1
                Do While aCount <= FieldCollectionCount
                    aMemberName = aTable.FieldCollectionTable.Item(aCount).getItemByName2("MemberName")
                    If String.IsNullOrEmpty(aMemberName) = False Then
                        aStru.FieldCollection.AddField(aMemberName, aMemberName)
                    End If
                    aCount += 1
                Loop
                ' The member list is added to the traversal result under
                ' "ModelConfigurationNames", so callers get both in one document.
                getConfigurations.ParameterList.StructureCollection.Add(aStru)
            Else
                ' A model without the family table simply returns the traversal result unchanged.
                If comLog?.Enabled = True Then
                    log(2, "Table(AssemblyFamilyMembers) not applicable")
                    log(2, "GetConfigurationName=" & aModelConfigurationName)
                    log(4, "ModelDir=" & aDir)
                    log(4, "ModelName2=" & aModelName)
                End If
            End If
            log(4, "Result getConfigurations= ", getConfigurations.ParameterList, True)
        Catch ex As Exception
            log(1, ex)
        Finally
            logEnd(3)
        End Try

    End Function

    Public Function AttribGet(ByVal pInput As XPlmComDataTypes.IXPlmDocument, ByVal pOutput As XPlmComDataTypes.IXPlmDocument) As Boolean
        Try
            ' When the path is empty or isFolderIgnored reports it, nothing is read and pOutput is
            ' left untouched, yet True is still returned.
            Dim aModelFullName As String = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            If isFolderIgnored(aModelFullName) = False Then
                If String.IsNullOrEmpty(aModelFullName) = False Then
                    Dim aDoc As XPlmComDataTypes.IXPlmDocument = Nothing
                    Dim pStructColl As XPlmComDataTypes.IStructureCollection = Nothing
                    ' Properties are read with GetProperties2 here, unlike getAttributes, which
                    ' picks between two read methods.
                    pStructColl = xplmSolidEdge.GetProperties2(aModelFullName)
                    If pStructColl IsNot Nothing Then
                        aDoc = New XPlmComDataTypes.CXPlmDocument
                        aDoc.ParameterList = New XPlmComDataTypes.CParameterList
                        aDoc.ParameterList.StructureCollection = pStructColl
                        ' Any existing children of pOutput are replaced by a new collection
                        ' holding the single result document.
                        pOutput.Children = New XPlmComDataTypes.CXPlmDocumentCollection
                        pOutput.Children.Add(aDoc)
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            ' Exceptions are rethrown unchanged, so error handling is left to the caller.
            Throw
        End Try
    End Function

    Public Function AttribSet(ByVal pInput As XPlmComDataTypes.IXPlmDocument, ByVal pOutput As XPlmComDataTypes.IXPlmDocument) As Boolean
        Try
            ' The same path and ignored-folder gate as AttribGet applies. Skipped models still
            ' return True.
            Dim aModelFullName As String = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            If isFolderIgnored(aModelFullName) = False Then
                If String.IsNullOrEmpty(aModelFullName) = False Then
                    Dim pStructColl As XPlmComDataTypes.IStructureCollection = New XPlmComDataTypes.CStructureCollection
                    ' Input structures are grouped by their own names without any transformation
                    ' list. Input structures sharing a name merge into one target structure.
                    For Each pOldStruc As XPlmComDataTypes.IStructure In pInput.ParameterList.StructureCollection
                        Dim strucName As String = pOldStruc.Name
                        Dim pNewStruc As XPlmComDataTypes.IStructure = pStructColl.getItemByName(strucName)
                        If pNewStruc Is Nothing Then
                            pNewStruc = New XPlmComDataTypes.CStructure
                            pNewStruc.Name = strucName
                            pStructColl.Add(pNewStruc)
                        End If
                        Dim pAttribNameField As XPlmComDataTypes.IField = pOldStruc.FieldCollection.getItemByName("mbsAttribName")
                        Dim pValueField As XPlmComDataTypes.IField = pOldStruc.FieldCollection.getItemByName("moValue")
                        ' A structure without "mbsAttribName" aborts the whole write with an
                        ' exception before anything is written.
                        If pAttribNameField Is Nothing Then
                            Throw New Exception("AttributField 'mbsAttribName' was not found")
                        End If
                        Dim pNewField As XPlmComDataTypes.IField = New XPlmComDataTypes.CField
                        pNewField.Name = CStr(pAttribNameField.Value)
                        pNewField.Value = pValueField.Value
                        pNewStruc.FieldCollection.Update2(pNewField)
                        Dim aParams As New XPlmComDataTypes.CParameterList
                        aParams.StructureCollection = pStructColl
                    Next
                    ' SetProperties2 is called even when the input had no structures, unlike
                    ' setAttribute, which skips an empty write.
                    xplmSolidEdge.SetProperties2(aModelFullName, pStructColl)
                End If
            End If
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

End Module
