' Exposes the connector's commands and Solid Edge event hooks as methods of one class, each taking
' an input and an output parameter list or document and returning a success flag. Most commands
' call initApplication, wrap their work in logStart and logEnd at depth 1, send exceptions to
' errorhandler, and pass the real work to a module such as MAccess, MSave, MProperties, MHistory,
' MState, MConvert or MEvent. The document-typed overloads put the child at index 1 into a
' RootDocument field and forward to the parameter-list overload. That overload uses the active
' Solid Edge document when the field is absent. State is shared through globals: g_sErrorMsg holds
' the text shown on failure, errorHandlerType is switched to UNHANDLED_ERROR around the reference,
' attribute, preview and conversion calls, and g_internalReload and g_EdgeBarPageIdentifier steer
' two of the active-document handlers.
Imports XPlmComConnector
Imports XPlmSolidEdgeConnector
Imports XPlmComDataTypes
Imports XPlmComDialogs
Imports PDMPConnector
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.Interaction
Imports System.IO
Imports WelriVik
Imports Microsoft.Win32
Imports System.Windows.Forms

''' <summary>
''' Most command functions below follow one contract. The result is set to False first and is made
''' True only at the end of a successful path. Because errorhandler never assigns the result, any
''' exception leaves the function returning False. Exceptions to this pattern are noted on the
''' functions concerned.
''' </summary>
<ComVisible(False)>
Public Class CMainModule
    Public Sub New()

    End Sub


#Region "Registered commands"

    ''' <summary>
    ''' Passes xplmApp to the about dialog's Show. The function returns False only when
    ''' initApplication fails or the dialog throws.
    ''' </summary>
    Public Function info(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        info = False
        Try

            ' Leaving here keeps the result False, and the Finally block still calls logEnd(1).
            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)
            Dim pAboutDlg As IXPlmAboutDlg
            pAboutDlg = New CXPlmAboutDlg
            pAboutDlg.Show(xplmApp)
            info = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function

    ''' <summary>
    ''' Both parameter lists are ignored. The tree view is rebuilt from the raw object that
    ''' GetActiveDocument returns, not from the IXPlmDocument wrapper used by other commands.
    ''' </summary>
    Public Function refreshWorkspaceBrowser(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        refreshWorkspaceBrowser = False
        Try

            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            setDataTreeListView(xplmSolidEdge.GetActiveDocument())

            refreshWorkspaceBrowser = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function


    ''' <summary>
    ''' A failure from MProperties.showProperties counts only when it leaves text in g_sErrorMsg. In
    ''' that case the text is shown and the result stays False. A failure with an empty message
    ''' falls through and returns True.
    ''' </summary>
    Function showProperties(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        showProperties = False
        Try

            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            Dim pDoc As IXPlmDocument
            ' A RootDocument field, which the document-typed overload below adds, takes priority.
            ' Without it, GetActiveDocument2 supplies the active document in the IXPlmDocument
            ' form that the modules expect.
            If pInput.FieldCollection.getItemByName("RootDocument") Is Nothing Then
                pDoc = xplmSolidEdge.GetActiveDocument2()
            Else
                pDoc = pInput.FieldCollection.getItemByName("RootDocument").Value
            End If

            If MProperties.showProperties(pDoc) = False Then
                If Not String.IsNullOrEmpty(g_sErrorMsg) Then
                    messageboxhandler(g_sErrorMsg, "SOLIDWORKS PDM - CAD connector", MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
                    Exit Function
                End If
            End If

            showProperties = True


        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try
    End Function

    ''' <summary>
    ''' Adapts a document-shaped call to the list-based overload. Update2 stores the child at index
    ''' 1 under RootDocument in the document's own parameter list, so the inner call acts on that
    ''' child and not on whatever Solid Edge has active. A document without children makes
    ''' Children.Item(1) throw, and the function then returns False.
    ''' </summary>
    Public Function showProperties(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument) As Boolean
        showProperties = False
        Try

            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            Dim pParameterList As CParameterList = pInput.ParameterList
            Dim pParamListOut As CParameterList = Nothing

            Dim pField As CField = New CField
            pField.Name = "RootDocument"
            pField.Value = pInput.Children.Item(1)
            pParameterList.FieldCollection.Update2(pField)

            ' The CParameterList overload is chosen because both arguments are typed
            ' CParameterList. Its logStart/logEnd pair nests inside this one's.
            showProperties = showProperties(pParameterList, pParamListOut)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function


    ''' <summary>
    ''' MUtilities.connect receives Nothing instead of a file path, unlike the file-based commands
    ''' further down, which connect with the model's full name.
    ''' </summary>
    Public Function connect(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        connect = False
        Try

            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            connect = MUtilities.connect(Nothing)
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function


    Public Function disconnect(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        disconnect = False
        Try

            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            disconnect = MUtilities.disconnect
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function


    ''' <summary>
    ''' Opens Windows Explorer either at the local vault folder or with the current model selected.
    ''' The result is set to True before the Try, and nothing later sets it back to False. Every
    ''' path, including the early exits and a caught exception, therefore returns True.
    ''' </summary>
    Public Function openPDMPVault(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        openPDMPVault = True
        Dim sFilePath As String = String.Empty
        Dim nShellProcID As Integer = 0

        Try
            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            Dim oDocument As IXPlmDocument = Nothing
            If pInput.FieldCollection.getItemByName("RootDocument") Is Nothing Then
                oDocument = xplmSolidEdge.GetActiveDocument2()
            Else
                oDocument = pInput.FieldCollection.getItemByName("RootDocument").Value
            End If

            ' No document is opened, + SolidEdge.exe + SolidEdge.Framework are ready?
            If oDocument Is Nothing Then

                ' GetActiveDocument2 gave nothing, so the raw GetActiveDocument is checked as
                ' well, with its exceptions swallowed. The vault root is opened only when both
                ' report no document; otherwise the function returns without opening anything.
                Dim activeDocument As Object = Nothing
                Try
                    activeDocument = xplmSolidEdge.GetActiveDocument
                Catch ex As Exception
                End Try

                If activeDocument Is Nothing Then
                    MUtilities.connect(Nothing)
                    ' Connects without a file and starts explorer with /select on LocalVaultDir
                    ' followed by "\.". The process id Shell returns is kept in nShellProcID but
                    ' is not logged on this path.
                    nShellProcID = Shell("explorer /select," & LocalVaultDir & "\.", AppWinStyle.NormalFocus)
                End If
                openPDMPVault = True
                Exit Function
            End If

            ' ###########################################################################
            ' #
            ' # In PDM: open model's directory und select model
            ' ###########################################################################
            sFilePath = oDocument.ParameterList.FieldCollection.getItemByName2("ModelFullName")

            ' A model outside the vault is only logged, so Explorer is not opened for it.
            If modelInVault(sFilePath) = False Then
                log(2, "Open of (" + sFilePath + ") from outside SW PDM")
                Exit Function
            End If

            If MUtilities.connect(sFilePath) = False Then
                log(2, "Connect(" + sFilePath + ") fails")
                Exit Function
            End If
            ' The default target is the vault root. It is replaced by the model path only when the
            ' path is set and pUtilities.FileExist2 finds the file; a missing file is logged and
            ' the root is used instead.
            If Directory.Exists(LocalVaultDir) Then
                Dim sPath As String = LocalVaultDir + "\."
                If Not String.IsNullOrEmpty(sFilePath) Then
                    If pUtilities.FileExist2(sFilePath) Then
                        log(2, "Open PDMP Vault for file " + sFilePath)
                        sPath = sFilePath
                    Else
                        log(2, "Open PDMP Vault fails since file " + sFilePath + " does not exist")
                    End If
                Else
                    log(2, "Open PDMP Vault ")
                End If
                ' The path is wrapped in double quotes so that spaces survive the command line,
                ' for example explorer /select,"C:\Vault\A Part.par". The id returned by Shell is
                ' logged at level 10.
                nShellProcID = Shell("explorer /select,""" + sPath + """", AppWinStyle.NormalFocus)
                log(10, "Shell proc id = " + nShellProcID.ToString)
            Else
                log(2, "LocalVaultDir: " + LocalVaultDir + " does not exist")
            End If

            openPDMPVault = True
        Catch ex As Exception
            errorHandler(ex)
        Finally
            logEnd(1)
        End Try
    End Function

    ''' <summary>
    ''' Same adapter as the showProperties document overload. The child at index 1 becomes
    ''' RootDocument before the list-based openPDMPVault runs, so the folder opened is that child's.
    ''' </summary>
    Public Function openPDMPVault(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument) As Boolean

        openPDMPVault = False
        Try

            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            Dim pParameterList As CParameterList = pInput.ParameterList
            Dim pParamListOut As CParameterList = Nothing

            Dim pField As CField = New CField
            pField.Name = "RootDocument"
            pField.Value = pInput.Children.Item(1)
            pParameterList.FieldCollection.Update2(pField)
            openPDMPVault = openPDMPVault(pParameterList, pParamListOut)

        Catch ex As Exception
            errorHandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function


    Public Function openPdmpToolForSearching(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        openPdmpToolForSearching = False
        Try

            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            ' The connection must succeed before either search path is tried. A failed connect
            ' returns False and shows nothing.
            If MUtilities.connect(Nothing) = False Then Exit Function

            ' When ShowPDMPSearchUI returns False, the search tool is opened through the
            ' connector, and that result is the command's.
            If ShowPDMPSearchUI() Then
                openPdmpToolForSearching = True
            Else
                openPdmpToolForSearching = MUtilities.openPdmpToolForSearching(pInput, pOutput)
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function


    ''' <summary>
    ''' Unlike the other document overloads, this one adds no RootDocument field. The document's
    ''' parameter list is passed through unchanged.
    ''' </summary>
    Public Function openPdmpToolForSearching(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument) As Boolean

        openPdmpToolForSearching = False
        Try

            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            Dim pParameterList As CParameterList = pInput.ParameterList
            Dim pParamListOut As CParameterList = Nothing

            openPdmpToolForSearching = openPdmpToolForSearching(pParameterList, pParamListOut)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function


    ''' <summary>
    ''' The result is MAccess.checkout's own result. When it fails, a message box appears only if
    ''' g_sErrorMsg holds text.
    ''' </summary>
    Public Function checkout(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        checkout = False
        Try

            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            Dim pDoc As IXPlmDocument
            ' The same RootDocument rule as showProperties applies: an explicit field wins, and
            ' otherwise the active document is checked out.
            If pInput.FieldCollection.getItemByName("RootDocument") Is Nothing Then
                pDoc = xplmSolidEdge.GetActiveDocument2()
            Else
                pDoc = pInput.FieldCollection.getItemByName("RootDocument").Value
            End If

            checkout = MAccess.checkout(pDoc)
            If checkout = False Then
                If Not String.IsNullOrEmpty(g_sErrorMsg) Then
                    messageboxhandler(g_sErrorMsg, "SOLIDWORKS PDM - CAD connector", MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
                    Exit Function
                End If
            End If


        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function


    ''' <summary>
    ''' Forwards the child at index 1 as RootDocument to the list-based checkout, and its result
    ''' becomes this command's result.
    ''' </summary>
    Public Function checkout(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument) As Boolean

        checkout = False
        Try

            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            Dim pParameterList As CParameterList = pInput.ParameterList
            Dim pParamListOut As CParameterList = Nothing

            Dim pField As CField = New CField
            pField.Name = "RootDocument"
            pField.Value = pInput.Children.Item(1)
            pParameterList.FieldCollection.Update2(pField)
            checkout = checkout(pParameterList, pParamListOut)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function


    ''' <summary>
    ''' Check-in goes through MSave.save with the whole input list and 0 as the second argument. The
    ''' generic PDMP0029 text is read before saving and is shown only when save fails without
    ''' setting g_sErrorMsg; a specific message in g_sErrorMsg takes precedence.
    ''' </summary>
    Public Function checkin(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        checkin = False
        Try

            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            Dim sMsg As String = xplmApp.GetMessage("PDMP0029")
            checkin = MSave.save(pInput, 0)
            If checkin = False Then
                If String.IsNullOrEmpty(g_sErrorMsg) Then
                    messageboxhandler(sMsg, "SOLIDWORKS PDM - CAD connector", MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
                Else
                    messageboxhandler(g_sErrorMsg, "SOLIDWORKS PDM - CAD connector", MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
                End If
                Exit Function
            End If


        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function

    ''' <summary>
    ''' Unlike the single-field adapters, this one merges three fields with Update. doTraverse is
    ''' the string "false", RootDocument is the child at index 1, and Documents carries the whole
    ''' child collection. The merged list is then passed on to the list-based checkin and from there
    ''' to MSave.save.
    ''' </summary>
    Public Function checkin(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument) As Boolean

        checkin = False
        Try
            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)
            Dim sMsg As String = xplmApp.GetMessage("PDMP0029")

            Dim pParameterList As CParameterList = pInput.ParameterList
            Dim pParamListOut As CParameterList = Nothing

            Dim pFieldCollection As IFieldCollection = New CFieldCollection
            pFieldCollection.AddField("doTraverse", "false")
            pFieldCollection.AddField("RootDocument", pInput.Children.Item(1))
            pFieldCollection.AddField("Documents", pInput.Children)
            pParameterList.FieldCollection.Update(pFieldCollection)

            checkin = checkin(pParameterList, pParamListOut)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function


    ''' <summary>
    ''' logStart runs before initApplication here, the reverse of most commands. The result becomes
    ''' True after initialisation whether or not MAccess.undoCheckOut succeeds. A failure shows a
    ''' message only when g_sErrorMsg holds text, and it does not change the return value.
    ''' </summary>
    Public Function undoCheckout(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        undoCheckout = False
        Try

            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)
            If initApplication() = False Then Exit Function

            Dim pDoc As IXPlmDocument = Nothing
            If pInput.FieldCollection.getItemByName("RootDocument") Is Nothing Then
                pDoc = xplmSolidEdge.GetActiveDocument2()
            Else
                pDoc = pInput.FieldCollection.getItemByName("RootDocument").Value
            End If


            If MAccess.undoCheckOut(pDoc) = False Then
                If Not String.IsNullOrEmpty(g_sErrorMsg) Then
                    messageboxhandler(g_sErrorMsg, "SOLIDWORKS PDM - CAD connector", MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
                End If
            End If

            undoCheckout = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function


    ''' <summary>
    ''' Forwards the child at index 1 as RootDocument to the list-based undoCheckout.
    ''' </summary>
    Public Function undoCheckout(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument) As Boolean

        undoCheckout = False
        Try

            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            Dim pParameterList As CParameterList = pInput.ParameterList
            Dim pParamListOut As CParameterList = Nothing

            Dim pField As CField = New CField
            pField.Name = "RootDocument"
            pField.Value = pInput.Children.Item(1)
            pParameterList.FieldCollection.Update2(pField)
            undoCheckout = undoCheckout(pParameterList, pParamListOut)


        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function


    ''' <summary>
    ''' Loads metadata for the active document into a document built around pInput, then pushes that
    ''' document to the add-in's property grid. The push is made once for each page named in the
    ''' EdgeBarPageIdentifier structure. Each missing precondition shows a message box and returns
    ''' False.
    ''' </summary>
    Public Function updateProperties(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        updateProperties = False
        Try
            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            log(2, "", pInput, False)

            Dim bDoBulk As Boolean = True
            ' The EdgeBarPageIdentifier structure is mandatory here, whereas updateTitlebox only
            ' logs its absence and carries on.
            If pInput.getStructure("EdgeBarPageIdentifier") Is Nothing Then
                messageboxhandler("EdgeBarPageIdentifier not set", "SOLIDWORKS PDM - CAD connector", MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
                Exit Function
            End If

            ' The raw active document is captured once, and that same object is passed to every
            ' SetDataPropertyGrid call in the loop below.
            Dim oDoc As Object = xplmSolidEdge.GetActiveDocument
            ' pDocument wraps pInput as its parameter list. GetMetaDataActiveDocument receives it
            ' with bDoBulk True, and the same document is then handed to the add-in.
            Dim pDocument As IXPlmDocument = New CXPlmDocument
            pDocument.ParameterList = pInput

            Dim pAddin As Object
            ' The default text "Update Properties fails" is replaced by g_sErrorMsg when it is
            ' set. A message box therefore always appears on this failure, unlike commands that
            ' stay silent when the message is empty.
            If GetMetaDataActiveDocument(pDocument, bDoBulk) = False Then
                Dim message = "Update Properties fails"
                If Not String.IsNullOrEmpty(g_sErrorMsg) Then
                    message = g_sErrorMsg
                End If
                log(1, "MAddin.GetMetaDataActiveDocument() failed")
                messageboxhandler(message, "SOLIDWORKS PDM - CAD connector", MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
                Exit Function
            End If

            ' The add-in is looked up by its registered name. If Solid Edge returns nothing, a
            ' message box is shown and the result stays False.
            pAddin = xplmSolidEdge.GetAddInObject("CyleRel.FenraTraAddIn")
            If pAddin Is Nothing Then
                messageboxhandler("CyleRel.FenraTraAddIn not found", "SOLIDWORKS PDM - CAD connector", MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
                Exit Function
            End If

            Dim addInDispatch As Object
            ' addInDispatch is late-bound Object, so SetDataPropertyGrid is resolved at run time.
            ' A missing or mismatched method surfaces as an exception handled by errorhandler, and
            ' the result is False.
            addInDispatch = pAddin.Object
            Dim sEdgeBarPageIdentifier As String
            If Not addInDispatch Is Nothing Then
                ' One call is made for each field in the structure, using the field's string value
                ' as the page identifier. For example, fields EdgeBar_0 = "A" and EdgeBar_1 = "B"
                ' lead to two calls with the same oDoc and pDocument. When addInDispatch is
                ' Nothing the loop is skipped and the result is still True.
                For Each pField As CField In pInput.getStructure("EdgeBarPageIdentifier").FieldCollection
                    sEdgeBarPageIdentifier = pField.StringValue
                    log(2, "SetDataProperty for EdgeBar=" + sEdgeBarPageIdentifier)
                    addInDispatch.SetDataPropertyGrid(oDoc, sEdgeBarPageIdentifier, pDocument)
                Next

            End If

            updateProperties = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try
    End Function

    ''' <summary>
    ''' This is a looser variant of updateProperties. Only the EdgeBar_0 page is updated, a missing
    ''' identifier structure is logged rather than refused, and the add-in step is skipped when no
    ''' identifier is found. The metadata is still loaded in every case.
    ''' </summary>
    Public Function updateTitlebox(ByRef pInput As CParameterList, ByRef pOutput As CParameterList) As Boolean
        updateTitlebox = False
        Try
            Dim bDoBulk As Boolean = True

            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)
            If initApplication() = False Then Exit Function

            log(2, "Input= ", pInput, False)
            Dim sEdgeBarPageIdentifier As String = String.Empty
            ' Without the structure, sEdgeBarPageIdentifier stays empty, so the add-in block
            ' further down is not entered.
            If pInput.getStructure("EdgeBarPageIdentifier") Is Nothing Then
                log(1, "EdgeBarPageIdentifier not set")
            Else
                ' Only the field named EdgeBar_0 is read. Any further pages listed in the
                ' structure are ignored by this command.
                sEdgeBarPageIdentifier = pInput.getStructure("EdgeBarPageIdentifier").FieldCollection.getItemByName2("EdgeBar_0")
            End If

            Dim oDoc As Object = xplmSolidEdge.GetActiveDocument
            Dim pDocument As IXPlmDocument = New CXPlmDocument
            pDocument.ParameterList = pInput
            ' A metadata failure stops the command only when g_sErrorMsg has text. With an empty
            ' message, execution continues to the add-in step and the result can still be True.
            If GetMetaDataActiveDocument(pDocument, bDoBulk) = False Then
                If Not String.IsNullOrEmpty(g_sErrorMsg) Then
                    log(1, "MAddin.GetMetaDataActiveDocument() failed")
                    messageboxhandler(g_sErrorMsg, "SOLIDWORKS PDM - CAD connector", MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
                    Exit Function
                End If
            End If

            ' The add-in call happens only when a page identifier was found.
            If Not String.IsNullOrEmpty(sEdgeBarPageIdentifier) Then
                Dim pAddin As Object = xplmSolidEdge.GetAddInObject("CyleRel.FenraTraAddIn")
                Dim addInDispatch As Object = pAddin.Object
                Dim oType As Type = addInDispatch.GetType()
                If Not pAddin Is Nothing Then
                    addInDispatch.SetDataPropertyGrid(oDoc, sEdgeBarPageIdentifier, pDocument)
                End If
            End If
            updateTitlebox = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function


    ''' <summary>
    ''' Mirrors showProperties. It uses the same RootDocument fallback, the same
    ''' MProperties.showProperties call and the same rule that a failure counts only when
    ''' g_sErrorMsg holds text.
    ''' </summary>
    Function showDataCard(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        showDataCard = False
        Try

            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            Dim pDoc As IXPlmDocument
            If pInput.FieldCollection.getItemByName("RootDocument") Is Nothing Then
                pDoc = xplmSolidEdge.GetActiveDocument2()
            Else
                pDoc = pInput.FieldCollection.getItemByName("RootDocument").Value
            End If

            If MProperties.showProperties(pDoc) = False Then
                If Not String.IsNullOrEmpty(g_sErrorMsg) Then
                    messageboxhandler(g_sErrorMsg, "SOLIDWORKS PDM - CAD connector", MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
                    Exit Function
                End If
            End If

            showDataCard = True


        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try
    End Function

    ''' <summary>
    ''' Replaces the document through MHistory.replaceByVersion. As with showProperties, a failure
    ''' that leaves g_sErrorMsg empty still returns True.
    ''' </summary>
    Public Function replaceByVersion(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        replaceByVersion = False
        Try

            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            Dim pDoc As IXPlmDocument
            If pInput.FieldCollection.getItemByName("RootDocument") Is Nothing Then
                pDoc = xplmSolidEdge.GetActiveDocument2()
            Else
                pDoc = pInput.FieldCollection.getItemByName("RootDocument").Value
            End If

            If MHistory.replaceByVersion(pDoc) = False Then
                If Not String.IsNullOrEmpty(g_sErrorMsg) Then
                    messageboxhandler(g_sErrorMsg, "SOLIDWORKS PDM - CAD connector", MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
                    Exit Function
                End If
            End If

            replaceByVersion = True


        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function

    ''' <summary>
    ''' Forwards the child at index 1 as RootDocument to the list-based replaceByVersion.
    ''' </summary>
    Function replaceByVersion(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument) As Boolean

        replaceByVersion = False
        Try

            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)


            Dim pParameterList As CParameterList = pInput.ParameterList
            Dim pParamListOut As CParameterList = Nothing

            Dim pField As CField = New CField
            pField.Name = "RootDocument"
            pField.Value = pInput.Children.Item(1)
            pParameterList.FieldCollection.Update2(pField)
            replaceByVersion = replaceByVersion(pParameterList, pParamListOut)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function


    ''' <summary>
    ''' Replaces the document through MHistory.replaceByLatestVersion. The result rule and the
    ''' RootDocument fallback are the same as in replaceByVersion.
    ''' </summary>
    Public Function replaceByLatestVersion(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        replaceByLatestVersion = False
        Try

            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            Dim pDoc As IXPlmDocument
            If pInput.FieldCollection.getItemByName("RootDocument") Is Nothing Then
                pDoc = xplmSolidEdge.GetActiveDocument2()
            Else
                pDoc = pInput.FieldCollection.getItemByName("RootDocument").Value
            End If

            If MHistory.replaceByLatestVersion(pDoc) = False Then
                If Not String.IsNullOrEmpty(g_sErrorMsg) Then
                    messageboxhandler(g_sErrorMsg, "SOLIDWORKS PDM - CAD connector", MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
                    Exit Function
                End If
            End If

            replaceByLatestVersion = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function

    ''' <summary>
    ''' Forwards the child at index 1 as RootDocument to the list-based replaceByLatestVersion.
    ''' </summary>
    Function replaceByLatestVersion(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument) As Boolean

        replaceByLatestVersion = False
        Try

            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)


            Dim pParameterList As CParameterList = pInput.ParameterList
            Dim pParamListOut As CParameterList = Nothing

            Dim pField As CField = New CField
            pField.Name = "RootDocument"
            pField.Value = pInput.Children.Item(1)
            pParameterList.FieldCollection.Update2(pField)
            replaceByLatestVersion = replaceByLatestVersion(pParameterList, pParamListOut)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function


    ''' <summary>
    ''' The result comes from MState.changeState.
    ''' </summary>
    Public Function changeState(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        changeState = False
        Try

            If initApplication() = False Then
                Exit Function
            End If

            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)
            Dim pDoc As IXPlmDocument
            If pInput.FieldCollection.getItemByName("RootDocument") Is Nothing Then
                pDoc = xplmSolidEdge.GetActiveDocument2()
            Else
                pDoc = pInput.FieldCollection.getItemByName("RootDocument").Value
            End If

            changeState = MState.changeState(pDoc)
            If changeState = False Then
                If Not String.IsNullOrEmpty(g_sErrorMsg) Then
                    messageboxhandler(g_sErrorMsg, "SOLIDWORKS PDM - CAD connector", MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
                End If
            End If

            ' The data tree is refreshed from the active document after every state-change
            ' attempt, successful or not, once initialisation has passed.
            setDataTreeListView(xplmSolidEdge.GetActiveDocument())

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function

    ''' <summary>
    ''' Forwards the child at index 1 as RootDocument to the list-based changeState.
    ''' </summary>
    Function changeState(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument) As Boolean

        changeState = False
        Try

            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)


            Dim pParameterList As CParameterList = pInput.ParameterList
            Dim pParamListOut As CParameterList = Nothing

            Dim pField As CField = New CField
            pField.Name = "RootDocument"
            pField.Value = pInput.Children.Item(1)
            pParameterList.FieldCollection.Update2(pField)
            changeState = changeState(pParameterList, pParamListOut)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function


    ''' <summary>
    ''' Passes the document's parameter list to the IParameterList overload, so the document's
    ''' children are not used for the BOM.
    ''' </summary>
    Public Function updateCADBOM(ByVal pInput As IXPlmDocument, ByVal pOutput As IXPlmDocument) As Boolean

        updateCADBOM = False
        Try

            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)
            Dim pParamListIn As IParameterList = pInput.ParameterList
            Dim pParamListOut As IParameterList = Nothing

            updateCADBOM = updateCADBOM(pParamListIn, pParamListOut)
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try
    End Function

    ''' <summary>
    ''' Neither parameter list is read; the result is that of createCADBOM.
    ''' </summary>
    Public Function updateCADBOM(ByVal pInput As IParameterList, ByVal pOutput As IParameterList) As Boolean

        updateCADBOM = False
        Try

            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            updateCADBOM = createCADBOM()

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function
    ''' <summary>
    ''' Traverses references through MSave.RefGetAll. The document it returns is delivered as the
    ''' single child of pOutput. A missing result, or one without a parameter list, is logged and
    ''' the function returns False.
    ''' </summary>
    Public Function RefGetAll(ByRef pInput As XPlmComDataTypes.IXPlmDocument, ByRef pOutput As XPlmComDataTypes.IXPlmDocument) As Boolean

        RefGetAll = False
        Try
            ' errorHandlerType is switched before initApplication, so initialisation errors are
            ' also handled in UNHANDLED_ERROR mode. The Finally block resets the field to 0 rather
            ' than to its earlier value.
            errorHandlerType = PlmComConst.eErrorHandler.UNHANDLED_ERROR

            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            Dim pDoc As IXPlmDocument
            pDoc = MSave.RefGetAll(pInput)
            If pDoc Is Nothing OrElse pDoc.ParameterList Is Nothing Then
                log(2, "Error: Traverse SolidEdge")
            Else
                ' pOutput is ByRef, so a document created here when the caller passed Nothing
                ' reaches the caller. A warning is logged in that case.
                If pOutput Is Nothing Then
                    pOutput = New CXPlmDocument
                    pOutput.ParameterList = New CParameterList
                    log(3, "Warning: Output document was not set")
                End If

                ' Children is replaced, not appended to. Any children the caller put on pOutput
                ' are dropped, and exactly one document remains.
                pOutput.Children = New CXPlmDocumentCollection
                pOutput.Children.Add(pDoc)
                RefGetAll = True
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
            errorHandlerType = 0
        End Try

    End Function

    ''' <summary>
    ''' This command uses On Error GoTo instead of Try. The current errorHandlerType is saved,
    ''' UNHANDLED_ERROR is set for the MSave.RefSetPath call, and the old value is written back only
    ''' after that call succeeds. The early exit and the error label both leave UNHANDLED_ERROR in
    ''' place. There is no logStart/logEnd.
    ''' </summary>
    Public Function RefSetPath(ByVal pInput As IXPlmDocument, ByVal pOutput As IXPlmDocument) As Boolean

        RefSetPath = False
        ' Any run-time error from here on jumps to the label. The label calls the parameterless
        ' errorhandler, and the result stays False.
        On Error GoTo errorhandler
        Dim iOldState As Integer
        If initApplication() = False Then Exit Function
        iOldState = errorHandlerType
        errorHandlerType = PlmComConst.eErrorHandler.UNHANDLED_ERROR
        If MSave.RefSetPath(pInput, pOutput) = False Then Exit Function
        errorHandlerType = iOldState

        RefSetPath = True
        Exit Function

errorhandler:
        errorhandler()

    End Function


    ''' <summary>
    ''' Same structure as RefSetPath, with MSave.GetRefConfigInfo doing the work and the saved state
    ''' held in a Long. The old errorHandlerType is restored only on success.
    ''' </summary>
    Public Function GetRefConfigInfo(ByVal pInput As IXPlmDocument, ByVal pOutput As IXPlmDocument) As Boolean

        GetRefConfigInfo = False

        On Error GoTo errorhandler
        Dim iOldState As Long
        If initApplication() = False Then Exit Function
        iOldState = errorHandlerType
        errorHandlerType = PlmComConst.eErrorHandler.UNHANDLED_ERROR
        If MSave.GetRefConfigInfo(pInput, pOutput) = False Then Exit Function

        errorHandlerType = iOldState
        GetRefConfigInfo = True

        Exit Function

errorhandler:
        errorhandler()

    End Function


    ''' <summary>
    ''' Same shape as RefGetAll. MProperties.getConfigurations builds the result, which becomes the
    ''' single child of pOutput. No warning is logged when pOutput has to be created.
    ''' </summary>
    Public Function GetConfigurations(ByVal pInput As XPlmComDataTypes.IXPlmDocument, ByVal pOutput As XPlmComDataTypes.IXPlmDocument) As Boolean

        GetConfigurations = False
        Try
            errorHandlerType = PlmComConst.eErrorHandler.UNHANDLED_ERROR

            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            Dim pDoc As IXPlmDocument
            pDoc = MProperties.getConfigurations(pInput)
            If pDoc Is Nothing OrElse pDoc.ParameterList Is Nothing Then
                log(2, "Error getConfigurations SolidEdge")
            Else
                If pOutput Is Nothing Then
                    pOutput = New CXPlmDocument
                    pOutput.ParameterList = New CParameterList
                End If

                pOutput.Children = New CXPlmDocumentCollection
                pOutput.Children.Add(pDoc)
                GetConfigurations = True
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
            errorHandlerType = 0
        End Try

    End Function

    ''' <summary>
    ''' Needs ModelFullName in the input. The function connects for that file and reads its
    ''' attributes by file name through MProperties.getAttributes, then returns them as the single
    ''' child of pOutput. An empty name or a failed connect returns False with only a log entry.
    ''' </summary>
    Public Function AttribGet(ByVal pInput As XPlmComDataTypes.IXPlmDocument, ByVal pOutput As XPlmComDataTypes.IXPlmDocument) As Boolean

        AttribGet = False
        Try
            errorHandlerType = PlmComConst.eErrorHandler.UNHANDLED_ERROR

            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)
            Dim pDoc As IXPlmDocument


            Dim sFileName As String = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            If String.IsNullOrEmpty(sFileName) Then
                log(2, "Model FullName not set")
                Exit Function
            Else
                log(2, "ModelFullName: " + sFileName)
            End If

            If MUtilities.connect(sFileName) = False Then
                log(2, "Connect(" + sFileName + ") fails")
                Exit Function
            End If

            pDoc = MProperties.getAttributes(sFileName)
            If pDoc Is Nothing OrElse pDoc.ParameterList Is Nothing Then
                log(2, "Error SolidEdge getAttributes")
            Else
                If pOutput Is Nothing Then
                    pOutput = New CXPlmDocument
                    pOutput.ParameterList = New CParameterList
                End If

                pOutput.Children = New CXPlmDocumentCollection
                pOutput.Children.Add(pDoc)
                AttribGet = True
            End If


        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
            errorHandlerType = 0
        End Try

    End Function

    Public Function AttribSet(ByVal pInput As XPlmComDataTypes.IXPlmDocument, ByVal pOutput As XPlmComDataTypes.IXPlmDocument) As Boolean

        AttribSet = False
        Try
            ' While a state change is in progress, attribute writes are refused before
            ' initialisation and logging. The PDMP0125 text, formatted with two vbNewLine
            ' arguments, is both logged and left in g_sErrorMsg for the caller to show.
            If g_ContextIdentifier = g_ContextIdentifierEnum.changeStateContext Then
                log(2, String.Format(xplmApp.GetMessage("PDMP0125"), vbNewLine, vbNewLine))
                g_sErrorMsg = String.Format(xplmApp.GetMessage("PDMP0125"), vbNewLine, vbNewLine)
                Exit Function
            End If

            ' This is the same global as errorHandlerType elsewhere, written with its module name.
            ' It is reset to 0 in the Finally block.
            MGlobal.errorHandlerType = PlmComConst.eErrorHandler.UNHANDLED_ERROR
            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            Dim sFileName As String = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            If String.IsNullOrEmpty(sFileName) Then
                log(2, "Model FullName not set")
                Exit Function
            Else
                log(2, "ModelFullName: " + sFileName)
            End If

            If MUtilities.connect(sFileName) = False Then
                log(2, "Connect(" + sFileName + ") fails")
                Exit Function
            End If

            ' The whole StructureCollection of the input is passed to MProperties.setAttribute for
            ' the named file. A missing collection returns False.
            If pInput.ParameterList Is Nothing OrElse pInput.ParameterList.StructureCollection Is Nothing Then
                log(2, "pInput is nothing ")
                Exit Function
            End If

            If MProperties.setAttribute(sFileName, pInput.ParameterList.StructureCollection) = False Then
                log(2, "setAttribute failed: " + sFileName)
                Exit Function
            End If

            AttribSet = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
            MGlobal.errorHandlerType = 0
        End Try

    End Function


    ''' <summary>
    ''' Requires ModelFullName, a working connection for that file and the file on local disk. The
    ''' return value of GetPreviewBitmap2 is not kept, so True means only that the call did not
    ''' throw.
    ''' </summary>
    Public Function PreviewCreate(ByRef pInput As XPlmComDataTypes.IXPlmDocument, ByRef pOutput As XPlmComDataTypes.IXPlmDocument) As Boolean

        PreviewCreate = False
        Try
            errorHandlerType = PlmComConst.eErrorHandler.UNHANDLED_ERROR

            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            Dim sFileName As String = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            If String.IsNullOrEmpty(sFileName) Then
                log(2, "Model FullName not set")
                Exit Function
            Else
                log(2, "ModelFullName: " + sFileName)
            End If

            If MUtilities.connect(sFileName) = False Then
                log(2, "Connect(" + sFileName + ") fails")
                Exit Function
            End If

            If File.Exists(sFileName) = False Then
                log(2, "File does not exist: " + sFileName)
                Exit Function
            End If

            xplmSolidEdge.GetPreviewBitmap2(sFileName)

            PreviewCreate = True


        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
            errorHandlerType = 0
        End Try

    End Function

    ''' <summary>
    ''' Both lists go ByRef to MUtilities.getGenericPlmInterface, so any replacement of pOutput made
    ''' there reaches the caller. That call's result decides this command's result.
    ''' </summary>
    Public Function getGenericPlmInterface(ByRef pInput As XPlmComDataTypes.IParameterList, ByRef pOutput As XPlmComDataTypes.IParameterList) As Boolean

        getGenericPlmInterface = False
        Try

            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            If MUtilities.getGenericPlmInterface(pInput, pOutput) = False Then
                Exit Function
            End If

            getGenericPlmInterface = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function

    ''' <summary>
    ''' Converts every row of the EdmCmdDataCollection table to TargetFormat. Files that are not on
    ''' local disk are fetched into the local cache first. Solid Edge alerts are silenced for the
    ''' run, and afterwards only the documents opened during the conversion are closed.
    ''' </summary>
    Public Function convert(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean
        convert = False
        ' errorHandlerType is set before the Try and is not reset anywhere in this method.
        errorHandlerType = PlmComConst.eErrorHandler.UNHANDLED_ERROR
        Dim bDisplayAlerts As Boolean = False
        Dim bAlertsSaved As Boolean = False
        Dim sSourceFullname As String = String.Empty
        Dim sTargetFormat As String = String.Empty
        Try

            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            sTargetFormat = pInput.FieldCollection.getItemByName2("TargetFormat")
            Dim cmdDataTable As XPlmComDataTypes.ITable = pInput.getTable("EdmCmdDataCollection")
            ' Three preconditions each return False with a log entry: a target format, a present
            ' table and at least one row.
            If String.IsNullOrEmpty(sTargetFormat) Then
                log(1, "TargetFormat not set")
                Exit Function
            End If
            If cmdDataTable Is Nothing Then
                log(1, "EdmCmdDataCollection not set")
                Exit Function
            End If
            If cmdDataTable.FieldCollectionTable.Count = 0 Then
                log(1, "EdmCmdDataCollection empty")
                Exit Function
            End If

            ' The alert setting is saved before it is turned off. bAlertsSaved lets the Finally
            ' block restore it only after the save has happened. Without that flag, an exception
            ' before this point would write the default False into DisplayAlerts.
            bDisplayAlerts = xplmSolidEdge.DisplayAlerts
            bAlertsSaved = True
            xplmSolidEdge.DisplayAlerts = False
            Dim openedFiles As IFieldCollection
            ' This snapshot lists the documents already open. It is compared at the end so that
            ' only documents opened by the conversion are closed.
            openedFiles = xplmSolidEdge.GetOpenDocuments2
            For Each fieldCollection As IFieldCollection In cmdDataTable.FieldCollectionTable
                log(9, "Field: ", fieldCollection, False)
                sSourceFullname = fieldCollection.getItemByName2("ModelFullName")

                log(5, "Convert (" + sSourceFullname + ") to " + sTargetFormat)

                ' The connect result is ignored, so a row is still fetched and converted after a
                ' failed connect.
                MUtilities.connect(sSourceFullname)
                Dim pDocumentCollection As CXPlmDocumentCollection = New CXPlmDocumentCollection
                ' A file not on disk gets a getFileInLocalCache request, built from the
                ' transactionFile template and the row's fields. The collection therefore holds at
                ' most one document per row.
                If File.Exists(sSourceFullname) = False Then
                    Dim pDocument As CXPlmDocument = New CXPlmDocument
                    pDocument.ParameterList = New CParameterList
                    pDocument.ParameterList.FieldCollection.Update(fieldCollection)
                    Dim pDocumentOut As CXPlmDocument = New CXPlmDocument
                    pDocumentOut.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "getFileInLocalCache", pDocument)
                    pDocumentCollection.Add(pDocumentOut)
                End If

                If (pDocumentCollection.Count > 0) Then
                    Dim pParameterList As IParameterList
                    ' The batch request getFilesInLocalCache is loaded from the same template. Its
                    ' ShowDlg field is set to "false", and it is sent through pdmpConnector with
                    ' the row's request as its children.
                    pParameterList = pUtilities.GetXmlParameterList(transactionFile, "getFilesInLocalCache", Nothing)
                    pParameterList.FieldCollection.getItemByName("ShowDlg").Value = "false"
                    Dim pDocIn As CXPlmDocument = New CXPlmDocument
                    pDocIn.ParameterList = pParameterList
                    pDocIn.Children = pDocumentCollection
                    pdmpConnector.InvokeMethod(pDocIn)
                End If

                ' The result is overwritten on every row, so the last row alone decides it. For
                ' example, rows that fail, fail and then succeed give True, while rows that
                ' succeed, succeed and then fail give False.
                convert = MConvert.convert(sSourceFullname, sTargetFormat)

            Next

            ' Close all
            If openedFiles Is Nothing Then
                ' Without a snapshot, every document is closed, including any that were open
                ' before the conversion.
                xplmSolidEdge.CloseAllDocuments()
            Else
                Dim documents As IFieldCollection
                documents = xplmSolidEdge.GetOpenDocuments2
                ' Documents are matched by field name. Any name missing from the snapshot belongs
                ' to a document opened during the loop, and Close2 is called on it with False as
                ' its second argument.
                For Each field As IField In documents
                    If openedFiles.getItemByName(field.Name) Is Nothing Then
                        xplmSolidEdge.Close2(field.Value, False)
                    End If
                Next
                documents = Nothing
                openedFiles = Nothing
            End If
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
            ' This restores the user's alert setting whether the loop finished normally or an
            ' exception was caught.
            If bAlertsSaved Then xplmSolidEdge.DisplayAlerts = bDisplayAlerts
        End Try
    End Function


    ''' <summary>
    ''' An interactive helper that prompts for a file and a read-only flag, then sets that state
    ''' through SetReadOnlyState2. It calls neither initApplication nor logStart, and it reads the
    ''' active document directly.
    ''' </summary>
    Public Function SolidEdge_TestFnc(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean
        SolidEdge_TestFnc = False
        Try
            Dim pDoc As IXPlmDocument = xplmSolidEdge.GetActiveDocument2()
            Dim sAnswer As String = "E:\Projects\PDMP\17\Cyritra_SE_Vault\ForTestOnly\FifthPart.par"
            Dim sSEFilename As String = String.Empty
            Dim sReadOnlyState As String = "True"

            Dim sFullname As String = pDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            ' The active document's ModelFullName, when set, replaces the built-in default offered
            ' in the first prompt.
            If Not String.IsNullOrEmpty(sFullname) Then
                sAnswer = sFullname

            End If
            ' InputBox returns an empty string on Cancel, so cancelling either prompt ends the
            ' function with True and changes nothing.
            sSEFilename = InputBox("Enter SE Filename ", "SOLIDWORKS PDM - CAD connector", sAnswer)
            If Not String.IsNullOrEmpty(sSEFilename) Then
                sAnswer = sSEFilename
            Else
                SolidEdge_TestFnc = True
                Exit Function
            End If

            sSEFilename = InputBox("Enter Read-Only State =", "SOLIDWORKS PDM - CAD connector", sReadOnlyState)
            If Not String.IsNullOrEmpty(sSEFilename) Then
                sReadOnlyState = sSEFilename
            Else
                SolidEdge_TestFnc = True
                Exit Function
            End If
            Dim bState As Boolean = True
            ' Boolean.TryParse accepts "True" or "False" in any case. Any other text sets bState
            ' to False; for example "yes" gives False and " true " gives True.
            Boolean.TryParse(sReadOnlyState, bState)

            MUtilities.connect(sAnswer)
            ' A lock is only reported in a message box, and SetReadOnlyState2 is called afterwards
            ' whether the file is locked or not.
            Dim locked As Boolean = isLocked(sAnswer)

            If locked Then
                MsgBox("File: " + sAnswer + " is locked", MsgBoxStyle.Critical)
            End If

            xplmSolidEdge.SetReadOnlyState2(sAnswer, bState)
            MsgBox("SetReadOnlyState2(" + sReadOnlyState + ")", MsgBoxStyle.Information)
            SolidEdge_TestFnc = True
        Catch ex As Exception
            errorhandler(ex)

        End Try


    End Function


    ''' <summary>
    ''' No initApplication runs before shutdown. The result is whatever releaseApplication returns.
    ''' </summary>
    Public Function SolidEdge_Exit(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        SolidEdge_Exit = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            SolidEdge_Exit = releaseApplication()

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function


    ''' <summary>
    ''' The event name is read from the EventName field inside the Events structure. Without that
    ''' field, MEvent is not called and the result is False.
    ''' </summary>
    Public Function handleEvent(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        handleEvent = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            Dim sEventName As String
            Dim pEventNameField As IField = pInput.getFieldFromStructureCollection("EventName", "Events")

            log(2, "eventField ")
            If Not pEventNameField Is Nothing Then
                sEventName = pEventNameField.StringValue
                log(2, "eventField " + sEventName)
                handleEvent = MEvent.HandleEvent(sEventName, pInput, pOutput)
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function


    ''' <summary>
    ''' Every SolidEdgeEvent_ function in this class skips initApplication and passes its own name
    ''' as the event name to MEvent.HandleEvent. That call does the work and decides the result.
    ''' </summary>
    Public Function SolidEdgeEvent_StartNotify(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        SolidEdgeEvent_StartNotify = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            SolidEdgeEvent_StartNotify = MEvent.HandleEvent("SolidEdgeEvent_StartNotify", pInput, pOutput)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function


    Public Function SolidEdgeEvent_ExitNotify(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        SolidEdgeEvent_ExitNotify = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            SolidEdgeEvent_ExitNotify = MEvent.HandleEvent("SolidEdgeEvent_ExitNotify", pInput, pOutput)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function

    Function SolidEdgeEvent_BeforeQuit(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        SolidEdgeEvent_BeforeQuit = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            SolidEdgeEvent_BeforeQuit = MEvent.HandleEvent("SolidEdgeEvent_BeforeQuit", pInput, pOutput)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function

    Function SolidEdgeEvent_AfterActiveDocumentChange(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        SolidEdgeEvent_AfterActiveDocumentChange = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            SolidEdgeEvent_AfterActiveDocumentChange = MEvent.HandleEvent("SolidEdgeEvent_AfterActiveDocumentChange", pInput, pOutput)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function

    ''' <summary>
    ''' Offers a check-out when a document from the vault is opened or activated. The user's answer
    ''' does not change the result: True is returned once the vault and connect checks pass and
    ''' ModelDoc is set.
    ''' </summary>
    Public Function ActiveDocumentCheckOut(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean
        ActiveDocumentCheckOut = False
        ' During an internal reload the function returns True at once, before initialisation or
        ' logging, so no prompt appears.
        If g_internalReload = True Then
            ActiveDocumentCheckOut = True
            Exit Function
        End If

        Dim sFullname As String = String.Empty

        Try
            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            If pInput Is Nothing OrElse pInput.FieldCollection Is Nothing Then
                log(1, "Input is nothing? ")
                Exit Function
            End If

            ' ModelDoc carries the raw Solid Edge document. If its value is Nothing, nothing is
            ' checked and the result stays False.
            Dim oDoc As Object = pInput.FieldCollection.getItemByName("ModelDoc").Value
            If Not oDoc Is Nothing Then

                ' Get FullName
                sFullname = xplmSolidEdge.GetFullName(oDoc)
                log(1, "FullName: " + sFullname)
                ' Documents outside the vault are only logged, and the result stays False.
                If modelInVault(sFullname) = False Then
                    log(2, "Open of (" + sFullname + ") from outside SW PDM")
                    Exit Function
                End If

                If MUtilities.connect(sFullname) = False Then
                    log(2, "Connect(" + sFullname + ") fails")
                    Exit Function
                End If

                ' CheckOut if required
                Dim pDoc As IXPlmDocument = xplmSolidEdge.GetDocument(oDoc)

                ' The Yes/No prompt appears only when MAccess.isCheckedOut reports False. The
                ' result of MAccess.checkout is not used, so a failed check-out still returns
                ' True.
                If MAccess.isCheckedOut(pDoc) = False Then
                    If MessageBox.Show(sFullname + " is not checked out. Would you like to check it out?", "SOLIDWORKS PDM - CAD connector", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
                        MAccess.checkout(pDoc)
                    End If
                End If
                ActiveDocumentCheckOut = True
            End If


        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function

    ''' <summary>
    ''' Caches the edge bar page list and refreshes the data tree for the document passed as
    ''' ModelDoc. The result is True only when ModelDoc is set.
    ''' </summary>
    Public Function ActiveDocumentUpdateProperties(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        ActiveDocumentUpdateProperties = False
        Try
            Dim sFullname As String = String.Empty

            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            ' The page list is captured only while g_EdgeBarPageIdentifier is empty. Later calls
            ' keep the first value even if their input lists different pages.
            If IsNothing(g_EdgeBarPageIdentifier) Then
                If Not pInput.getStructure("EdgeBarPageIdentifier") Is Nothing Then
                    g_EdgeBarPageIdentifier = pInput.getStructure("EdgeBarPageIdentifier").FieldCollection
                End If
            End If

            If pInput Is Nothing OrElse pInput.FieldCollection Is Nothing Then
                log(1, "Input is nothing? ")
                Exit Function
            End If

            ' The tree view is built from the document in the input, not from the one
            ' GetActiveDocument reports.
            Dim oDoc As Object = pInput.FieldCollection.getItemByName("ModelDoc").Value
            If Not oDoc Is Nothing Then
                setDataTreeListView(oDoc)
                ActiveDocumentUpdateProperties = True
            Else
                log(1, "ModelDoc not set ")
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function

    Function SolidEdgeEvent_OnFileSaveAsUI(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        SolidEdgeEvent_OnFileSaveAsUI = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            SolidEdgeEvent_OnFileSaveAsUI = MEvent.HandleEvent("SolidEdgeEvent_OnFileSaveAsUI", pInput, pOutput)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function

    Function SolidEdgeEvent_OnFileOpenUI(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        SolidEdgeEvent_OnFileOpenUI = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            SolidEdgeEvent_OnFileOpenUI = MEvent.HandleEvent("SolidEdgeEvent_OnFileOpenUI", pInput, pOutput)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function

    ''' <summary>
    ''' Only logs the incoming and outgoing field collections, when present, and returns True unless
    ''' logging throws.
    ''' </summary>
    Public Function FileOpen(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        FileOpen = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            If Not pInput Is Nothing AndAlso pInput.FieldCollection Is Nothing = False Then
                log(1, "In: ", pInput.FieldCollection, False)
            End If
            If Not pOutput Is Nothing AndAlso pOutput.FieldCollection Is Nothing = False Then
                log(1, "Out: ", pOutput.FieldCollection, False)
            End If


            FileOpen = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function

    ''' <summary>
    ''' Same as FileOpen: it only logs both field collections and then returns True.
    ''' </summary>
    Public Function exProcToInProc(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        exProcToInProc = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            If Not pInput Is Nothing AndAlso pInput.FieldCollection Is Nothing = False Then
                log(1, "In: ", pInput.FieldCollection, False)
            End If
            If Not pOutput Is Nothing AndAlso pOutput.FieldCollection Is Nothing = False Then
                log(1, "Out: ", pOutput.FieldCollection, False)
            End If

            exProcToInProc = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function

    Function SolidEdgeEvent_OnFileNewUI(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        SolidEdgeEvent_OnFileNewUI = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            SolidEdgeEvent_OnFileNewUI = MEvent.HandleEvent("SolidEdgeEvent_OnFileNewUI", pInput, pOutput)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function

    Function SolidEdgeEvent_BeforeDocumentSave(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        SolidEdgeEvent_BeforeDocumentSave = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            SolidEdgeEvent_BeforeDocumentSave = MEvent.HandleEvent("SolidEdgeEvent_BeforeDocumentSave", pInput, pOutput)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function

    Function SolidEdgeEvent_AfterDocumentSave(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        SolidEdgeEvent_AfterDocumentSave = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            SolidEdgeEvent_AfterDocumentSave = MEvent.HandleEvent("SolidEdgeEvent_AfterDocumentSave", pInput, pOutput)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function

    Function SolidEdgeEvent_BeforeCommandRun(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        SolidEdgeEvent_BeforeCommandRun = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            SolidEdgeEvent_BeforeCommandRun = MEvent.HandleEvent("SolidEdgeEvent_BeforeCommandRun", pInput, pOutput)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function

    Function SolidEdgeEvent_AfterCommandRun(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        SolidEdgeEvent_AfterCommandRun = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            SolidEdgeEvent_AfterCommandRun = MEvent.HandleEvent("SolidEdgeEvent_AfterCommandRun", pInput, pOutput)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function

    ''' <summary>
    ''' A Sub, so no result reaches the caller, and there is no logStart/logEnd pair. The event name
    ''' here is a top-level field, unlike handleEvent, which reads it from the Events structure. An
    ''' empty name skips dispatch, and the value returned by MEvent.HandleEvent is discarded.
    ''' </summary>
    Public Sub SolidEdgeNETAddinEventHandler(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList)

        Try
            Dim sEventName As String = pInput.FieldCollection.getItemByName2("EventName")

            If sEventName.Length > 0 Then
                MEvent.HandleEvent(sEventName, pInput, pOutput)
            End If

        Catch ex As Exception
            errorhandler(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Forwards edge bar tree selection changes to MEvent under this function's own name, in the
    ''' same way as the SolidEdgeEvent_ wrappers.
    ''' </summary>
    Public Function SolidEdgeAddinEvent_EdgeBar_TreeListView_SelectionChanged(ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList) As Boolean

        SolidEdgeAddinEvent_EdgeBar_TreeListView_SelectionChanged = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)

            SolidEdgeAddinEvent_EdgeBar_TreeListView_SelectionChanged = MEvent.HandleEvent("SolidEdgeAddinEvent_EdgeBar_TreeListView_SelectionChanged", pInput, pOutput)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try

    End Function

#End Region


End Class
