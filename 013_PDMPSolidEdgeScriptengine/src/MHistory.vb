' Replaces the model open in Solid Edge with another PDM version of the same file, either one the
' user picks from the history dialog or the latest one. Both entry points follow the same order:
' check that the model lies in the vault, connect, and ask about the file's read-only state. They
' then request the version through the connector, reload the model, and refresh the data tree when
' no reload happened. getVersionFromShowHistoryUI and getVersion build a request document from two
' named transaction-file sections, outer and child, and send it through pdmpConnectorInvoke in
' their own context.
Imports XPlmComConnector
Imports XPlmComDataTypes
Imports PDMPConnector
Imports XPlmComService

Module MHistory

    Friend Function replaceByVersion(ByVal pDoc As XPlmComDataTypes.IXPlmDocument) As Boolean
        ' returnValue stays False, and every early exit returns it. The No answer and reaching the
        ' end both return True.
        Dim returnValue As Boolean = False
        replaceByVersion = returnValue '"Default return value

        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 2)

            Dim lReloaded As Boolean = False
            If pDoc Is Nothing Then
                'called in NewVersion function of CMS (sometimes doc not set)
                log(2, "Error: Input Doc is nothing")
                Return returnValue
            End If

            ' The model path taken from the document's own parameters drives the vault check, the
            ' connection and the later reload.
            Dim lModelFullName As String = pDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            If Not modelInVault(lModelFullName) Then
                log(2, "Open of (" & lModelFullName & ") from outside SW PDM")
                Return returnValue
            End If

            ' The history and version requests below are only made after connect succeeds for this
            ' path.
            Dim lConnected As Boolean = connect(lModelFullName)
            If Not lConnected Then
                log(2, "Connect(" & lModelFullName & ") fails")
                Return returnValue
            End If

            ' The prompt is built from two message keys, with the model path formatted into the
            ' first.
            If pUtilities.FileAccess(lModelFullName, 2) = True Then 'PDM_FILEACCESS Enum function that checks for read-only
                MAccess.isCheckedOut(pDoc)
                Dim dr As DialogResult = MessageBox.Show(String.Format(MGlobal.xplmApp.GetMessage("PDMP0085"), lModelFullName) & vbNewLine & MGlobal.xplmApp.GetMessage("PDMP0086"), "SOLIDWORKS PDM - CAD connector", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
                ' Yes sets the read-only state in Solid Edge and continues. No stops here but
                ' returns True, the same result as a completed replacement.
                If dr = DialogResult.Yes Then
                    MGlobal.xplmSolidEdge.SetReadOnlyState2(lModelFullName, True)
                    MGlobal.g_sErrorMsg = String.Empty
                ElseIf dr = DialogResult.No Then
                    log(2, MGlobal.g_sErrorMsg)
                    Return True
                End If

            End If

            Dim pHistoryDoc As XPlmComDataTypes.IXPlmDocument
            pHistoryDoc = getVersionFromShowHistoryUI(pDoc)

            ' The result must carry at least one child; otherwise False is returned. Item(1) is
            ' the first entry because the collection is indexed from 1, and it holds the chosen
            ' Version field.
            If pHistoryDoc Is Nothing OrElse pHistoryDoc.Children Is Nothing OrElse pHistoryDoc.Children.Count = 0 Then
                log(2, "Error: getVersionFromShowHistoryUI() failed")
                Return returnValue
            End If

            Dim pField As XPlmComDataTypes.IField = Nothing
            pField = pHistoryDoc.Children.Item(1).ParameterList.FieldCollection.getItemByName("Version")

            If Not pField Is Nothing Then
                log(4, "Info: getVersion=" & CStr(pField.StringValue))

                ' Writes the chosen version into pDoc's fields before getVersion builds its
                ' request from pDoc.
                addFieldToFieldColl("Version", pField.Value, pDoc.ParameterList.FieldCollection)
                Dim pVersionDoc As XPlmComDataTypes.IXPlmDocument
                pVersionDoc = getVersion(pDoc)

                If Not pVersionDoc Is Nothing AndAlso Not pVersionDoc.Children Is Nothing AndAlso Not pVersionDoc.Children.Item(1) Is Nothing AndAlso Not pVersionDoc.Children.Item(1).ParameterList Is Nothing Then
                    Dim pTable As XPlmComDataTypes.ITable
                    ' Reloads only when Egflf_GetRetrieved has at least one row. An empty or
                    ' missing table leaves lReloaded False, so the tree is refreshed below
                    ' instead.
                    pTable = pVersionDoc.Children.Item(1).ParameterList.getTable("Egflf_GetRetrieved")
                    If Not pTable Is Nothing AndAlso Not pTable.FieldCollectionTable Is Nothing Then
                        If pTable.FieldCollectionTable.Count > 0 Then
                            lReloaded = MAccess.reload(lModelFullName, False, True)
                        End If
                    Else
                        log(2, "Error: table(Egflf_GetRetrieved) is nothing")
                    End If

                Else
                    log(2, "Error: getVersion() returns nothing")
                End If


            Else
                log(2, "Error: Version-Field is not set (Cancel)")

            End If

            ' Any path that did not reload, including the logged failures above, refreshes the
            ' data tree from the active Solid Edge document.
            If lReloaded = False Then
                setDataTreeListView(MGlobal.xplmSolidEdge.GetActiveDocument())
            End If

            ' Reached after every version branch, including the logged failures, so True does not
            ' by itself mean a new version was loaded.
            Return True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(2)
        End Try
    End Function

    Friend Function replaceByLatestVersion(ByVal pDoc As XPlmComDataTypes.IXPlmDocument) As Boolean
        ' Only the No answer below returns True. Every other path, completed or not, ends with the
        ' Nothing default, which is False.
        replaceByLatestVersion = Nothing 'Default return value
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 2)

            Dim lReloaded As Boolean = False
            If pDoc Is Nothing Then
                'called in NewVersion function of CMS (sometimes doc not set)
                log(2, "Input Doc is nothing")
                Exit Function
            End If

            Dim lModelFullName As String = pDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            If Not modelInVault(lModelFullName) Then
                log(2, "Open of (" & lModelFullName & ") from outside SW PDM")
                Exit Function
            End If

            Dim lConnected As Boolean = connect(lModelFullName)
            If Not lConnected Then
                log(2, "Connect(" & lModelFullName & ") fails")
                Exit Function
            End If
            If pUtilities.FileAccess(lModelFullName, 2) = True Then 'PDM_FILEACCESS Enum function that checks for read-only
                MAccess.isCheckedOut(pDoc)

                Dim strMsg As String = String.Format(MGlobal.xplmApp.GetMessage("PDMP0085"), lModelFullName) & vbNewLine & MGlobal.xplmApp.GetMessage("PDMP0086")
                Dim dr As DialogResult = MessageBox.Show(strMsg, "SOLIDWORKS PDM - CAD connector", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
                If dr = DialogResult.Yes Then
                    MGlobal.xplmSolidEdge.SetReadOnlyState2(lModelFullName, True)
                ElseIf dr = DialogResult.No Then
                    log(2, strMsg)
                    ' On No this branch clears g_sErrorMsg, whereas replaceByVersion clears it on
                    ' Yes.
                    MGlobal.g_sErrorMsg = String.Empty
                    Return True
                End If

            End If


            Dim lDocColl As XPlmComDataTypes.IXPlmDocumentCollection
            ' Wraps pDoc in a one-item collection because the file-detail calls take collections,
            ' so Item(1) below is pDoc's entry.
            lDocColl = New XPlmComDataTypes.CXPlmDocumentCollectionClass
            lDocColl.Add(pDoc)

            If Not getFileDetails(lDocColl) Then
                log(2, "getFileDetails() failed")
                Exit Function
            End If

            Dim pField As XPlmComDataTypes.IField
            Dim pFieldLocal As XPlmComDataTypes.IField
            ' The local version is read after getFileDetails, and the latest version is read only
            ' after getFileDetailsBulk.
            pFieldLocal = lDocColl.Item(1).ParameterList.FieldCollection.getItemByName("GetLocalVersionNo")
            If Not pFieldLocal Is Nothing Then log(2, "LocalVersion=" & pFieldLocal.StringValue)

            If Not getFileDetailsBulk(lDocColl) Then
                log(2, "getFileDetailsBulk() failed")
                Exit Function
            End If

            pField = lDocColl.Item(1).ParameterList.FieldCollection.getItemByName("mlLatestVersion")
            log(2, "LatestVersion=" & pField.StringValue)

            ' Equal local and latest versions are only logged. The replacement still proceeds
            ' whenever both fields exist.
            If Not pFieldLocal Is Nothing AndAlso String.Compare(pFieldLocal.StringValue, pField.StringValue) = 0 Then
                log(2, "LocalVersion (" & pFieldLocal.StringValue & ") equal to LatestVersion (" & pField.StringValue & ")")
            End If

            If Not pField Is Nothing AndAlso Not pFieldLocal Is Nothing Then

                ' Sets Version to the latest version value so that getVersion, built from pDoc,
                ' asks for that version.
                addFieldToFieldColl("Version", pField.Value, pDoc.ParameterList.FieldCollection)
                Dim pVersionDoc As XPlmComDataTypes.IXPlmDocument
                pVersionDoc = getVersion(pDoc)
                If Not pVersionDoc Is Nothing Then log(2, "PDMP getLatestVersion: ", pVersionDoc.ParameterList, True)

                ' The reload runs whenever both fields exist, whatever getVersion returned.
                lReloaded = MAccess.reload(lModelFullName, False, True)

            End If

            If lReloaded = False Then
                setDataTreeListView(MGlobal.xplmSolidEdge.GetActiveDocument())
            End If

            lDocColl = Nothing

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(2)
        End Try
    End Function

    ''' <summary>
    ''' The outer document comes from showHistories without a source document. Its single child
    ''' comes from showHistory filled from pDoc. The pair is sent in showHistoryContext, and a
    ''' missing section returns Nothing before the connector is called.
    ''' </summary>
    Private Function getVersionFromShowHistoryUI(ByVal pDoc As XPlmComDataTypes.IXPlmDocument) As XPlmComDataTypes.IXPlmDocument
        getVersionFromShowHistoryUI = Nothing 'Default return value
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 3)

            Dim lpPDMPDoc As XPlmComDataTypes.IXPlmDocument
            Dim lpShowHistory As XPlmComDataTypes.IXPlmDocument

            lpPDMPDoc = New XPlmComDataTypes.CXPlmDocumentClass
            lpPDMPDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "showHistories", Nothing)

            If lpPDMPDoc.ParameterList Is Nothing Then
                Return Nothing
            End If


            lpShowHistory = New XPlmComDataTypes.CXPlmDocumentClass
            lpShowHistory.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "showHistory", pDoc)

            If lpShowHistory.ParameterList Is Nothing Then
                Return Nothing
            End If

            ' A fresh document may have no Children collection, so one is created before the
            ' single child is added.
            If lpPDMPDoc.Children Is Nothing Then
                lpPDMPDoc.Children = New XPlmComDataTypes.CXPlmDocumentCollection
            End If
            lpPDMPDoc.Children.Add(lpShowHistory)

            Dim pResultDoc As XPlmComDataTypes.IXPlmDocument
            pResultDoc = MUtilities.pdmpConnectorInvoke(lpPDMPDoc, g_ContextIdentifierEnum.showHistoryContext)

            lpPDMPDoc = Nothing 'cleanup
            Return pResultDoc

        Catch ex As Exception
            errorhandler(ex)

        Finally
            logEnd(3)
        End Try

    End Function

    ''' <summary>
    ''' Uses the same request shape as getVersionFromShowHistoryUI, with the getVersions and
    ''' getVersion sections and getVersionContext. Callers read the reply's first child, and an
    ''' exception also yields Nothing.
    ''' </summary>
    Friend Function getVersion(ByVal doc As XPlmComDataTypes.IXPlmDocument) As XPlmComDataTypes.IXPlmDocument
        getVersion = Nothing 'Default return value
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 3)

            Dim pPDMPDoc As XPlmComDataTypes.IXPlmDocument

            pPDMPDoc = New XPlmComDataTypes.CXPlmDocumentClass
            pPDMPDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "getVersions", Nothing)

            If pPDMPDoc.ParameterList Is Nothing Then
                Return Nothing
            End If


            Dim lpGetVersion As New XPlmComDataTypes.CXPlmDocument
            lpGetVersion.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "getVersion", doc)

            If lpGetVersion.ParameterList Is Nothing Then
                Return Nothing
            End If

            If pPDMPDoc.Children Is Nothing Then
                pPDMPDoc.Children = New XPlmComDataTypes.CXPlmDocumentCollection
            End If
            pPDMPDoc.Children.Add(lpGetVersion)

            Dim pResultDoc As XPlmComDataTypes.IXPlmDocument
            pResultDoc = MUtilities.pdmpConnectorInvoke(pPDMPDoc, g_ContextIdentifierEnum.getVersionContext)

            pPDMPDoc = Nothing 'cleanup
            Return pResultDoc

        Catch ex As Exception
            errorhandler(ex)

            Return Nothing
        Finally
            logEnd(3)
        End Try

    End Function
End Module
