' Connects a CAD script engine to a vault connector and provides the shared helpers around that
' connection. initApplication must run first: it creates the connector, class factory, utilities
' and xplmSolidEdge objects in MGlobal, and releaseApplication drops them again. connect and
' disconnect build requests from aliases in transactionFile and send them through
' pdmpConnectorInvoke, which sets g_ContextIdentifier only for the length of the call. connect
' stores the vault name, vault path and user in MGlobal, and the session names derived from them
' are what isReservedInCurrentVault compares lock owners against. Other routines walk
' IXPlmDocument trees to flag recursion, drop assembly-driven geometry children and re-traverse
' documents by their FOP flag. The log wrappers pass messages to comLog only when it exists and is
' enabled.
Imports System.Runtime.InteropServices
Imports PDMPSolidEdgeScriptengine.MGlobal
Imports XPlmComConnector
Imports XPlmComDataTypes
Imports XPlmComService
Imports XPlmSolidEdgeConnector

Module MUtilities
#Region "API functions for Edge Show search UI"
    ''' <summary>
    ''' Win32 imports used by ShowPDMPSearchUI. Window handles are passed as Integer, so callers
    ''' convert IntPtr handles with ToInt32 first. Because these are Declare statements,
    ''' Err.LastDllError holds the Win32 error code after a call fails.
    ''' </summary>
    Private Declare Function ShowWindow Lib "user32" (ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Integer
    Private Declare Function SetForegroundWindow Lib "user32" (ByVal handle As IntPtr) As Integer
    Public Declare Function IsIconic Lib "user32" (ByVal hwnd As Integer) As Boolean
    Private Declare Function AllowSetForegroundWindow Lib "user32" (ByVal dwProcessId As Long) As Long

#End Region

#Region "Private and Constant"
    ''' <summary>
    ''' Holds the vault-views reply fetched by the first isDocumentInVault2 call that gets an
    ''' answer, and every later call reuses it. Neither disconnect nor releaseApplication clears it.
    ''' </summary>
    Private m_pViews As IXPlmDocument
#End Region

#Region "Error handlers"
    ''' <summary>
    ''' The action depends on MGlobal.errorHandlerType. With 0 it shows a message box. With
    ''' UNHANDLED_ERROR it stores the text in MGlobal.errorMessage so the caller can collect it. Any
    ''' other value only logs. The text is logged at level 1 in every case.
    ''' </summary>
    Sub messageboxhandler(ByVal errorText As String, Optional ByVal title As String = "SOLIDWORKS PDM - CAD connector", Optional ByVal type As MsgBoxStyle = MsgBoxStyle.Information)
        '0: messagebox, 1: msgMessage
        If MGlobal.errorHandlerType = 0 Then
            MsgBox(errorText, type, title)
        End If
        If MGlobal.errorHandlerType = PlmComConst.eErrorHandler.UNHANDLED_ERROR Then
            MGlobal.errorMessage = errorText
        End If
        log(1, "Message: Title = " & title & ", Text = " & errorText)
    End Sub

    ''' <summary>
    ''' Handler for the VB Err object. It does nothing when Err.Number is 0. Otherwise it logs the
    ''' description, reports it through messageboxhandler, and clears Err so that a later call does
    ''' not report the same error again.
    ''' </summary>
    Sub errorhandler()
        If Err.Number = 0 Then Return
        Dim strmsg As String = Err.Description
        log(1, "Error Description = " & strmsg)
        messageboxhandler(strmsg, "Exception message", MsgBoxStyle.Information)
        Err.Clear()
    End Sub

    ''' <summary>
    ''' The exception overload is still gated on Err.Number; inside a VB Catch block that value
    ''' reflects the caught exception. It writes the full ex.ToString, including the stack trace, to
    ''' the log, but shows only ex.Message to the user.
    ''' </summary>
    Sub errorhandler(ByVal ex As Exception)
        If Err.Number = 0 Then Return
        log(1, ex)
        messageboxhandler(ex.Message, "Exception message", MsgBoxStyle.Information)
        Err.Clear()
    End Sub
#End Region

#Region "Initialization"
    ''' <summary>
    ''' m_init makes initApplication run once; m_connected records a successful connect transaction.
    ''' releaseApplication resets both, and disconnect resets m_connected.
    ''' </summary>
    Dim m_init As Boolean = False
    Dim m_connected As Boolean = False

    ''' <summary>
    ''' Can be called repeatedly. After the first success it only clears g_sErrorMsg and returns
    ''' True. If an exception occurs, m_init stays False and the result is False, so the next call
    ''' rebuilds every object from scratch.
    ''' </summary>
    Friend Function initApplication() As Boolean
        Dim result As Boolean = False
        MGlobal.g_sErrorMsg = String.Empty
        Try
            If Not m_init Then
                pdmpConnector = New PDMPConnector.CPDMPConnector

                ' Logging must be set up before logStart, because the log wrappers do nothing
                ' while comLog is Nothing or disabled.
                initLogging()
                logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
                ' The last write time of the executing assembly file is logged as the build time.
                Dim compileDate As Date = System.IO.File.GetLastWriteTime(System.Reflection.Assembly.GetExecutingAssembly().Location)
                log(1,
                    "Compile Time: " & compileDate.ToString)

                ' xplmApp has to exist before getErrorHandlerType runs, because that function
                ' reads the PDMPErrorSilent property from xplmApp.
                factory = New CXPlmClassFactoryClass
                xplmApp = factory.Create

                pUtilities = New CXPlmUtilitiesClass

                ' If the property is missing or not numeric, the value falls back to 0, and
                ' messageboxhandler then shows message boxes.
                errorHandlerType = getErrorHandlerType()

                xplmSolidEdge = New CSolidEdgeClass()

                m_init = True
                logEnd(1)
            End If
            result = True
        Catch ex As Exception
            errorhandler(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Releases the MGlobal objects and destroys the class factory before dropping its reference.
    ''' It returns True even when nothing had been initialized. comLog is not released, so logging
    ''' keeps working after this call.
    ''' </summary>
    Function releaseApplication() As Boolean
        Dim result As Boolean = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)
            If m_init Then
                'Release app
                xplmSolidEdge = Nothing
                pdmpConnector = Nothing
                pUtilities = Nothing
                xplmApp = Nothing

                ' xplmGlobalService is released as well. setErrorMessageToGlobalSource recreates
                ' it on demand, so messages that were stored in memory are lost here.
                xplmGlobalService = Nothing

                If factory IsNot Nothing Then
                    factory.Destroy()
                    factory = Nothing
                End If
                ' The vault and session fields in MGlobal are left as they are. After
                ' re-initialising, the next connect still runs the full transaction, because
                ' m_connected is now False.
                m_init = False
                m_connected = False
            End If

            result = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try
        Return result
    End Function
#End Region

#Region "PDM(P) Connector"
    ''' <summary>
    ''' Sends pInput through pdmpConnector.InvokeMethod with g_ContextIdentifier temporarily set to
    ''' contextIdentifier. The previous context is restored in Finally, even after an exception, so
    ''' an enclosing call keeps its own context. On an exception it returns Nothing after
    ''' errorhandler has reported it.
    ''' </summary>
    Friend Function pdmpConnectorInvoke(ByVal pInput As IXPlmDocument, ByVal contextIdentifier As MGlobal.g_ContextIdentifierEnum) As IXPlmDocument
        Dim result As IXPlmDocument = Nothing
        Dim contextSave As g_ContextIdentifierEnum = MGlobal.g_ContextIdentifier
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 5)
            log(5, "Calling PDMP Connector")
            MGlobal.g_ContextIdentifier = contextIdentifier
            Dim flatDoc As IXPlmDocument = pdmpConnector.InvokeMethod(pInput)

            ' The reply is logged only when logging is enabled. The top parameter list is written
            ' at level 9 and each child's list at level 5.
            If comLog?.Enabled Then
                log(5, "Result of PDMP Connector: ")
                If flatDoc IsNot Nothing AndAlso flatDoc.ParameterList IsNot Nothing Then
                    log(9, flatDoc.ParameterList)
                Else
                    log(9, "Output(ParameterList) is nothing")
                End If
                If flatDoc IsNot Nothing AndAlso flatDoc.Children IsNot Nothing AndAlso flatDoc.Children.Count > 0 Then
                    For Each child As CXPlmDocument In flatDoc.Children
                        log(5, "Result child:", child.ParameterList)
                    Next
                End If
            End If

            result = flatDoc
        Catch ex As Exception
            errorhandler(ex)
        Finally
            MGlobal.g_ContextIdentifier = contextSave
            logEnd(5)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Takes ModelFullName from pDoc and delegates to connect. With no pDoc the name is empty, so
    ''' connect skips the vault-membership check. A pDoc without a ParameterList throws here; the
    ''' exception is reported and False is returned.
    ''' </summary>
    Friend Function connect2(Optional ByVal pDoc As IXPlmDocument = Nothing) As Boolean
        Dim result As Boolean = False
        Try
            Dim modelfullname As String = String.Empty
            If pDoc IsNot Nothing Then
                modelfullname = pDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            End If
            result = connect(modelfullname)
            If Not result Then
                log(2, "Connect(" & modelfullname & ") fails")
            End If
        Catch ex As Exception
            errorhandler(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Has two paths. When not yet connected, it runs the "connect" transaction and stores the
    ''' vault and user data it returns. When already connected, it only checks that modelFullName
    ''' lies under LocalVaultDir and disconnects if it does not. The result is always m_connected,
    ''' or False after an exception.
    ''' </summary>
    Friend Function connect(Optional ByVal modelFullName As String = Nothing) As Boolean
        Dim result As Boolean

        Try
            If Not m_connected Then
                logStart(System.Reflection.MethodBase.GetCurrentMethod(), 3)
                log(3, "Connect with Model FullName: " & modelFullName)

                ' When a model name is given, it is placed in inDoc before GetXmlParameterList
                ' runs, so the builder receives it as input. The built list then replaces inDoc's
                ' own list.
                Dim inDoc As New CXPlmDocument
                If (Not String.IsNullOrEmpty(modelFullName)) Then
                    inDoc.ParameterList = New CParameterList
                    inDoc.ParameterList.FieldCollection = New CFieldCollection
                    inDoc.ParameterList.FieldCollection.AddField("ModelFullName", modelFullName)
                End If

                Dim inPL As IParameterList = pUtilities.GetXmlParameterList(transactionFile, "connect", inDoc)
                ' A missing "connect" alias returns False before the state is changed or the
                ' connector is called.
                If inPL Is Nothing Then
                    log(3, "connect is not in " & transactionFile)
                    Return False
                End If
                inDoc.ParameterList = inPL

                Dim outDoc As IXPlmDocument
                outDoc = pdmpConnectorInvoke(inDoc, g_ContextIdentifierEnum.connectContext)
                inDoc = Nothing

                ' m_connected becomes True only when the reply has a field collection. An empty
                ' reply leaves it False, so the next call tries the transaction again.
                If outDoc IsNot Nothing Then
                    Dim outfld As IFieldCollection = outDoc.ParameterList.FieldCollection
                    If outfld IsNot Nothing Then

                        'Get the name of the current vault
                        CurrentVaultName = outfld.getItemByName2("Vault")

                        'Determine the file system path to the local vault view
                        LocalVaultDir = outfld.getItemByName2("VaultFullPath")

                        'Obtain useful session state information
                        CurrentUser = outfld.getItemByName2("User")
                        CurrentUserFullName = outfld.getItemByName2("UserFullName")

                        'Set current session name.
                        setCurrentSessionName()

                        m_connected = True
                    End If
                End If

                logEnd(3)
            Else
                ' Case-insensitive prefix test. For example, with LocalVaultDir "C:\Vault" and a
                ' model at "D:\Work\a.par", the test fails: g_sErrorMsg is set, disconnect runs,
                ' and the call returns False.
                If Not String.IsNullOrEmpty(modelFullName) AndAlso Not String.IsNullOrEmpty(LocalVaultDir) Then
                    If Not modelFullName.StartsWith(MGlobal.LocalVaultDir, StringComparison.InvariantCultureIgnoreCase) Then
                        MGlobal.g_sErrorMsg = String.Format("Connect failed {0}Model ({1}) not in current vault: ({2}).", vbCrLf, modelFullName, MGlobal.LocalVaultDir)
                        disconnect()
                    End If
                End If
                ' A connection that never yielded a vault path is treated as not connected, so the
                ' next call repeats the full connect transaction.
                If String.IsNullOrEmpty(MGlobal.LocalVaultDir) Then
                    m_connected = False
                End If
            End If
            result = m_connected
        Catch ex As Exception
            errorhandler(ex)
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Only acts while connected. The "disconnect" reply is ignored; this routine then clears every
    ''' vault, user and session field in MGlobal. When not connected it returns True without doing
    ''' anything. A missing "disconnect" alias returns False and leaves the state connected.
    ''' </summary>
    Function disconnect() As Boolean
        Dim result As Boolean

        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 3)
            If m_connected Then
                'here we disconnect from the currently connected server calling the appropriate method on the PDM(P) connector
                Dim inDoc As New CXPlmDocument()
                Dim inPL As IParameterList = pUtilities.GetXmlParameterList(transactionFile, "disconnect", Nothing)
                If inPL Is Nothing Then
                    Return False
                End If
                inDoc.ParameterList = inPL

                pdmpConnectorInvoke(inDoc, g_ContextIdentifierEnum.disconnectContext)
                inDoc = Nothing

                CurrentVaultName = Nothing
                LocalVaultDir = Nothing
                CurrentUser = Nothing
                CurrentUserFullName = String.Empty
                ' The session names must be cleared here because setCurrentSessionName rebuilds
                ' only names that are empty. Otherwise the next vault would inherit the old names.
                CurrentSessionName = Nothing
                CurrentSessionNameWithFullName = String.Empty
                m_connected = False
            End If

            result = True
            Return result
        Catch ex As Exception
            errorhandler(ex)
            result = False
        Finally
            logEnd(3)
        End Try
        Return result
    End Function
#End Region

#Region "Functions for application"
    ''' <summary>
    ''' For each document in pDocColl, if the CAD application reports it as writable and it appears
    ''' among the open documents (matched by full name), it is switched to read-only. It returns
    ''' False for a null or empty collection. Otherwise it returns True, whether or not anything was
    ''' changed.
    ''' </summary>
    Friend Function SetReadOnlyStateOpenDocs(ByRef sModelFullName As String, ByRef pDocColl As IXPlmDocumentCollection) As Boolean
        Dim result As Boolean = False

        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 3)
        Try
            Dim [readOnly] As Boolean = True

            If pDocColl Is Nothing OrElse pDocColl.Count = 0 Then
                log(3, "Input dopcu collection not set")
                Return result
            End If

            Dim pSEOpenDocColl As IFieldCollection = xplmSolidEdge.GetOpenDocuments2()
            If pSEOpenDocColl IsNot Nothing Then
                'Find open docs in doc collection and set read only in formation if open
                For Each xplmDoc As CXPlmDocument In pDocColl
                    Dim sName As String = xplmDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                    log(3, "Open document: " & sName)

                    ' The writable state is queried before the open-document lookup, so
                    ' GetReadOnlyState2 is called for every document in the collection, including
                    ' ones that are not open.
                    If Not xplmSolidEdge.GetReadOnlyState2(sName) Then
                        log(3, "Writable document: " & sName)
                        If pSEOpenDocColl.getItemByName(sName) IsNot Nothing Then
                            log(3, "The document " & sName & " is opened and writable in SolidEdge. Set to readonly.")
                            xplmSolidEdge.SetReadOnlyState2(sName, [readOnly])
                        End If
                    Else
                        log(3, "Read-only document: " & sName)
                    End If
                Next
            Else
                log(3, "no open docs")
            End If

            result = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(3)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Case-insensitive comparison under the invariant culture. Two Nothing values count as equal,
    ''' and Nothing never equals a non-null string. For example, "A.PAR" and "a.par" give True.
    ''' </summary>
    Friend Function stringEqualsIgnoreCase(ByVal s1 As String, ByVal s2 As String) As Boolean
        Dim result As Boolean = False

        result = (String.Compare(s1, s2, StringComparison.InvariantCultureIgnoreCase) = 0)

        Return result
    End Function

    ''' <summary>
    ''' Both paths go through GetFullPath, so relative paths and ".." segments are resolved against
    ''' the current directory before a case-insensitive comparison. A trailing separator is kept, so
    ''' "C:\a" and "C:\a\" compare unequal. An invalid path is reported and gives False; the Finally
    ''' block logs the inputs either way.
    ''' </summary>
    Friend Function isEqualDir(ByVal dir1 As String, ByVal dir2 As String) As Boolean
        Dim result As Boolean = False
        Try
            dir1 = System.IO.Path.GetFullPath(dir1)
            dir2 = System.IO.Path.GetFullPath(dir2)
            If String.Compare(dir1, dir2, True) = 0 Then result = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            log(1, "In dir1:" & dir1 & " dir2: " & dir2 & " Result=" & result.ToString)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Adds the field, or overwrites its value if a field with that name already exists, so a name
    ''' never appears twice. A null collection is silently ignored.
    ''' </summary>
    Friend Sub addFieldToFieldColl(ByVal inName As String, ByVal inValue As Object, ByRef cFieldCollection As IFieldCollection)
        If cFieldCollection Is Nothing Then Exit Sub

        If cFieldCollection.getItemByName(inName) Is Nothing Then
            cFieldCollection.AddField(inName, inValue)
        Else
            cFieldCollection.getItemByName(inName).Value = inValue
        End If
    End Sub

    ''' <summary>
    ''' Sends the "getVaultViews" transaction on every call, with no caching. If the alias is
    ''' missing, the document is sent with no parameter list, and the reply may then be Nothing.
    ''' </summary>
    Private Function getVaultViews() As IXPlmDocument
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 5)
        Dim result As IXPlmDocument

        Dim doc As New CXPlmDocument
        doc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "getVaultViews", Nothing)
        result = pdmpConnectorInvoke(doc, g_ContextIdentifierEnum.getVaultViewsContext)

        logEnd(5)

        Return result
    End Function

    ''' <summary>
    ''' Each field in the reply's "Result" structure is compared as a vault root path. Both sides
    ''' are upper-cased and end with exactly one separator. For example, root "C:\Vault\" and
    ''' directory "C:\Vault\Proj" become "C:\VAULT\" and "C:\VAULT\PROJ\", which match. The trailing
    ''' separator keeps "C:\Vault2" from matching root "C:\Vault". There is no Try block, so a
    ''' missing reply throws to the caller.
    ''' </summary>
    Function isDirectoryInAVault(ByVal baseDirectory As String) As Boolean
        Dim result As Boolean
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 3)

        Dim pRetStruct As IStructure
        pRetStruct = getVaultViews().ParameterList.getStructure("Result")

        If pRetStruct.FieldCollection.Count > 0 Then
            For Each pField As IField In pRetStruct.FieldCollection
                If Not String.IsNullOrEmpty(pField.StringValue) AndAlso
                    (baseDirectory & IO.Path.DirectorySeparatorChar).ToUpper().Contains(pField.StringValue.TrimEnd(IO.Path.DirectorySeparatorChar).ToUpper() & IO.Path.DirectorySeparatorChar) Then
                    log(3, "Directory is in vault")
                    logEnd(3)
                    Return True
                End If
            Next
        End If
        log(3, "Directory is outside of the vault")
        logEnd(3)
        result = False

        Return result
    End Function

    ''' <summary>
    ''' Tests the folder that contains the file, not the file itself. An empty name gives False.
    ''' Exceptions from the vault lookup are reported and also give False.
    ''' </summary>
    Friend Function modelInVault(ByVal modelFullName As String) As Boolean
        Dim result As Boolean = False

        Try
            If Not String.IsNullOrEmpty(modelFullName) Then
                result = isDirectoryInAVault(System.IO.Path.GetDirectoryName(modelFullName))
            End If
        Catch ex As Exception
            errorhandler(ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns a path from GetPathByFullname only for models whose full name starts with
    ''' LocalVaultDir, ignoring case. It returns Nothing when not connected or when the model lies
    ''' outside the vault.
    ''' </summary>
    Function getBaseDirectory(ByVal aModelFullName As String) As String
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 10)

        Dim result As String = Nothing
        If MGlobal.LocalVaultDir Is Nothing Then
            logEnd(10)
            Return result
        End If

        If aModelFullName.StartsWith(MGlobal.LocalVaultDir, StringComparison.InvariantCultureIgnoreCase) Then
            result = pUtilities.GetPathByFullname(aModelFullName)
        End If

        logEnd(10)

        Return result
    End Function
#End Region

#Region "CurrentSession related functions"
    ''' <summary>
    ''' Builds both session names from the host name, the vault path and either the login name or
    ''' the full user name. Only names that are still empty are filled in, so they stay fixed for
    ''' the whole connection. Without a vault path, only CurrentSessionName is cleared.
    ''' </summary>
    Private Sub setCurrentSessionName()
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 10)
        If Not String.IsNullOrEmpty(MGlobal.LocalVaultDir) Then
            If String.IsNullOrEmpty(MGlobal.CurrentSessionName) Then
                MGlobal.CurrentSessionName = buildSessionName(System.Net.Dns.GetHostName(),
                                                                          MGlobal.CurrentUser,
                                                                          MGlobal.LocalVaultDir)
                log(10, "Current session name is set to " & MGlobal.CurrentSessionName)
            End If

            'Set current session name with Full User name.
            If String.IsNullOrEmpty(MGlobal.CurrentSessionNameWithFullName) Then
                MGlobal.CurrentSessionNameWithFullName = buildSessionName(System.Net.Dns.GetHostName(),
                                                                          MGlobal.CurrentUserFullName,
                                                                          MGlobal.LocalVaultDir)
                log(10, "Current session name (with full name) is set to " & MGlobal.CurrentSessionNameWithFullName)
            End If
        Else
            MGlobal.CurrentSessionName = Nothing
        End If

        logEnd(10)
    End Sub

    ''' <summary>
    ''' Builds the name lazily only when it is Nothing; an empty string is returned as it is. The
    ''' full-name variant also rebuilds on an empty string. Any exception gives "".
    ''' </summary>
    Private Function getCurrentSessionName() As String
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 10)
            If MGlobal.CurrentSessionName Is Nothing Then
                setCurrentSessionName()
            End If
            log(10, "Current Session name is " & MGlobal.CurrentSessionName)
            Return MGlobal.CurrentSessionName
        Catch ex As Exception
            log(10, "Exception in getCurrentSessionName")
            Return ""
        Finally
            logEnd(10)
        End Try
    End Function

    Private Function getCurrentSessionNameWithFullName() As String
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 10)
            If String.IsNullOrEmpty(MGlobal.CurrentSessionNameWithFullName) Then
                setCurrentSessionName()
            End If
            log(10, "Current Session name (with full name) is " & MGlobal.CurrentSessionNameWithFullName)
            Return MGlobal.CurrentSessionNameWithFullName
        Catch ex As Exception
            log(10, "Exception in getCurrentSessionNameWithFullName")
            Return ""
        Finally
            logEnd(10)
        End Try
    End Function

    ''' <summary>
    ''' Produces "|machine|user|dir|" in lower case, after removing one trailing backslash from dir.
    ''' For example, ("PC1", "User1", "C:\Vault\") gives "|pc1|user1|c:\vault|". dir must not be
    ''' Nothing, because EndsWith is called on it.
    ''' </summary>
    Private Function buildSessionName(ByVal machine As String, ByVal user As String, ByVal dir As String) As String
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 10)

        If dir.EndsWith("\") Then
            dir = dir.Remove(dir.Length - 1)
        End If

        Dim sRet As String
        sRet = "|" & machine & "|" & user & "|" & dir & "|"

        logEnd(10)

        Return sRet.ToLower
    End Function
#End Region

    ''' <summary>
    ''' isDrawing, isPart and isAssembly each compare getModelType with one
    ''' SolidEdgeDocumentTypeConstants value. A missing or non-numeric ModelType maps to
    ''' UnknownDocument, so all three return False for it.
    ''' </summary>
    Friend Function isDrawing(ByVal pDoc As IXPlmDocument) As Boolean
        Dim result As Boolean = False
        Try
            If getModelType(pDoc) = SolidEdgeDocumentTypeConstants.DraftDocument Then result = True
        Catch ex As Exception
            log(1, ex)
        End Try
        Return result
    End Function

    Friend Function isPart(ByVal pDoc As IXPlmDocument) As Boolean
        Dim result As Boolean = False
        Try
            If getModelType(pDoc) = SolidEdgeDocumentTypeConstants.PartDocument Then result = True
        Catch ex As Exception
            log(1, ex)
        End Try
        Return result
    End Function

    Friend Function isAssembly(ByVal pDoc As IXPlmDocument) As Boolean
        Dim result As Boolean = False
        Try
            If getModelType(pDoc) = SolidEdgeDocumentTypeConstants.AssemblyDocument Then result = True
        Catch ex As Exception
            log(1, ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Looks only at the direct children of pFather and compares each ModelName with sChildName,
    ''' ignoring case. It returns False when pFather has no children, and logs any exception without
    ''' reporting it. SecondTraverse passes a child as pFather to ask whether that child contains
    ''' its own parent.
    ''' </summary>
    Friend Function isChildOf(ByVal sChildName As String,
                              ByVal pFather As IXPlmDocument) As Boolean

        Dim result As Boolean = False
        Try
            If pFather.Children IsNot Nothing Then
                For Each pSubDoc As CXPlmDocument In pFather.Children
                    If stringEqualsIgnoreCase(pSubDoc.ParameterList.FieldCollection.getItemByName2("ModelName"),
                       sChildName) Then
                        result = True
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            log(1, ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Gives each direct child a fresh path table keyed by lower-cased ModelName, holding the top
    ''' document and that child, then lets _CheckRecursion mark cycles below it. The results are
    ''' combined with Or. If a child has the same ModelName as the top document, Hashtable.Add
    ''' throws; the user sees a message box and the remaining children are skipped.
    ''' </summary>
    Friend Function CheckRecursion(ByVal pDoc As IXPlmDocument) As Boolean
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 5)
        Dim result As Boolean = False
        Try
            If Not IsNothing(pDoc) AndAlso Not IsNothing(pDoc.Children) Then
                For Each doc As IXPlmDocument In pDoc.Children
                    Dim childName As String = doc.ParameterList.FieldCollection.getItemByName2("ModelName").ToLower
                    Dim topHash As New Hashtable
                    topHash.Add(pDoc.ParameterList.FieldCollection.getItemByName2("ModelName").ToLower, pDoc)
                    topHash.Add(childName, doc)
                    result = result Or _CheckRecursion(doc, topHash)
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical)
            log(1, ex)
        End Try
        logEnd(5)
        Return result
    End Function

    ''' <summary>
    ''' Returns True at once, without walking the tree, when AnnihilateInterPartForPerformance is
    ''' set. Otherwise a top document that is not a part becomes the context assembly, returned
    ''' ByRef. Children are walked by 1-based index, because assembly children of a part may be
    ''' removed during the loop.
    ''' </summary>
    Friend Function CheckForAssemblyDrivenGeometry(ByVal pDoc As IXPlmDocument, Optional ByRef pContextAssembly As IXPlmDocument = Nothing) As Boolean
        Dim result As Boolean

        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 5)

        Try
            If isAnnihilateInterPartForPerformance() Then
                result = True
                Return result
            End If

            If Not IsNothing(pDoc) Then
                If Not isPart(pDoc) Then
                    pContextAssembly = pDoc
                End If
                If Not IsNothing(pDoc.Children) Then
                    Dim cnt As Integer, lCnt As Integer
                    cnt = pDoc.Children.Count
                    For lCnt = 1 To cnt
                        ' cnt was fixed before the loop, but removals shrink the collection, so
                        ' this guard stops the loop once the index passes the current count.
                        If lCnt > pDoc.Children.Count Then
                            Exit For
                        End If

                        Dim subDoc As IXPlmDocument = pDoc.Children(lCnt)
                        Dim childName As String = subDoc.ParameterList.FieldCollection.getItemByName2("ModelName").ToLower
                        Dim lBackRecursionLevel As Long = 0
                        Dim topHash As New Hashtable
                        topHash.Add(pDoc.ParameterList.FieldCollection.getItemByName2("ModelName").ToLower, pDoc)
                        topHash.Add(childName, subDoc)
                        result = result Or _CheckForAssemblyDrivenGeometry(subDoc, topHash, lBackRecursionLevel, pContextAssembly)

                        ' For a part whose assembly child leads back to an ancestor, the child is
                        ' cut if it sits below that ancestor. For example, part at ModelLevel 1
                        ' with an assembly child at level 2 whose subtree contains the part again:
                        ' lBackRecursionLevel becomes 1, 2 > 1, so the child is removed.
                        If isPart(pDoc) And
                            isAssembly(subDoc) Then
                            'now check for an ADG and delete the child after ADG if in level below the current one.
                            If lBackRecursionLevel <> 0 Then
                                If CLng(Val(subDoc.ParameterList.FieldCollection _
                                     .getItemByName2("ModelLevel"))) > lBackRecursionLevel Then

                                    subDoc = pDoc.Children.Remove(lCnt)
                                    ' Stepping back one place makes the next pass read the element
                                    ' that moved into the removed slot.
                                    lCnt = lCnt - 1
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical)
            log(1, ex)
        End Try
        logEnd(5)
        Return result
    End Function

    ''' <summary>
    ''' Recursive depth-first walk. topHash holds the lower-cased names on the current path only. It
    ''' is cloned for each child, so siblings and shared subassemblies do not see each other's
    ''' entries. The first assembly reached becomes the context assembly if none was set. Exceptions
    ''' are logged, and the result gathered so far is returned.
    ''' </summary>
    Public Function _CheckForAssemblyDrivenGeometry(ByVal pDoc As IXPlmDocument, ByVal topHash As Hashtable, ByRef lBackRecursionLevel As Long, Optional ByRef pContextAssembly As IXPlmDocument = Nothing) As Boolean
        Dim result As Boolean = False
        Try
            If Not IsNothing(pDoc) Then
                If isAssembly(pDoc) AndAlso IsNothing(pContextAssembly) Then
                    pContextAssembly = pDoc
                End If
                If Not IsNothing(pDoc.Children) Then
                    Dim cnt As Integer, lCnt As Integer
                    cnt = pDoc.Children.Count
                    For lCnt = 1 To cnt
                        If lCnt > pDoc.Children.Count Then
                            Exit For
                        End If
                        Dim subDoc As IXPlmDocument = pDoc.Children(lCnt)
                        Dim childName As String = subDoc.ParameterList.FieldCollection.getItemByName2("ModelName").ToLower
                        Dim topTemp As Hashtable = topHash.Clone()
                        log(5, childName)
                        ' A name already on the path is a cycle. The ModelLevel of the ancestor
                        ' re-entered is reported as the back level, the result is True, and the
                        ' walk does not descend further.
                        If (topTemp.Contains(childName)) Then
                            Dim existingDocument As IXPlmDocument = topTemp(childName)
                            lBackRecursionLevel = CLng(Val(existingDocument.ParameterList.FieldCollection.getItemByName2("ModelLevel")))
                            result = True
                        Else
                            Dim lChildBackRecursionLevel As Long
                            topTemp.Add(childName, subDoc)
                            result = result Or _CheckForAssemblyDrivenGeometry(subDoc, topTemp, lChildBackRecursionLevel, pContextAssembly)
                            ' Keeps the smallest non-zero back level found among the children, so
                            ' the caller learns the highest ancestor that its subtree loops back
                            ' to. For example, child levels 3 and 1 give 1.
                            If lChildBackRecursionLevel <> 0 AndAlso
                                (lChildBackRecursionLevel < lBackRecursionLevel Or lBackRecursionLevel = 0) Then
                                lBackRecursionLevel = lChildBackRecursionLevel
                            End If

                            'now check for an ADG and delete the child after ADG if in level below the current one.
                            If isPart(pDoc) And isAssembly(subDoc) Then
                                If lChildBackRecursionLevel <> 0 Then
                                    If CLng(Val(subDoc.ParameterList.FieldCollection _
                                         .getItemByName2("ModelLevel"))) > lChildBackRecursionLevel Then

                                        subDoc = pDoc.Children.Remove(lCnt)
                                        lCnt = lCnt - 1
                                    End If
                                End If
                            End If
                        End If
                    Next

                End If
            End If
        Catch ex As Exception
            log(1, ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' For an assembly, a document built from its configuration file is appended as an extra child,
    ''' so that file is also checked against the path. Each child gets ModelRecursionFlag "1" if its
    ''' name is already on the path, or "0" otherwise. The result starts True and is combined with
    ''' And; only an exception turns it False, and a detected cycle does not.
    ''' </summary>
    Public Function _CheckRecursion(ByVal pDoc As IXPlmDocument, ByVal topHash As Hashtable) As Boolean
        Dim result As Boolean = False
        Dim pFindField As IField
        Dim pConfigDoc As CXPlmDocument
        Try
            If Not IsNothing(pDoc) Then
                If isAssembly(pDoc) Then
                    'for the assembly document create a new Document to compare the configuration property
                    pConfigDoc = makeConfigDoc(pDoc)
                    If pConfigDoc IsNot Nothing Then
                        If pDoc.Children Is Nothing Then
                            pDoc.Children = New CXPlmDocumentCollection
                        End If
                        pDoc.Children.Add(pConfigDoc)
                    End If
                End If

                'also compare current document with this config document
                result = True
                If Not IsNothing(pDoc.Children) Then
                    For Each doc As IXPlmDocument In pDoc.Children
                        Dim childName As String = doc.ParameterList.FieldCollection.getItemByName2("ModelName").ToLower
                        pFindField = New CField
                        pFindField.Name = "ModelRecursionFlag"
                        pFindField.Value = "0"
                        Dim topTemp As Hashtable = topHash.Clone()
                        log(5, childName)
                        If (topTemp.Contains(childName)) Then

                            pFindField.Value = "1"
                            ' Dropping the children of a repeated document ends the descent, so a
                            ' cyclic structure cannot be walked forever.
                            doc.Children = Nothing
                        Else
                            topTemp.Add(childName, doc)
                            result = result And _CheckRecursion(doc, topTemp)
                        End If

                        ' The flag is written after the decision, whether or not recursion was
                        ' found. This overwrites any earlier value on the child.
                        doc.ParameterList.FieldCollection.Update2(pFindField)
                    Next
                End If
            End If
        Catch ex As Exception
            log(1, ex)
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns the Id of the first process named SolidEdgeProcessName in the order
    ''' Process.GetProcessesByName gives them. It returns 0 when no such process exists or when the
    ''' lookup throws.
    ''' </summary>
    Friend Function getSolidEdgeProcId() As Integer
        Dim result As Integer = 0
        Try
            Dim procid As Integer = 0
            Dim processes() As Process = Process.GetProcessesByName(SolidEdgeProcessName)
            If processes.Count > 0 Then
                procid = processes.First.Id
                log(8, "SolidEdge Proc-Id = " & procid)
            End If
            result = procid
        Catch ex As Exception
            log(1, ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Looks for processes named "Search" and keeps only those whose file description contains
    ''' "SOLIDWORKS PDM" (upper-cased first), so that unrelated processes with the same name are
    ''' ignored. A minimised window is restored with ShowWindow; otherwise the window is brought to
    ''' the front. The result is True if at least one matching process was handled, whatever the API
    ''' calls returned.
    ''' </summary>
    Friend Function ShowPDMPSearchUI() As Boolean
        Dim result As Boolean = False
        Dim processes() As Process = Process.GetProcessesByName("Search")
        If processes.Count > 0 Then
            log(10, "Search process found.")
            For Each proc As Process In processes
                Dim versionInfo As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(proc.MainModule.FileName)

                If versionInfo IsNot Nothing AndAlso
                    Not String.IsNullOrEmpty(versionInfo.FileDescription) AndAlso
                    versionInfo.FileDescription.ToUpper.Contains("SOLIDWORKS PDM") Then

                    log(10, "Show Search process window.")
                    If IsIconic(proc.MainWindowHandle.ToInt32) Then
                        'Show Search process window.
                        Dim showres As Integer = ShowWindow(proc.MainWindowHandle.ToInt32, 9)
                        log(10, "Return value of ShowWindow is " & showres.ToString)
                        If showres = 0 Then
                            Dim errCode As Long = Err.LastDllError
                            log(10, "Error code of ShowWindow is " & errCode.ToString)
                        End If
                    Else
                        ' Foreground permission is granted to the search tool's process id before
                        ' SetForegroundWindow is called for its main window. Each failure is only
                        ' logged, together with LastDllError.
                        Dim allowres As Long = AllowSetForegroundWindow(proc.Id)
                        log(10, "Return value of AllowSetForegroundWindow is " & allowres.ToString)
                        If allowres = 0 Then
                            Dim errCode As Long = Err.LastDllError
                            log(10, "Error code of AllowSetForegroundWindow is " & errCode.ToString)
                        End If

                        Dim setres As Integer = SetForegroundWindow(proc.MainWindowHandle)
                        log(10, "Return value of SetForegroundWindow is " & setres.ToString)
                        If setres = 0 Then
                            Dim errCode As Long = Err.LastDllError
                            log(10, "Error code of SetForegroundWindow is " & errCode.ToString)
                        End If
                    End If

                    result = True
                End If
            Next
        Else
            log(2, "Search process is not found.")
        End If

        Return result
    End Function

    ''' <summary>
    ''' Reads the IsLocked field through GetBoolFromStringVal, so only "1" or "true" (any case)
    ''' counts as checked out. pDoc must have a ParameterList.
    ''' </summary>
    Friend Function isCheckedOut(ByVal pDoc As IXPlmDocument) As Boolean
        Dim sIsLocked As String = pDoc.ParameterList.FieldCollection.getItemByName2("IsLocked")
        Dim bRes As Boolean = GetBoolFromStringVal(sIsLocked)

        Return bRes
    End Function

    ''' <summary>
    ''' Both property flags use a null-conditional call, so they return False while pUtilities does
    ''' not yet exist.
    ''' </summary>
    Friend Function isAnnihilateInterPartForPerformance() As Boolean
        Dim sRes As String = pUtilities?.GetProperty("AnnihilateInterPartForPerformance")
        Dim bRes As Boolean = GetBoolFromStringVal(sRes)
        Return bRes
    End Function

    Friend Function isRefGetAllUsesPreTraversing() As Boolean
        Dim sRes As String = pUtilities?.GetProperty("RefGetAllUsesPreTraversing")
        Dim bRes As Boolean = GetBoolFromStringVal(sRes)
        Return bRes
    End Function

    ''' <summary>
    ''' Builds a session name from the lock computer, lock user and lock path, in the same format as
    ''' the current session name, then tests it against the current session name with its last "|"
    ''' removed. For example, current "|pc1|user1|c:\vault|" becomes "|pc1|user1|c:\vault", which
    ''' matches the lock name "|pc1|user1|c:\vault\proj|". Removing the "|" lets locks in subfolders
    ''' of the vault match.
    ''' </summary>
    Friend Function isReservedInCurrentVault(ByVal pDoc As IXPlmDocument) As Boolean
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 9)
        Dim result As Boolean = False
        If pDoc Is Nothing OrElse pDoc.ParameterList Is Nothing Then
            logEnd(9)
            Return result
        End If
        Dim pFC As IFieldCollection = pDoc.ParameterList.FieldCollection
        If pFC Is Nothing Then
            logEnd(9)
            Return result
        End If

        Dim lockcomp As String = pFC.getItemByName2("mbsLockComputer")
        Dim lockuser As String = pFC.getItemByName2("mbsLockUser")
        Dim lockpath As String = pFC.getItemByName2("mbsLockPath")

        Dim sLockName As String = buildSessionName(lockcomp, lockuser, lockpath)

        Dim sCurName As String = getCurrentSessionName()
        If Not String.IsNullOrEmpty(sCurName) AndAlso sCurName.Length > 1 Then
            sCurName = sCurName.Remove(sCurName.Length - 1)
        End If
        If Not String.IsNullOrEmpty(sCurName) AndAlso
            sLockName.StartsWith(sCurName, StringComparison.InvariantCultureIgnoreCase) Then
            result = True
        Else
            'Check with Full User name.
            Dim sCurNamewithFullName As String = getCurrentSessionNameWithFullName()
            If Not String.IsNullOrEmpty(sCurNamewithFullName) AndAlso sCurNamewithFullName.Length > 1 Then
                sCurNamewithFullName = sCurNamewithFullName.Remove(sCurNamewithFullName.Length - 1)
            End If
            If Not String.IsNullOrEmpty(sCurNamewithFullName) AndAlso
                sLockName.StartsWith(sCurNamewithFullName, StringComparison.InvariantCultureIgnoreCase) Then
                result = True
            End If
        End If

        log(10, "Result: " & result.ToString)
        logEnd(9)

        Return result
    End Function

#Region "Enums Transaction und Fehlercodes"
    ''' <summary>
    ''' Defaults to True. It returns False only when GetXmlParameterList gives Nothing for the alias
    ''' or throws.
    ''' </summary>
    Friend Function transactionExists(ByVal aliasname As String) As Boolean
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 10)
        Dim result As Boolean = True

        Try
            Dim inPL As IParameterList = pUtilities.GetXmlParameterList(MGlobal.transactionFile, aliasname, Nothing)
            If inPL Is Nothing Then
                result = False
            End If
        Catch
            result = False
        Finally
            log(10, aliasname & " exist=" & result.ToString)
            logEnd(10)
        End Try

        Return result
    End Function
#End Region

#Region "Functions for structure"
    ''' <summary>
    ''' Creates a folder named after a new GUID in the user's temp directory. It returns the folder
    ''' path, or an empty string when creation fails and the error has been reported.
    ''' </summary>
    Public Function createTempSubDir() As String
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 10)
        Dim result As String = String.Empty
        Try
            Dim guid As String = pUtilities.CreateGuid()
            Dim newTempDir As String = System.IO.Path.Combine(System.IO.Path.GetTempPath, guid)
            Dim di As IO.DirectoryInfo = System.IO.Directory.CreateDirectory(newTempDir)
            If di.Exists Then
                result = newTempDir
            End If
        Catch ex As Exception
            errorhandler(ex)
        Finally
            log(10, "New Temp Sub Dir: " & result)
            logEnd(10)
        End Try
        Return result

    End Function

    ''' <summary>
    ''' ModelType is stored as text and converted with CInt. A missing or empty value gives
    ''' UnknownDocument. A non-numeric value is reported through errorhandler, and UnknownDocument
    ''' is returned as well.
    ''' </summary>
    Friend Function getModelType(ByVal pDoc As IXPlmDocument) As Integer
        Dim result As Integer = SolidEdgeDocumentTypeConstants.UnknownDocument

        Try
            Dim modType As String = pDoc.ParameterList.FieldCollection.getItemByName2("ModelType")
            If Not String.IsNullOrEmpty(modType) Then
                result = CInt(modType)
            End If
        Catch ex As Exception
            errorhandler(ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing unless pDoc is an assembly whose ModelCfgFullName names an existing file.
    ''' Otherwise it returns a minimal child document for that file: quantity "0", recursion flag
    ''' "0", caching "true". Exit Try skips to the return and leaves the result as Nothing.
    ''' </summary>
    Friend Function makeConfigDoc(ByVal pDoc As IXPlmDocument) As CXPlmDocument
        Dim result As CXPlmDocument = Nothing
        Try
            Dim sConfFullName As String = pDoc.ParameterList.FieldCollection.getItemByName2("ModelCfgFullName")
            Dim modelType As Integer = getModelType(pDoc)
            If Not (modelType = SolidEdgeDocumentTypeConstants.AssemblyDocument) Then
                log(7, "No Config file for this type:" & modelType.ToString)
                Exit Try
            End If
            If Not String.IsNullOrEmpty(sConfFullName) Then
                If System.IO.File.Exists(sConfFullName) Then
                    Dim strQuantity As String
                    strQuantity = "0"
                    result = New CXPlmDocument
                    result.ParameterList = New CParameterList
                    result.ParameterList.FieldCollection.AddField("ModelFullName", sConfFullName)
                    Dim ConfName As String = System.IO.Path.GetFileName(sConfFullName)
                    result.ParameterList.FieldCollection.AddField("ModelName", ConfName)
                    result.ParameterList.FieldCollection.AddField("ModelQuantity", strQuantity)
                    result.ParameterList.FieldCollection.AddField("ModelRecursionFlag", "0")
                    result.ParameterList.FieldCollection.AddField("ModelDoCaching", "true")
                End If
            End If
        Catch ex As Exception
            errorhandler(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Builds the same minimal document for any non-empty path, without checking that the file
    ''' exists or what type it is. For example, "C:\Vault\a.asm" gives ModelName "a.asm". An empty
    ''' name returns Nothing.
    ''' </summary>
    Friend Function makeDocFromFullName(ByVal sModelFullName As String) As CXPlmDocument
        Dim result As CXPlmDocument = Nothing
        Try
            If Not String.IsNullOrEmpty(sModelFullName) Then
                Dim strQuantity As String
                strQuantity = "0"
                result = New CXPlmDocument
                result.ParameterList = New CParameterList
                result.ParameterList.FieldCollection.AddField("ModelFullName", sModelFullName)
                Dim modelName As String = System.IO.Path.GetFileName(sModelFullName)
                result.ParameterList.FieldCollection.AddField("ModelName", modelName)
                result.ParameterList.FieldCollection.AddField("ModelQuantity", strQuantity)
                result.ParameterList.FieldCollection.AddField("ModelRecursionFlag", "0")
                result.ParameterList.FieldCollection.AddField("ModelDoCaching", "true")
            End If
        Catch ex As Exception
            errorhandler(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' The PDMPUseFileForErrorMessageTransfer property on xplmApp chooses the channel. When it is
    ''' unset or false, the "ErrorMessage" field of xplmGlobalService is read; when it is true, the
    ''' whole ErrorMessage.txt file in the temp directory is read. Every exception is swallowed and
    ''' gives Nothing, for example a missing file or no global service.
    ''' </summary>
    Public Function getErrorMessageFromGlobalSource() As String
        Dim result As String = Nothing
        Try
            Dim writeToFile As String = xplmApp.GetProperty("PDMPUseFileForErrorMessageTransfer")
            If String.IsNullOrEmpty(writeToFile) OrElse
                Not GetBoolFromStringVal(writeToFile) Then

                Dim pFC As IFieldCollection = xplmGlobalService.FieldCollection
                If pFC IsNot Nothing Then
                    result = pFC.getItemByName2("ErrorMessage")
                End If
            Else
                Using sr As New IO.StreamReader(IO.Path.Combine(IO.Path.GetTempPath, "ErrorMessage.txt"))
                    result = sr.ReadToEnd
                End Using
            End If
        Catch ex As Exception

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Writes through the same channel that getErrorMessageFromGlobalSource reads. In memory it
    ''' creates the service and its field collection on demand and appends each new message on a new
    ''' line. With the file channel it appends a line to ErrorMessage.txt. Exceptions are swallowed.
    ''' </summary>
    Public Sub setErrorMessageToGlobalSource(ByVal errorConvertingFile As String)
        Try
            Dim writeToFile As String = xplmApp.GetProperty("PDMPUseFileForErrorMessageTransfer")
            If String.IsNullOrEmpty(writeToFile) OrElse
                Not GetBoolFromStringVal(writeToFile) Then

                If xplmGlobalService Is Nothing Then
                    xplmGlobalService = New CGlobalServiceClass
                End If
                If xplmGlobalService.FieldCollection Is Nothing Then
                    xplmGlobalService.FieldCollection = New CFieldCollection
                End If
                Dim pField As IField = xplmGlobalService.FieldCollection.getItemByName("ErrorMessage")
                If pField Is Nothing Then
                    pField = New CField
                    pField.Name = "ErrorMessage"
                    pField.Value = errorConvertingFile
                    xplmGlobalService.FieldCollection.Add(pField)
                Else
                    pField.Value = pField.StringValue & Environment.NewLine & errorConvertingFile
                End If
            Else
                Using sw As New IO.StreamWriter(IO.Path.Combine(IO.Path.GetTempPath, "ErrorMessage.txt"), True)
                    sw.WriteLine(errorConvertingFile)
                End Using
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Deletes only the temp file. The in-memory "ErrorMessage" field keeps its accumulated text.
    ''' </summary>
    Public Sub resetErrorMessageInGlobalSource()
        Try
            Dim sFilePath As String = IO.Path.Combine(IO.Path.GetTempPath, "ErrorMessage.txt")
            If pUtilities.FileExist2(sFilePath) Then
                IO.File.Delete(sFilePath)
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "comLog / log functions"
    ''' <summary>
    ''' When comLog is Nothing, comLog?.Enabled yields Nothing and the If treats it as False, so
    ''' every wrapper in this region does nothing before initLogging has configured a logger.
    ''' logStart and logEnd write the Enter and Leave entries that nest the log by call depth.
    ''' </summary>
    Friend Sub logStart(ByVal method As Reflection.MethodBase, ByVal level As Integer)
        If comLog?.Enabled Then
            MGlobal.comLog.Enter(MGlobal.pdmpLoggingTagName, level, method.Name)
        End If
    End Sub

    Friend Sub logEnd(ByVal level As Integer)
        If comLog?.Enabled Then
            MGlobal.comLog.Leave(MGlobal.pdmpLoggingTagName, level)
        End If
    End Sub

    Friend Sub log(ByVal level As Integer, ByVal message As String)
        If comLog?.Enabled Then
            MGlobal.comLog.WriteInfo(MGlobal.pdmpLoggingTagName, level, message)
        End If
    End Sub

    Friend Sub log(ByVal level As Integer, ByVal parameterList As IParameterList)
        If comLog?.Enabled Then
            MGlobal.comLog.WriteParameterList(MGlobal.pdmpLoggingTagName, level, parameterList, True)
        End If
    End Sub

    ''' <summary>
    ''' With toXml False, the list's toString is appended to the message and written as plain text.
    ''' With toXml True, a non-empty message is written first and the list follows as XML. The
    ''' field-collection and structure-collection overloads below follow the same rule.
    ''' </summary>
    Friend Sub log(ByVal level As Integer, ByVal message As String, ByVal paramList As IParameterList, Optional ByVal toXml As Boolean = True)
        If comLog?.Enabled Then
            If Not toXml Then
                MGlobal.comLog.WriteInfo(MGlobal.pdmpLoggingTagName, level, message & paramList.toString)
            Else
                If Not String.IsNullOrEmpty(message) Then
                    MGlobal.comLog.WriteInfo(MGlobal.pdmpLoggingTagName, level, message)
                End If
                MGlobal.comLog.WriteParameterList(MGlobal.pdmpLoggingTagName, level, paramList, toXml)
            End If
        End If
    End Sub

    Friend Sub log(ByVal level As Integer, ByVal message As String, ByVal fieldColln As IFieldCollection, Optional ByVal toXml As Boolean = True)
        If comLog?.Enabled Then
            If Not toXml Then
                MGlobal.comLog.WriteInfo(MGlobal.pdmpLoggingTagName, level, message & fieldColln.toString)
            Else
                If Not String.IsNullOrEmpty(message) Then
                    MGlobal.comLog.WriteInfo(MGlobal.pdmpLoggingTagName, level, message)
                End If
                MGlobal.comLog.WriteFieldCollection(MGlobal.pdmpLoggingTagName, level, fieldColln, toXml)
            End If
        End If
    End Sub

    Friend Sub log(ByVal level As Integer, ByVal message As String, ByVal structColln As IStructureCollection, Optional ByVal toXml As Boolean = True)
        If comLog?.Enabled Then
            If Not toXml Then
                MGlobal.comLog.WriteInfo(MGlobal.pdmpLoggingTagName, level, message & structColln.toString)
            Else
                If Not String.IsNullOrEmpty(message) Then
                    MGlobal.comLog.WriteInfo(MGlobal.pdmpLoggingTagName, level, message)
                End If
                MGlobal.comLog.WriteStructureCollection(MGlobal.pdmpLoggingTagName, level, structColln, toXml)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes a document tree down to the given depth. The message line is skipped when it is
    ''' empty.
    ''' </summary>
    Friend Sub log(ByVal level As Integer, ByVal message As String, ByVal doc As IXPlmDocument, ByVal depth As Integer)
        If comLog?.Enabled Then
            If Not String.IsNullOrEmpty(message) Then
                MGlobal.comLog.WriteInfo(MGlobal.pdmpLoggingTagName, level, message)
            End If
            MGlobal.comLog.WriteXPlmDocument(MGlobal.pdmpLoggingTagName, level, doc, depth, True)
        End If
    End Sub

    ''' <summary>
    ''' Writes ex.ToString, so the log receives the type, message and stack trace.
    ''' </summary>
    Friend Sub log(ByVal level As Integer, ByVal ex As Exception)
        If comLog?.Enabled Then
            MGlobal.comLog.WriteError(MGlobal.pdmpLoggingTagName, level, ex.ToString)
        End If
    End Sub
#End Region

#Region "PDMP Functions"
    ''' <summary>
    ''' Runs the "GetGenericPlmInterface" transaction and merges the reply fields into pOutput with
    ''' Update. pInput is only tested for Nothing. The result is True even when the alias is
    ''' missing, and False only after an exception.
    ''' </summary>
    Friend Function getGenericPlmInterface(ByVal pInput As IParameterList,
                                           ByVal pOutput As IParameterList) As Boolean
        Dim result As Boolean = False

        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 10)
            If Not pInput Is Nothing Then
                Dim pIn As IParameterList = pUtilities.GetXmlParameterList(transactionFile, "GetGenericPlmInterface", Nothing)
                If Not pIn Is Nothing Then
                    Dim pOut As IParameterList = pdmpConnector.InvokeMethod(pIn)
                    pOut.FieldCollection.getItemByName("GENERIC_PLM_INTERFACE")
                    pOutput.FieldCollection.Update(pOut.FieldCollection)
                End If
            End If
            result = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(10)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Sends the "showSearchTool" transaction wrapped in a new document. The reply is discarded and
    ''' pOutput is not written. The result is True unless an exception occurs.
    ''' </summary>
    Friend Function openPdmpToolForSearching(ByVal pInput As IParameterList,
                                             ByVal pOutput As IParameterList) As Boolean
        Dim result As Boolean = False

        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 10)
            If Not pInput Is Nothing Then
                Dim pIn As IParameterList = pUtilities.GetXmlParameterList(transactionFile, "showSearchTool", Nothing)
                If Not pIn Is Nothing Then
                    Dim pDocIn As IXPlmDocument = New CXPlmDocumentClass()
                    pDocIn.ParameterList = pIn
                    pdmpConnector.InvokeMethod(pDocIn)
                End If
            End If
            result = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(10)
        End Try

        Return result
    End Function
#End Region

#Region "Common functions"
    ''' <summary>
    ''' Nothing or "" gives False. A single character is True only when it is "1". A longer string
    ''' is True only when it equals "true" in any case. For example, "TRUE" gives True, while "yes",
    ''' " true" and "0" give False.
    ''' </summary>
    Friend Function GetBoolFromStringVal(ByVal booleanString As String) As Boolean
        Dim result As Boolean = False
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 10)
        log(10, "Input string: " & booleanString)
        If String.IsNullOrEmpty(booleanString) Then
            logEnd(10)
            Return result
        End If
        If Len(booleanString) = 1 Then
            If booleanString = "1" Then result = True
        Else
            If booleanString.ToLower = "true" Then result = True
        End If
        logEnd(10)

        Return result
    End Function
    ''' <summary>
    ''' Reads PDMPErrorSilent as a 32-bit integer. A missing value or one that cannot be parsed
    ''' silently gives 0.
    ''' </summary>
    Friend Function getErrorHandlerType() As Integer
        Dim result As Integer = 0
        Try
            Dim sErrHandlerType As String = xplmApp.GetProperty("PDMPErrorSilent")
            If Not String.IsNullOrEmpty(sErrHandlerType) Then
                result = System.Convert.ToInt32(sErrHandlerType)
            End If
        Catch ex As Exception

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Copies a fixed set of identifying fields into a new collection and logs it at level 1 as
    ''' XML, with no message line.
    ''' </summary>
    Sub DumpDocumentSmall(ByRef pDoc As IXPlmDocument, ByVal level As Long)
        Dim pFC As IFieldCollection = New CFieldCollection
        pFC.Update2(pDoc.ParameterList.FieldCollection.getItemByName("ModelName"))
        pFC.Update2(pDoc.ParameterList.FieldCollection.getItemByName("ModelLevel"))
        pFC.Update2(pDoc.ParameterList.FieldCollection.getItemByName("ModelType"))
        pFC.Update2(pDoc.ParameterList.FieldCollection.getItemByName("ModelRecursionFlag"))
        pFC.Update2(pDoc.ParameterList.FieldCollection.getItemByName("ModelIsDocumentFOP"))
        pFC.Update2(pDoc.ParameterList.FieldCollection.getItemByName("LinkType"))
        log(1, "", pFC)
    End Sub

    ''' <summary>
    ''' Pre-order dump of the tree. Each node is wrapped in logStart and logEnd, so nesting in the
    ''' log follows the depth of the tree.
    ''' </summary>
    Sub DumpDocumentSructureSmall(ByRef pDoc As IXPlmDocument, ByVal level As Long)
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 1)

        DumpDocumentSmall(pDoc, level)

        If Not IsNothing(pDoc.Children) Then
            For Each pdoc1 As IXPlmDocument In pDoc.Children
                DumpDocumentSructureSmall(pdoc1, level + 1)
            Next
        End If
        logEnd(1)
    End Sub

    ''' <summary>
    ''' Does nothing unless g_EdgeBarPageIdentifier has entries. It uses the active document when
    ''' none is passed, and returns early for models outside the vault or when connect fails. The
    ''' lite traversal result becomes the only child of an empty root document. That root is handed
    ''' to the add-in once for each page identifier. Every exception is swallowed.
    ''' </summary>
    Public Sub setDataTreeListView(ByVal pModelDoc As Object)
        Try
            If Not g_EdgeBarPageIdentifier Is Nothing _
                AndAlso g_EdgeBarPageIdentifier.Count > 0 Then

                If pModelDoc Is Nothing Then
                    pModelDoc = xplmSolidEdge.GetActiveDocument()
                End If
                Dim sModelFullName As String = xplmSolidEdge.GetFullName(pModelDoc)
                log(1, "FullName: " & sModelFullName)
                If Not modelInVault(sModelFullName) Then
                    log(2, "Open of (" & sModelFullName & ") from outside SW PDM")
                    Exit Sub
                End If
                If Not connect(sModelFullName) Then
                    log(2, "Connect(" & sModelFullName & ") fails")
                    Exit Sub
                End If
                ' No components or properties are read, and the CancelBelowParts filter stops the
                ' traversal below parts.
                Dim options As New SolidEdgeTraverseOptions
                With options
                    .Components = False
                    .Properties = False
                    .ShowProgressControl = True
                    .Level = 2 'top doc and subcomponents; a deeper level would open parts, so use Level 2
                    .Filter = New CFieldCollection
                    .Filter.AddField("CancelBelowParts", "true")
                End With
                Dim pxplmDoc As IXPlmDocument = xplmSolidEdge.TraverseModelLite(sModelFullName, options)

                Dim pXPlmDocInput As IXPlmDocument = New CXPlmDocument
                pXPlmDocInput.ParameterList = New CParameterList
                pXPlmDocInput.Children = New CXPlmDocumentCollection
                pXPlmDocInput.Children.Add(pxplmDoc)

                Dim pAddIn As Object = xplmSolidEdge.GetAddInObject("CyleRel.FenraTraAddIn")
                If pAddIn Is Nothing Then
                    messageboxhandler("CyleRel.FenraTraAddIn not found", "SOLIDWORKS PDM - CAD connector", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground)
                End If
                ' pAddIn.Object and SetDataTreeListView are late-bound calls resolved at run time
                ' on Object.
                Dim pXPlmAddIn As Object = pAddIn.Object
                For Each field As IField In g_EdgeBarPageIdentifier
                    pXPlmAddIn.SetDataTreeListView(pModelDoc, field.Value, pXPlmDocInput)
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Only existing files are checked. Each name in the IgnoredFolderNames structure of the
    ''' "IgnoreFolders" transaction is wrapped in backslashes and searched for as a case-sensitive
    ''' substring. For example, "Temp" matches "C:\Vault\Temp\a.par" but not "C:\Vault\temp\a.par".
    ''' A missing alias gives False; other errors are rethrown.
    ''' </summary>
    Public Function isFolderIgnored(ByVal strModelFullName As String) As Boolean
        isFolderIgnored = False

        Try
            If System.IO.File.Exists(strModelFullName) Then

                Dim pXPlmParams As XPlmComDataTypes.IParameterList = Nothing
                Try

                    pXPlmParams = pUtilities.GetXmlParameterList(transactionFile, "IgnoreFolders", Nothing)
                Catch ex As Exception

                End Try

                If (Not pXPlmParams Is Nothing) Then
                    Dim pXPlmStruct As XPlmComDataTypes.IStructure = pXPlmParams.getStructure("IgnoredFolderNames")
                    If (Not pXPlmStruct Is Nothing) Then

                        Dim strSW_PDM_FolderSeparator As String = "\"

                        For Each pXPlmField As XPlmComDataTypes.IField In pXPlmStruct.FieldCollection

                            Dim strFolderName As String = pXPlmField.StringValue
                            Dim strSearchPattern As String = String.Format("{0}{1}{2}", strSW_PDM_FolderSeparator, strFolderName, strSW_PDM_FolderSeparator)

                            isFolderIgnored = strModelFullName.Contains(strSearchPattern)

                            If (isFolderIgnored) Then
                                Exit For
                            End If
                        Next

                    End If

                End If
            End If

        Catch ex As Exception
            Throw
        End Try

        Return isFolderIgnored

    End Function

    ''' <summary>
    ''' Asks the add-in for its selection, using an empty document as input. The tree under each
    ''' selected document is flattened with Flat, and the flat list replaces the Children of the
    ''' reply. Nothing is returned for a null add-in or an empty selection.
    ''' </summary>
    Public Function getSelection(ByVal pAddin As Object) As IXPlmDocument
        Dim result As IXPlmDocument = Nothing
        Try
            If Not pAddin Is Nothing Then
                Dim pDocIn As IXPlmDocument = New CXPlmDocument
                Dim pSelection As IXPlmDocument = pAddin.GetSelectedDocuments(pDocIn)
                If Not pSelection Is Nothing AndAlso Not IsNothing(pSelection.Children) AndAlso
                    pSelection.Children.Count > 0 Then
                    Dim flatDocuments As IXPlmDocumentCollection = New CXPlmDocumentCollection
                    For Each document As IXPlmDocument In pSelection.Children
                        For Each pDoc As IXPlmDocument In document.Flat
                            flatDocuments.Add(pDoc)
                        Next
                    Next
                    pSelection.Children = flatDocuments
                    result = pSelection
                Else
                    result = Nothing
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
        Return result
    End Function

    ''' <summary>
    ''' A null result table means the call was cancelled; any table, even an empty one, means it was
    ''' not.
    ''' </summary>
    Public Function isInvokeCanceled(ByVal pResultTable As ITable) As Boolean
        Dim result As Boolean
        Try
            Dim cancel As Boolean = True
            If Not pResultTable Is Nothing Then
                cancel = False
            End If
            result = cancel
        Catch ex As Exception
            Throw
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Uses the active CAD document when pDispatch is Nothing; a failure to get it is ignored. It
    ''' then resolves the full name and checks it with isDocumentInVault2. No document, or an empty
    ''' full name, gives False.
    ''' </summary>
    Public Function isDocumentInVault1(ByVal pDispatch As Object) As Boolean
        Dim result As Boolean
        Try
            Dim inVault As Boolean = False
            Dim modelFullName As String = ""
            Dim hasModelFullName As Boolean = False
            If pDispatch Is Nothing Then
                Try
                    pDispatch = xplmSolidEdge.GetActiveDocument()
                Catch ex As Exception

                End Try
            End If
            If pDispatch IsNot Nothing Then
                modelFullName = xplmSolidEdge.GetFullName(pDispatch)
                If Not String.IsNullOrEmpty(modelFullName) Then
                    ' hasModelFullName means only that a full name was obtained; the vault check itself
                    ' follows.
                    hasModelFullName = True
                End If
            End If
            If hasModelFullName Then
                inVault = isDocumentInVault2(modelFullName)
            End If
            result = inVault
        Catch ex As Exception
            Throw
        End Try
        Return result
    End Function

    ''' <summary>
    ''' The vault views are fetched once by calling pdmpConnector.InvokeMethod directly, so
    ''' g_ContextIdentifier is not set and the reply is not logged. A root matches when the
    ''' upper-cased path contains the root followed by a separator. For example, root "C:\Vault"
    ''' matches "c:\vault\a.par". Nothing is cached when the alias is missing or the reply is
    ''' Nothing, so a later call tries again.
    ''' </summary>
    Public Function isDocumentInVault2(ByVal strModelFullName As String) As Boolean
        Dim result As Boolean
        Try
            Dim liFound As Boolean = False
            If Not String.IsNullOrEmpty(strModelFullName) Then
                If m_pViews Is Nothing Then
                    Dim pViewsDoc As IXPlmDocument = New CXPlmDocument
                    pViewsDoc.ParameterList = pUtilities.GetXmlParameterList(MGlobal.transactionFile, "getVaultViews", Nothing)
                    If pViewsDoc.ParameterList Is Nothing Then
                        Return False
                    End If
                    m_pViews = pdmpConnector.InvokeMethod(pViewsDoc)
                End If
                If m_pViews IsNot Nothing AndAlso m_pViews.ParameterList IsNot Nothing Then
                    Dim pRetStruct As IStructure = m_pViews.ParameterList.getStructure("Result")
                    If pRetStruct IsNot Nothing Then
                        For Each pField As IField In pRetStruct.FieldCollection
                            If pField.StringValue IsNot Nothing AndAlso
                                strModelFullName.ToUpper.Contains(String.Format("{0}{1}", pField.StringValue.ToUpper, IO.Path.DirectorySeparatorChar)) Then

                                liFound = True
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
            result = liFound
        Catch ex As Exception
            Throw
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Pre-order walk that sets ModelDoCaching to "true" and ModelRecursionFlag to "0" on every
    ''' node, overwriting flags written by _CheckRecursion. Unless the performance property is set,
    ''' nodes with ModelIsDocumentFOP "2" or "6" get their children replaced through SecondTraverse
    ''' before the walk descends, so the new children are visited too.
    ''' </summary>
    Friend Function CheckStructureForFOP(ByVal pDoc As IXPlmDocument) As Boolean
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 5)
        Dim result As Boolean = True

        Try
            If Not IsNothing(pDoc) Then
                Dim childName As String = pDoc.ParameterList.FieldCollection.getItemByName2("ModelName").ToLower

                Dim pFindField As IField
                pFindField = New CField
                pFindField.Name = "ModelDoCaching"
                pFindField.Value = "true"
                pDoc.ParameterList.FieldCollection.Update2(pFindField)

                pFindField = New CField
                pFindField.Name = "ModelRecursionFlag"
                pFindField.Value = "0"
                pDoc.ParameterList.FieldCollection.Update2(pFindField)

                If Not isAnnihilateInterPartForPerformance Then
                    If pDoc.ParameterList.FieldCollection.getItemByName2("ModelIsDocumentFOP") = "2" _
                        Or pDoc.ParameterList.FieldCollection.getItemByName2("ModelIsDocumentFOP") = "6" Then
                        SecondTraverse(pDoc)
                    End If
                End If

                ' The result is the And of all subtree results. This top level swallows its own
                ' exceptions without changing the result, while _CheckStructureForFOP returns
                ' False on an exception.
                If pDoc.Children IsNot Nothing Then
                    For Each doc As CXPlmDocument In pDoc.Children
                        result = result And _CheckStructureForFOP(doc)
                    Next
                End If
            End If
        Catch ex As Exception

        End Try
        logEnd(5)
        Return result
    End Function

    Private Function _CheckStructureForFOP(ByVal pDoc As IXPlmDocument) As Boolean
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 5)
        Dim result As Boolean = True

        Try
            If Not IsNothing(pDoc) Then
                Dim childName As String = pDoc.ParameterList.FieldCollection.getItemByName2("ModelName").ToLower

                Dim pFindField As IField
                pFindField = New CField
                pFindField.Name = "ModelDoCaching"
                pFindField.Value = "true"
                pDoc.ParameterList.FieldCollection.Update2(pFindField)

                pFindField = New CField
                pFindField.Name = "ModelRecursionFlag"
                pFindField.Value = "0"
                pDoc.ParameterList.FieldCollection.Update2(pFindField)

                If Not isAnnihilateInterPartForPerformance Then
                    If pDoc.ParameterList.FieldCollection.getItemByName2("ModelIsDocumentFOP") = "2" _
                        Or pDoc.ParameterList.FieldCollection.getItemByName2("ModelIsDocumentFOP") = "6" Then
                        SecondTraverse(pDoc)
                    End If
                End If

                If pDoc.Children IsNot Nothing Then
                    For Each doc As CXPlmDocument In pDoc.Children
                        result = result And _CheckStructureForFOP(doc)
                    Next
                End If
            End If
        Catch ex As Exception
            result = False
        End Try
        logEnd(5)
        Return result
    End Function

    ''' <summary>
    ''' Returns True at once when the performance property is set. Otherwise it traverses the
    ''' document's file three levels deep without starting the CAD application. iDoc's children are
    ''' replaced with the traversed ones, except that a child is dropped when its FOP flag is "4" or
    ''' "6" and it has iDoc among its own direct children. It returns False after any swallowed
    ''' exception.
    ''' </summary>
    Private Function SecondTraverse(ByVal iDoc As IXPlmDocument) As Boolean
        Dim result As Boolean = False
        Try
            'check for children covered by FOPs and add Child
            Dim options As SolidEdgeTraverseOptions = New SolidEdgeTraverseOptions
            With options
                .Level = 3
                .Properties = False
                .Components = False
                .ShowProgressControl = False
                .Filter = New CFieldCollection
                .Filter.AddField("NotStartSolidEdge", "true")
            End With

            If (isAnnihilateInterPartForPerformance) Then
                Return True
            End If

            Dim pXPlmDoc As IXPlmDocument = xplmSolidEdge.TraverseModel21(iDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName"), options)
            ' The old children are discarded before the new ones are added. If an exception occurs
            ' after this point, iDoc keeps only the children added so far.
            iDoc.Children = New CXPlmDocumentCollection
            If pXPlmDoc.Children IsNot Nothing Then
                For Each doc As CXPlmDocument In pXPlmDoc.Children
                    Dim childName As String = doc.ParameterList.FieldCollection.getItemByName2("ModelName").ToLower

                    If Not (doc.ParameterList.FieldCollection.getItemByName2("ModelIsDocumentFOP") = "4" _
                        Or doc.ParameterList.FieldCollection.getItemByName2("ModelIsDocumentFOP") = "6") _
                        OrElse Not isChildOf(iDoc.ParameterList.FieldCollection.getItemByName2("ModelName"), doc) Then

                        iDoc.Children.Add(doc)
                    End If
                Next
            End If


            result = True
        Catch ex As Exception

        End Try
        Return result
    End Function
#End Region

#Region "classes Initializations"
    ''' <summary>
    ''' Creates the WelriVik.LogManager once. If it is already enabled, it only notes that fact.
    ''' Otherwise it creates pUtilities and reads the XML configuration if needed, reads the log
    ''' properties and configures the logger. This is why initApplication calls it before any other
    ''' logging.
    ''' </summary>
    Public Function initLogging() As Boolean
        Dim result As Boolean = False
        Try
            If comLog Is Nothing Then
                MGlobal.comLog = New WelriVik.LogManager
            End If

            Dim mb As System.Reflection.MethodBase = Nothing
            mb = System.Reflection.MethodBase.GetCurrentMethod

            Dim alreadyInitializedMessage As String = Nothing

            If MGlobal.comLog?.Enabled Then
                alreadyInitializedMessage = "Log already Initialized"
            Else
                If MGlobal.pUtilities Is Nothing Then
                    MGlobal.pUtilities = New CXPlmUtilitiesClass
                    MGlobal.pUtilities.ReadXmlConfigurationFiles()
                End If

                Dim enableLog As String = MGlobal.pUtilities?.GetProperty("EnablePDMPLogging")
                Dim PDMPLogLevel As String = MGlobal.pUtilities?.GetProperty("PDMPLogLevel")
                Dim PDMPLogFile As String = MGlobal.pUtilities?.GetProperty("PDMPLogFile")
                Dim PDMPLogIncludeDate As String = MGlobal.pUtilities?.GetProperty("PDMPLogIncludeDate")
                Dim PDMPLogType As String = MGlobal.pUtilities?.GetProperty("PDMPLogType")

                Dim enabled As Boolean = False
                If Not String.IsNullOrEmpty(enableLog) Then
                    ' Convert.ToBoolean accepts only "true" or "false" in any case. A value such
                    ' as "1" throws; the exception is reported and the result is False.
                    enabled = System.Convert.ToBoolean(enableLog)
                End If

                Dim level As Integer = 0
                If Not String.IsNullOrEmpty(PDMPLogLevel) Then
                    level = System.Convert.ToInt32(PDMPLogLevel)
                End If

                If enabled Then
                    ' Logging that is enabled but has no log file returns True with the logger
                    ' left unconfigured.
                    If String.IsNullOrEmpty(PDMPLogFile) Then
                        result = True
                        Exit Try
                    End If

                    If String.IsNullOrEmpty(PDMPLogType) Then
                        PDMPLogType = "SharedXMLAppendLog"
                    End If

                    Dim fieldCollection As IFieldCollection = New CFieldCollection
                    fieldCollection.AddField("File", PDMPLogFile)
                    fieldCollection.AddField("Type", PDMPLogType)
                    fieldCollection.AddField("LogLevel", level)
                    fieldCollection.AddField("IncludeDate", PDMPLogIncludeDate)
                    fieldCollection.AddField("Title", System.Reflection.Assembly.GetExecutingAssembly().FullName)
                    fieldCollection.AddField("Version", String.Format("V.{0}", System.Reflection.Assembly.GetAssembly(GetType(CScriptEngine)).GetName.Version))
                    fieldCollection.AddField("UseSingletonLog", "true")

                    MGlobal.comLog.RegisterName(MGlobal.pdmpLoggingTagName, MGlobal.pdmpLoggingTagName)

                    MGlobal.comLog.Create2(fieldCollection)
                    alreadyInitializedMessage = "WelriVik was instantiated"
                End If
            End If

            ' When logging stayed disabled these calls do nothing, and the message is Nothing
            ' anyway.
            logStart(mb, 2) 'This is only an entry in log file
            log(3, alreadyInitializedMessage)

            logEnd(2)

            result = True
        Catch ex As Exception
            errorhandler(ex)
        End Try
        Return result
    End Function
#End Region

    ''' <summary>
    ''' The open-document collection maps full names (field names) to dispatch objects (field
    ''' values). The name lookup lower-cases both sides, so it ignores case. It returns Nothing for
    ''' an empty collection or an unknown name. Exceptions are rethrown to the caller.
    ''' </summary>
    Public Function getDispatchpointer(ByVal pOpenDocs As IFieldCollection,
                                       strModelFullName As String) As Object
        Dim result As Object
        Dim sFieldName As String
        Try
            result = Nothing
            If Not IsNothing(pOpenDocs) AndAlso pOpenDocs.Count > 0 Then
                sFieldName = strModelFullName.ToLower
                For Each field As IField In pOpenDocs
                    If field.Name.ToLower = sFieldName Then
                        result = field.Value
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            Throw
        End Try

        Return result
    End Function

End Module
