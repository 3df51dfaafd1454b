' Fills a caller's document with the metadata of the active Solid Edge document and, for drawings,
' writes mapped title-box properties back into the file and saves it. GetMetaDataActiveDocument
' runs one fixed sequence: it reads the active document, checks that it is in the vault and
' connects, merges its fields, structures and tables into the input, and loads file details in
' bulk or one at a time. A drawing must then be checked out, asking the user if needed, before a
' template-specific transaction maps properties onto it. Any failed step stops the sequence with
' False.
Imports System.IO
Imports System.Reflection
Imports XPlmComDataTypes
Imports XPlmComDataTypes.XPlmCardinality, XPlmComDataTypes.XPlmDataType
Imports XPlmSolidEdgeConnector.SolidEdgeTraverseOptions
Imports XPlmComConnector.EXPlmScriptAction

Friend Module MAddin
    Friend Function GetMetaDataSelectedDocument(ByRef pOutput As XPlmComDataTypes.IXPlmDocument) As Boolean
        Dim metaDataSet As Boolean = False
        logStart(MethodBase.GetCurrentMethod, 2)
        Try

            metaDataSet = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(2)
        End Try
        Return metaDataSet
    End Function

    ''' <summary>
    ''' Returns True when pInput is Nothing or when every step below completes. Each early Exit Try
    ''' leaves the result False, and exceptions go to errorhandler, so callers only ever see a
    ''' Boolean.
    ''' </summary>
    Friend Function GetMetaDataActiveDocument(ByRef pInput As XPlmComDataTypes.IXPlmDocument, Optional doBulk As Boolean = True) As Boolean
        Dim metaDataSet As Boolean = False
        logStart(MethodBase.GetCurrentMethod, 2)
        Try
            Dim pActiveDocument As XPlmComDataTypes.IXPlmDocument

            Dim activeDocumentFullname As String = String.Empty
            Dim valueFlag As Boolean = True

            Dim objSource As Object = Nothing

            If pInput Is Nothing Then
                metaDataSet = True
                log(3, "Input is nothing")
                Exit Try
            End If

            ' Two views of the same active document: the metadata document supplies fields, while
            ' the raw object is what GetModelTemplate and Save receive later.
            pActiveDocument = xplmSolidEdge.GetActiveDocument2
            objSource = xplmSolidEdge.GetActiveDocument

            '********************************************************************************************
            'Get metadata of the save active document
            If pActiveDocument Is Nothing Then
                log(1, "ActiveDocument not set")
                ' This is the only branch here that sets the global error message; the decline
                ' branch further down logs whatever that global holds at the time.
                g_sErrorMsg = xplmApp.GetMessage("PDMP0087")
                Exit Try
            End If

            ' The ModelFullName field is the full path used for the vault check, the connection,
            ' the existence check and the property write.
            activeDocumentFullname = pActiveDocument.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            If Not modelInVault(activeDocumentFullname) Then
                log(2, "Open of (" + activeDocumentFullname + ") from outside SW PDM")
                Exit Try
            End If
            If Not connect(activeDocumentFullname) Then
                log(2, "Connect(" + activeDocumentFullname + ") fails")
                Exit Try
            End If

            ' A missing file is only logged; processing continues.
            If Not File.Exists(activeDocumentFullname) Then
                log(1, "ActiveDocument (" + activeDocumentFullname + ") does not exist")
            End If

            ' The active document's fields go through Update on pInput's existing fields, while
            ' its structures and tables are appended with Add2.
            With pInput.ParameterList
                .FieldCollection.Update(pActiveDocument.ParameterList.FieldCollection)
                .StructureCollection.Add2(pActiveDocument.ParameterList.StructureCollection)
                .TableCollection.Add2(pActiveDocument.ParameterList.TableCollection)
            End With

            ' A one-element collection lets the collection-based detail functions fill pInput,
            ' which is read back below as item 1.
            Dim cadDocuments As IXPlmDocumentCollection = New CXPlmDocumentCollection
            cadDocuments.Add(pInput)

            ' doBulk also decides, for drawings, whether the checkout state comes from the vault
            ' reservation or from MAccess.
            If doBulk Then
                valueFlag = getFileDetailsBulk(cadDocuments)
            Else
                valueFlag = getFileDetails(cadDocuments)
            End If

            If Not valueFlag Then
                log(2, "getFileDetails(" + doBulk.ToString + ") failed")
                Exit Try
            Else
                log(5, "Result of getFileDetails(" + doBulk.ToString + "): ", pActiveDocument.ParameterList, True)
                If cadDocuments.Count > 0 Then
                    ' The retrieved details land in the PropertyGrid structure only when pInput
                    ' already carries one; otherwise they are dropped.
                    Dim cadStructure As IStructure = pInput.ParameterList.StructureCollection.getItemByName("PropertyGrid")
                    If cadStructure IsNot Nothing Then
                        cadStructure.FieldCollection.Update(cadDocuments(1).ParameterList.FieldCollection)
                    End If
                End If
            End If

            If isDrawing(pActiveDocument) Then
                Dim transaction As String = "UpdateTitleBoxDocument"
                Dim checked_out As Boolean = False
                '********************************************************************************************
                'Do a pesudo check-out if the active document is not already checked-out
                If doBulk Then
                    checked_out = isReservedInCurrentVault(pInput)
                Else
                    checked_out = MAccess.isCheckedOut(pActiveDocument)
                End If

                ' If the user declines the checkout, the method returns False and nothing is
                ' written or saved.
                If Not checked_out Then
                    If MessageBox.Show("'" + activeDocumentFullname + "' is not checked out." & Chr(13) & Chr(10) & "Would you like to check it out?",
                                       "SOLIDWORKS PDM - CAD connector",
                                       MessageBoxButtons.YesNo,
                                       MessageBoxIcon.Information) = System.Windows.Forms.DialogResult.Yes Then
                        If Not checkout(pActiveDocument) Then
                            log(2, "check-out fails")
                            Exit Try
                        End If
                        ' The check-out reloads the active document: save the reloaded one.
                        objSource = xplmSolidEdge.GetActiveDocument
                    Else
                        log(2, g_sErrorMsg)
                        Exit Try

                    End If
                End If

                ' The template's bare file name selects the transaction, e.g. a template "A3.dft"
                ' gives "UpdateTitleBoxDocument_A3" if it exists, else the plain default.
                Dim modelTemplate As String = xplmSolidEdge.GetModelTemplate(objSource)
                modelTemplate = Path.GetFileNameWithoutExtension(modelTemplate)
                log(5, "modelTemplate: " & modelTemplate)
                If transactionExists("UpdateTitleBoxDocument" & "_" & modelTemplate) Then
                    transaction = "UpdateTitleBoxDocument" & "_" & modelTemplate
                Else
                    log(1, "UpdateTitleBoxDocument" & "_" & modelTemplate & " not available, using default: " & transaction)
                End If

                Dim pMapCustomer As IXPlmDocument = New CXPlmDocument()
                ' The mapping is built from the transaction with pInput as its source, so it sees
                ' the fields merged above. Nothing means the transaction is not in the file.
                pMapCustomer.ParameterList = pUtilities.GetXmlParameterList(transactionFile, transaction, pInput)
                If pMapCustomer.ParameterList Is Nothing Then
                    log(1, transaction & " not set in  " & transactionFile)
                    Exit Try
                End If
                log(5, "Mapping to " & activeDocumentFullname & ": " & Chr(13) & Chr(10), pMapCustomer.ParameterList.StructureCollection, False)
                ' Properties are written by full path before the document object is saved, so the
                ' save includes them.
                xplmSolidEdge.SetProperties2(activeDocumentFullname, pMapCustomer.ParameterList.StructureCollection)

                xplmSolidEdge.Save(objSource)

            End If

            metaDataSet = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(2)
        End Try

        Return metaDataSet
    End Function

End Module
