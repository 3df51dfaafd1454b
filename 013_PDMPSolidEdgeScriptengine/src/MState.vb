' Checks that a document's model file exists in the vault and on disk, then asks the PDM connector
' to change its state. If the document is checked out, the user must confirm a save first, and the
' state change is skipped if the save fails or leaves the document checked out. The request wraps
' a "changeStates" parameter document around one "changeState" child built from pDoc, both read
' from transactionFile, and passes it to pdmpConnectorInvoke.
Imports System.Reflection
Imports XPlmComConnector
Imports XPlmComDataTypes
Imports PDMPSolidEdgeScriptengine.MGlobal

Module MState
#Region "Public Methods"
    ''' <summary>
    ''' Starts False, and every failure leaves through Exit Try, so it returns True only when all
    ''' checks pass and the connector returns table data. Some failures set g_sErrorMsg for the
    ''' caller, and others only log.
    ''' </summary>
    Public Function changeState(ByRef pDoc As IXPlmDocument) As Boolean
        changeState = False
        Try
            logStart(MethodBase.GetCurrentMethod,2)
            If pDoc Is Nothing Then
                log(2, "Input is Nothing")
                Exit Try
            End If
            log(2,pDoc.ParameterList)
            Dim sFullName = pDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            If String.IsNullOrEmpty(sFullName) Then
                log(1, "ModelFullName is empty")
                g_sErrorMsg =  "ModelFullName not set"
                Exit Try
            End If
            ' A model outside the vault returns False without setting an error message.
            If (modelInVault(sFullName) = False) Then
                log(2, "Open of (" & sFullName & ") from outside SW PDM")
                Exit Try
            End If
            If System.IO.File.Exists(sFullName) = False Then
                log(1, "" & sFullName & " does not exists")
                g_sErrorMsg = sFullName & " does not exists"
                Exit Try
            End If
            If connect(sFullName) = False Then
                log(2, "connect failed")
                Exit Try
            End If
            ' A checked-out document is saved before its state changes, but only after the user
            ' confirms. Cancel returns False.
            If MAccess.isCheckedOut(pDoc) = True Then
                Dim msg As String = String.Format(xplmApp.GetMessage("PDMP0095"), sFullName)
                If MsgBox(msg, MsgBoxStyle.OkCancel + MsgBoxStyle.Question, xplmApp.GetMessage("R0091")) = vbCancel Then
                    log(2, "" & msg & " ==> user cancelled")
                    Exit Try
                Else
                    ' Save is given a one-document collection with doTraverse off, so only pDoc is
                    ' saved and its references are not.
                    Dim docColl As IXPlmDocumentCollection = New CXPlmDocumentCollection
                    Dim paramLst As CParameterList = New CParameterList
                    Dim fc As IFieldCollection = New CFieldCollection
                    fc.AddField("doTraverse", "false")
                    fc.AddField("RootDocument", pDoc)
                    docColl.Add(pDoc)
                    fc.AddField("Documents", docColl)
                    paramLst.FieldCollection.Update(fc)

                    Dim sFallbackMsg As String = xplmApp.GetMessage("PDMP0029")
                    ' The message from save in g_sErrorMsg is shown if there is one. Otherwise the
                    ' fallback message is shown.
                    If save(paramLst, 0) = False Then
                        If String.IsNullOrEmpty(g_sErrorMsg) = True Then
                            MUtilities.messageboxhandler(sFallbackMsg, "SOLIDWORKS PDM - CAD connector", MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
                        Else
                            MUtilities.messageboxhandler(g_sErrorMsg, "SOLIDWORKS PDM - CAD connector", MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
                        End If
                        Exit Try
                    End If
                    ' If the document is still checked out after a successful save, the state
                    ' change is dropped.
                    If MAccess.isCheckedOut(pDoc) = True Then
                        Exit Try
                    End If
                End If
            End If
            Dim outDoc As IXPlmDocument = New CXPlmDocument
            outDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "changeStates", Nothing)
            If outDoc.ParameterList Is Nothing Then
                Exit Try
            End If
            Dim inDoc As IXPlmDocument = New CXPlmDocument
            inDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "changeState", pDoc)
            If inDoc.ParameterList Is Nothing Then
                Exit Try
            End If
            outDoc.Children = New CXPlmDocumentCollection
            outDoc.Children.Add(inDoc)
            Dim resultDoc As IXPlmDocument = pdmpConnectorInvoke(outDoc, g_ContextIdentifierEnum.changeStateContext)
            outDoc = Nothing
            ' OrElse stops at the first missing level, so no null member is read. The result
            ' counts as failed unless its child at index 1 has at least one table.
            If resultDoc Is Nothing OrElse
                resultDoc.Children Is Nothing OrElse
                resultDoc.Children.Item(1) Is Nothing OrElse
                resultDoc.Children.Item(1).ParameterList Is Nothing OrElse
                resultDoc.Children.Item(1).ParameterList.TableCollection Is Nothing OrElse
                resultDoc.Children.Item(1).ParameterList.TableCollection.Count = 0 Then
                ' A message set earlier, for example by the connector, is kept rather than
                ' replaced.
                If String.IsNullOrEmpty(MGlobal.g_sErrorMsg) = True Then
                    MGlobal.g_sErrorMsg = xplmApp.GetMessage("PDMP0037")
                End If
                Exit Try
            End If
            changeState = True
        Catch ex As Exception
            ' Exceptions are passed to errorhandler, and the return value stays False.
            errorhandler (ex)
        Finally
            ' This runs on every exit path and closes the log block opened by logStart.
            logEnd(2)
        End Try
    End Function

#End Region

End Module
