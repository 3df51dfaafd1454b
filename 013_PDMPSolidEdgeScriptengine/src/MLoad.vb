' Opens and reloads models in Solid Edge for the PDM connector. reload takes the first document of
' a collection and hands it to doReload. doReload reopens that document read-only through
' reload3DModel and loadIntoSolidEdge, unless an undo-checkout result exists that does not list
' it; in that case it recurses into the document's children. loadIntoSolidEdge wraps Open2 and
' shows a message when the open fails. postProcessAfterLoad makes the vault connection match the
' directory a model was loaded from.
Imports XPlmComConnector
Imports XPlmComDataTypes
Imports System.IO

Module MLoad

    Public Function postProcessAfterLoad(ByVal pInput As XPlmComDataTypes.CParameterList) As Boolean
        postProcessAfterLoad = Nothing 'Default return value

        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 2)

            ' Slashes are turned into backslashes so the path can be matched against
            ' LocalVaultDir. The match ignores case because both strings are upper-cased.
            Dim modelFullName As String = pInput.FieldCollection.getItemByName2("OptionLoadDir").Replace("/", "\")

            ' With no vault directory known, a failed connect returns False. Otherwise the vault
            ' is switched only when the path does not contain the current vault directory. For
            ' example, C:\VaultA against C:\VaultB\x.par triggers disconnect and then connect.
            If String.IsNullOrEmpty(LocalVaultDir) Then
                If Not connect(modelFullName) Then
                    postProcessAfterLoad = False
                    Exit Function
                End If
            Else
                If Not modelFullName.ToUpper.Contains(LocalVaultDir.ToUpper) Then
                    disconnect()
                    connect(modelFullName)
                End If
            End If

            Dim pField As XPlmComDataTypes.IField = pInput.FieldCollection.getItemByName("ModelSelItemDispatch")

            If Not pField Is Nothing Then
                Dim lModelSelItemDispatch As Object = pField.Value
            End If


        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(2)
        End Try
    End Function

    ''' <summary>
    ''' Opens in SimpleLoad mode, so the model opens writable. baseDirectory and postAction do not
    ''' change the call.
    ''' </summary>
    Private Sub load3DModel(ByVal aModelFullName As String, ByVal baseDirectory As String, ByVal postAction As LoadPostAction)
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 3)
        loadIntoSolidEdge(aModelFullName, LoadMode.SimpleLoad)

        logEnd(3)
    End Sub

    ''' <summary>
    ''' Only docColl.Item(1) is processed, so docColl must hold at least one document. The result is
    ''' True once doReload returns, whatever it did.
    ''' </summary>
    Public Function reload(ByVal docColl As XPlmComDataTypes.IXPlmDocumentCollection, ByVal baseDirectory As String, Optional ByVal undoCheckoutResult As XPlmComDataTypes.IXPlmDocument = Nothing) As Boolean
        reload = Nothing 'Default return value

        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 3)

        Dim lDoc As XPlmComDataTypes.IXPlmDocument
        lDoc = docColl.Item(1)

        Dim modelType As String = lDoc.ParameterList.FieldCollection.getItemByName2("ModelType")


        ' With undoCheckoutResult left as Nothing, doReload reloads this document unconditionally
        ' and does not descend into children.
        doReload(undoCheckoutResult, lDoc, baseDirectory)

        reload = True
        logEnd(3)
    End Function


    Private Function doReload(ByVal undoCheckoutResult As XPlmComDataTypes.IXPlmDocument, ByVal doc As XPlmComDataTypes.IXPlmDocument, ByVal baseDirectory As String) As Boolean
        doReload = Nothing 'Default return value

        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 4)
        Dim undoCheckoutPerformed As Boolean = MLoad.undoCheckOutPerformed(doc, undoCheckoutResult)
        ' Reloads this document when there is no undo-checkout result or when that result lists
        ' this file.
        If undoCheckoutResult Is Nothing OrElse undoCheckoutPerformed Then
            Dim reloadPerformed As Boolean = reload3DModel(doc)

            If reloadPerformed Then
                Dim parcelPath As String = doc.ParameterList.FieldCollection.getItemByName2("ParcelPath")
            End If
        End If
        ' When an undo-checkout result exists but does not list this file, each child is checked
        ' the same way. The recursion goes down until a listed document or a document without
        ' children is reached.
        If Not (undoCheckoutResult Is Nothing) AndAlso Not undoCheckoutPerformed AndAlso Not (doc.Children Is Nothing) Then
            For Each child As XPlmComDataTypes.IXPlmDocument In doc.Children
                doReload(undoCheckoutResult, child, baseDirectory)
            Next
        End If
        logEnd(4)
    End Function

    Public Function reload3DModel(ByVal doc As XPlmComDataTypes.IXPlmDocument) As Boolean
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 5)

        reload3DModel = Nothing 'Default return value
        ' Opened in Reload mode and therefore read-only. The result is True only when Solid Edge
        ' returned a document object.
        Dim parcelPath As String = doc.ParameterList.FieldCollection.getItemByName2("ParcelPath")
        Dim pOpenDocObj As Object = loadIntoSolidEdge(doc.ParameterList.FieldCollection.getItemByName2("ModelFullName"), LoadMode.Reload, parcelPath)
        If Not pOpenDocObj Is Nothing Then
            reload3DModel = True
        End If

        logEnd(5)

    End Function

    ''' <summary>
    ''' True when the first child of pOutput has a Euflf_GetUndoLocked table with a ModelFullName
    ''' equal to doc's path under stringEqualsIgnoreCase. An empty path on either side never
    ''' matches, and a null or childless pOutput gives False.
    ''' </summary>
    Public Function undoCheckOutPerformed(ByVal doc As XPlmComDataTypes.IXPlmDocument, ByVal pOutput As XPlmComDataTypes.IXPlmDocument) As Boolean
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)
        undoCheckOutPerformed = Nothing 'Default return value
        undoCheckOutPerformed = False

        If Not pOutput Is Nothing AndAlso Not pOutput.Children Is Nothing AndAlso Not pOutput.Children.Item(1) Is Nothing AndAlso Not pOutput.Children.Item(1).ParameterList Is Nothing Then
            Dim pTable As XPlmComDataTypes.ITable
            pTable = pOutput.Children.Item(1).ParameterList.getTable("Euflf_GetUndoLocked")
            If Not pTable Is Nothing AndAlso Not pTable.FieldCollectionTable Is Nothing Then
                Dim modelFullName As String = doc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                For Each FieldCollection As XPlmComDataTypes.IFieldCollection In pTable.FieldCollectionTable
                    Dim localModelFullName As String = FieldCollection.getItemByName2("ModelFullName")
                    If Not String.IsNullOrEmpty(localModelFullName) AndAlso Not String.IsNullOrEmpty(modelFullName) AndAlso stringEqualsIgnoreCase(modelFullName, localModelFullName) Then
                        undoCheckOutPerformed = True
                    End If
                Next
            End If
        End If

        log(10, "undoCheckOutPerformed returns " & undoCheckOutPerformed.ToString)
        logEnd(10)
    End Function

    Public Function loadIntoSolidEdge(ByVal aModelFullName As String, ByVal aLoadMode As LoadMode, Optional ByVal topParcelPath As String = Nothing) As Object
        ' Note: for SolidEdge the API document object corresponds to an UI document object (1:1)

        loadIntoSolidEdge = Nothing 'Default return value
        Try


            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 7)
            ' A Nothing path skips the open and returns Nothing without showing a message.
            If Not aModelFullName Is Nothing Then

                Dim openAsReadOnly As Boolean
                ' The read-only flag follows the load mode and is passed straight to Open2.
                If aLoadMode = LoadMode.Reload Then
                    openAsReadOnly = True
                Else
                    openAsReadOnly = False
                End If

                Dim lpStopWatch As System.Diagnostics.Stopwatch
                If doPerformanceMeasurement Then
                    lpStopWatch = System.Diagnostics.Stopwatch.StartNew
                End If
                log(8, "SD: calling Open2 for " & aModelFullName & ", load mode = " & openAsReadOnly.ToString)
                Dim pOpenDocObj As Object = xplmSolidEdge.Open2(aModelFullName, openAsReadOnly)

                ' A failed open shows an informational message and returns Nothing, which
                ' reload3DModel turns into a False result.
                If pOpenDocObj Is Nothing Then

                    messageboxhandler(xplmApp.GetMessage("PDMP0083"), xplmApp.GetMessage("R0020"), vbInformation)
                    loadIntoSolidEdge = Nothing
                    Exit Function

                End If

                If aLoadMode = LoadMode.Reload Then
                    If doPerformanceMeasurement Then
                        lpStopWatch = System.Diagnostics.Stopwatch.StartNew
                    End If
                    log(8, "SD: calling GetName")
                End If

                loadIntoSolidEdge = pOpenDocObj

            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(7)
        End Try
    End Function

    ''' <summary>
    ''' Setting Normal replaces the whole attribute set, so Hidden or Archive flags are dropped
    ''' along with ReadOnly. The file is touched only when it is currently read-only.
    ''' </summary>
    Private Sub makeFileWritable(ByVal modelFullName As String)
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 10)
        Try
            Dim attributes As FileAttributes = File.GetAttributes(modelFullName)
            If (attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                File.SetAttributes(modelFullName, FileAttributes.Normal)
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(10)
        End Try
    End Sub

    ''' <summary>
    ''' Setting ReadOnly alone replaces any other attributes the file had. The file is touched only
    ''' when it is not already read-only.
    ''' </summary>
    Private Sub makeFileReadonly(ByVal modelFullName As String)
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 10)
        Try
            Dim attributes As FileAttributes = File.GetAttributes(modelFullName)
            If (attributes And FileAttributes.ReadOnly) <> FileAttributes.ReadOnly Then
                File.SetAttributes(modelFullName, FileAttributes.ReadOnly)
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(10)
        End Try
    End Sub

    Private Function postProcess(ByVal docColl As XPlmComDataTypes.IXPlmDocumentCollection, ByVal aLoadMode As LoadMode) As Boolean
        postProcess = Nothing ' set default return value

        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 5)

            ' Their return values are ignored, so True only means neither call threw.
            getFileDetailsBulk(docColl)
            getLocalVersions(docColl)

            postProcess = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(5)
        End Try
    End Function

End Module
