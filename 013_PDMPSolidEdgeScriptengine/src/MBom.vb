' Builds CAD bill-of-material data for the active assembly, or for the children of the current
' selection, and hands it to pdmpConnector in a single call. createCADBOM collects the documents
' and prepares a head document from the "updateCADBOMs" transaction. For each open, unreserved
' document it traverses the model tree and has traverseSolidEdgeBOM turn that tree recursively
' into position documents labelled by getPosType. The global CheckoutAgain flag is cleared while
' this runs and restored afterwards.
Imports System.Reflection
Imports XPlmComDataTypes
Imports XPlmComDataTypes.XPlmCardinality, XPlmComDataTypes.XPlmDataType
Imports XPlmSolidEdgeConnector.SolidEdgeTraverseOptions
Imports XPlmComConnector.EXPlmScriptAction

Friend Module MBom
    ''' <summary>
    ''' Returns False when the active document is not in the vault, the connection fails or the head
    ''' transaction is missing. Returns True after processing even if no BOM was sent. Exceptions
    ''' are logged and rethrown.
    ''' </summary>
    Friend Function createCADBOM() As Boolean
        '*************************************************************************
        Dim checkoutAgainCleared As Boolean = False

        logStart(MethodBase.GetCurrentMethod, 2)
        Try
            Dim result As Boolean = False
            Dim documentCollection As XPlmComDataTypes.IXPlmDocumentCollection = Nothing
            Dim pActiveDocDispatch = xplmSolidEdge.GetActiveDocument
            log(3, "get doc collection")
            ' If this check fails, documentCollection stays Nothing and the method returns False
            ' without an error.
            If isDocumentInVault1(Nothing) Then
                If Not connect(Nothing) Then
                    createCADBOM = False
                    Exit Try
                End If
                ' The selection's children are used when present; otherwise only the active
                ' document is processed.
                Dim pDoc As XPlmComDataTypes.IXPlmDocument = getSelection(xplmSolidEdge.GetAddInObject("XPlmInventorAddin.CXPlmAddin"))
                If pDoc IsNot Nothing AndAlso
                    pDoc.Children IsNot Nothing AndAlso
                    pDoc.Children.Count > 0 Then
                    documentCollection = pDoc.Children
                Else
                    documentCollection = New CXPlmDocumentCollection
                    documentCollection.Add(xplmSolidEdge.GetActiveDocument2)
                End If
            End If
            If documentCollection IsNot Nothing Then
                log(3, "doc collection exists")
                Dim headDocument As XPlmComDataTypes.IXPlmDocument = New CXPlmDocument
                headDocument.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "updateCADBOMs", Nothing)
                If headDocument.ParameterList Is Nothing Then
                    createCADBOM = False
                    Exit Try
                End If
                headDocument.Children = New CXPlmDocumentCollection
                log(3, "HEADDOCUMENT", headDocument.ParameterList, True)

                ' The flag is cleared only if it was set, and the Finally block restores it even
                ' when an exception occurs, so a False flag stays False.
                If CheckoutAgain Then
                    checkoutAgainCleared = True
                    CheckoutAgain = False
                End If

                For Each document As XPlmComDataTypes.IXPlmDocument In documentCollection
                    ' A single reserved document aborts the whole run with an exception before
                    ' anything is sent, because the connector call comes after this loop.
                    If Not isReservedInCurrentVault(document) Then
                        Dim bomDocument As XPlmComDataTypes.IXPlmDocument
                        Dim traversedBomDocument As XPlmComDataTypes.IXPlmDocument
                        '***************************************************************************************************************
                        'select source components
                        Dim assyDispatch As Object = Nothing
                        Dim openDocs = xplmSolidEdge.GetOpenDocuments2
                        Dim asmName As String = document.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                        ' Only documents currently open in Solid Edge are found by full name; a
                        ' document that is not open is skipped without a message.
                        assyDispatch = getDispatchpointer(openDocs, asmName)
                        'select source components
                        '***************************************************************************************************************
                        If Not assyDispatch Is Nothing Then

                            Dim traverseOptions As XPlmSolidEdgeConnector.ISolidEdgeTraverseOptions = New XPlmSolidEdgeConnector.SolidEdgeTraverseOptions
                            log(3, String.Format("traverse BOM"))
                            With traverseOptions
                                .Components = False
                                .Level = -1
                                .Properties = True
                                .ShowProgressControl = True
                            End With

                            traversedBomDocument = xplmSolidEdge.TraverseModel(assyDispatch, traverseOptions)

                            bomDocument = New XPlmComDataTypes.CXPlmDocument
                            log(3, String.Format("prepare data"))
                            traverseSolidEdgeBOM(traversedBomDocument, bomDocument)
                            headDocument.Children.Add(bomDocument)
                            log(3, String.Format("child for bom creation added"))
                        End If
                    Else
                        log(3, "parent document is checked out")
                        Throw New Exception("parent document is checked out")
                    End If
                Next


                ' The connector gets all BOMs in one call. If no document produced a BOM, no call
                ' is made but the result is still True.
                If headDocument.Children IsNot Nothing AndAlso headDocument.Children.Count > 0 Then
                    log(3, "create CAD BOM")
                    pdmpConnector.InvokeMethod(headDocument)
                    log(3, "CAD BOM created")
                End If

                result = True
            End If

            createCADBOM = result
        Catch ex As Exception
            log(2, ex)
            Throw
        Finally
            If checkoutAgainCleared Then
                CheckoutAgain = True
            End If
            logEnd(2)
        End Try
    End Function
    ''' <summary>
    ''' Recursively copies a traversal tree into pTargetDoc. Each node gets a parameter list from
    ''' "updateCADBOMPosition" with the node as its source, plus a "Component Type" field. Children
    ''' are visited depth first, and each new position is added before its subtree is built, so
    ''' position order follows the first occurrence in the tree. Any exception, including an
    ''' unsupported type, aborts the whole BOM.
    ''' </summary>
    Private Sub traverseSolidEdgeBOM(pDoc As XPlmComDataTypes.IXPlmDocument, pTargetDoc As XPlmComDataTypes.IXPlmDocument)
        Try
            If Not pDoc Is Nothing Then
                Dim strDefType As String = pDoc.ParameterList.FieldCollection.getItemByName2("ModelType")
                ' The type matched below is the extension of ModelName, e.g. "plate.psm" gives
                ' "psm".
                strDefType = pUtilities.GetExtension(pDoc.ParameterList.FieldCollection.getItemByName2("ModelName"))
                Dim tranFunction As String = "updateCADBOMPosition"
                Dim pParamList As XPlmComDataTypes.IParameterList
                Dim PosType As String = getPosType(strDefType)
                Select Case strDefType
                    Case "1", "par", "PAR"
                        pParamList = pUtilities.GetXmlParameterList(transactionFile, tranFunction, pDoc)
                    Case "2", "dft", "DFT"
                        pParamList = pUtilities.GetXmlParameterList(transactionFile, tranFunction, pDoc)
                    Case "3", "asm", "ASM"
                        pParamList = pUtilities.GetXmlParameterList(transactionFile, tranFunction, pDoc)
                    Case "4", "psm", "PSM"
                        pParamList = pUtilities.GetXmlParameterList(transactionFile, tranFunction, pDoc)
                    Case "6", "pwd", "PWD"
                        pParamList = pUtilities.GetXmlParameterList(transactionFile, tranFunction, pDoc)
                    ' A node without an extension is accepted only at ModelLevel "1"; any other
                    ' level throws.
                    Case ""
                        If pDoc.ParameterList.FieldCollection.getItemByName2("ModelLevel") = "1" Then
                            pParamList = pUtilities.GetXmlParameterList(transactionFile, tranFunction, pDoc)
                        Else
                            Throw New Exception($"component defintion type '{strDefType}' is not supported")
                        End If
                    Case Else
                        Throw New Exception($"component defintion type '{strDefType}' is not supported")
                End Select

                ' An existing "Component Type" value is overwritten; otherwise the field is added.
                If pParamList.FieldCollection.getItemByName("Component Type") Is Nothing Then
                    pParamList.FieldCollection.AddField("Component Type", PosType)
                Else
                    pParamList.FieldCollection.getItemByName("Component Type").Value = PosType
                End If
                If pTargetDoc Is Nothing Then
                    pTargetDoc = New XPlmComDataTypes.CXPlmDocument
                End If
                pTargetDoc.ParameterList = pParamList
                If Not pDoc.Children Is Nothing AndAlso pDoc.Children.Count > 0 Then
                    If pTargetDoc.Children Is Nothing Then
                        pTargetDoc.Children = New XPlmComDataTypes.CXPlmDocumentCollection()
                    End If
                    ' Duplicates are removed per parent by lower-cased ModelName. For children
                    ' bolt.par, Bolt.PAR and nut.par, two positions are made, and the second bolt
                    ' is skipped together with its subtree.
                    Dim HashChildrenNames As New Hashtable()
                    For Each child As XPlmComDataTypes.IXPlmDocument In pDoc.Children
                        Dim strChildName As String = child.ParameterList.FieldCollection.getItemByName2("ModelName").ToLower
                        If Not HashChildrenNames.ContainsKey(strChildName) Then
                            HashChildrenNames.Add(strChildName, strChildName)
                            Dim newPosition As XPlmComDataTypes.IXPlmDocument = New XPlmComDataTypes.CXPlmDocument
                            If pTargetDoc.Children Is Nothing Then
                                pTargetDoc.Children = New XPlmComDataTypes.CXPlmDocumentCollection()
                            End If
                            pTargetDoc.Children.Add(newPosition)
                            traverseSolidEdgeBOM(child, newPosition)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Maps a definition type to a position label, e.g. "psm" gives "SheetMetal" and "ASM" or "2"
    ''' gives "Assembly". Unlisted values, including "dft", give an empty string.
    ''' </summary>
    Private Function getPosType(strCompDefinitionType As String) As String
        Dim retType As String
        Try
            Select Case strCompDefinitionType
                Case "2", "asm", "ASM"
                    retType = "Assembly"
                Case "1", "par", "PAR"
                    retType = "Part"
                Case "4", "psm", "PSM"
                    retType = "SheetMetal"
                Case "6", "pwd", "PWD"
                    retType = "Weldment"
                Case Else
                    retType = ""
            End Select
            getPosType = retType
        Catch ex As Exception
            Throw
        End Try
    End Function

End Module
