Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports ZenbeTra

Module MainModule
    Const gcFileListTransactionName = "FileOpenerDefinition"
    Private pUtilities As XPlmComConnector.CXPlmUtilities = New XPlmComConnector.CXPlmUtilities
    Private silentMode As Boolean = True 'False -> Give back a msgbox for errors
    Private DebugModus As Boolean = False 'If True -> Write detailed debug information to the log file
    ''' <summary>
    ''' This stays Nothing until getExtensionCADDict fills it on its first call.
    ''' </summary>
    Private gExtensionCadDict As Dictionary(Of String, String) = Nothing

    <STAThread()>
    Sub Main()
        Try
            Console.WriteLine("")
            Console.WriteLine(">>> GaltaRia Start ...")
            Console.WriteLine("")
            pUtilities = New XPlmComConnector.CXPlmUtilities
            ' Configuration must be read before any GetXmlParameterList call and before
            ' WriteDebugLog, which takes its folder from the LocalWorkDir property.
            pUtilities.ReadXmlConfigurationFiles()
            'Get executionsParameter from Parent-App
            Dim args() As String
            Dim commandLineArgs As Dictionary(Of String, String) = New Dictionary(Of String, String)
            args = System.Environment.GetCommandLineArgs
            ' Index 0 holds the executable path, so parameters start at 1.
            For i = 1 To args.Count - 1
                ' Only the text between the first and second "=" becomes the value, so "A=b=c"
                ' yields key "A" with value "b". Keys are matched case-sensitively, so "cadsystem"
                ' is not "CADSYSTEM".
                Dim parameterList() As String = args(i).Split(New Char() {"="c})
                ' The first occurrence of a name wins. Later duplicates are only logged and
                ' dropped.
                If Not commandLineArgs.ContainsKey(parameterList(0)) Then
                    If parameterList.Count > 1 Then
                        commandLineArgs.Add(parameterList(0), parameterList(1))
                    Else
                        commandLineArgs.Add(parameterList(0), Nothing)
                    End If
                Else
                    WriteDebugLog("WARNING", "Double parameter name. Parameter '" & args(i) & "' will be ignored.", "Main")
                End If
            Next
            If commandLineArgs.ContainsKey("SILENTMODE") Then
                If commandLineArgs.Item("SILENTMODE") IsNot Nothing AndAlso commandLineArgs.Item("SILENTMODE").ToUpper = "FALSE" Then silentMode = False
            End If
            ' The presence of CADSYSTEM alone selects the single-document path. Without it every
            ' argument is treated as a file list entry.
            If commandLineArgs.ContainsKey("CADSYSTEM") Then
                '1st use-case: Callback library handles single files - most recommended callback use-case
                Invoke(commandLineArgs)
            Else
                '2nd use-case: Callback library handles list of files
                'this use-case is designed for callbacks that handle lists of files
                'and is the optional sequence for bulk open
                'this use-case is used for example for opening files in CABINET-viewer
                InvokeFileList(commandLineArgs)
            End If
        Catch ex As Exception
            ' Errors escaping to this point are only logged, never shown.
            WriteDebugLog("ERROR", ex.ToString, "Invoke")
        End Try
    End Sub 'end of main

    ''' <summary>
    ''' Entry point for single file call: read necessary information from configuration file, then choose
    ''' CAD-specific real entry point for invocation
    ''' </summary>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    Sub Invoke(ByVal args As Dictionary(Of String, String)) 'args(CADSYSTEM)=Cadsystem;args(SCRIPTENGINEPROGID)=Scriptengine Progid;args(METHODENAME)=Methode der Scriptengine
        Try
            'Initialize Fields
            Dim cadsystem As String = String.Empty
            Dim method As String = String.Empty
            Dim scriptEngineProgID As String = String.Empty
            Dim cadIdentifier As String = String.Empty
            Dim pInput As XPlmComDataTypes.CParameterList = New XPlmComDataTypes.CParameterList

            '1.Check commandline arguments
            'Do Cadsystem specific Input (Commandline argumets could overwrite config-settings)
            If Not args.ContainsKey("CADSYSTEM") Then MsgBox("Missing argument CADSYSTEM", MsgBoxStyle.Critical) : Exit Sub
            If Not args.ContainsKey("METHODENAME") Then MsgBox("Missing argument METHODENAME", MsgBoxStyle.Critical) : Exit Sub
            'Do SCRIPTENGINEPROGID specific Input (Commandline argumets could but should not overwrite config-settings)
            If args.ContainsKey("SCRIPTENGINEPROGID") Then scriptEngineProgID = args("SCRIPTENGINEPROGID")
            'All other commandline arguments will be handed to the macro

            '2.Identify Cadsystem / Load Cadspecific configurationset
            'Load configuration set
            cadsystem = args("CADSYSTEM")
            method = args("METHODENAME")
            Dim config As XPlmComDataTypes.CParameterList = pUtilities.GetXmlParameterList("GaltaRiaConfig.xml", "BasicConfiguration", Nothing)
            If config Is Nothing Then
                ' These configuration message boxes appear even in silent mode, because they do
                ' not check silentMode.
                MsgBox(String.Format("Can't find BasicConfiguration Transaction in GaltaRiaConfig.xml for ""CADSYSTEM={0}""", cadsystem)) : Exit Sub
            Else
                'Set DebugModus
                If config.FieldCollection IsNot Nothing AndAlso config.FieldCollection.getItemByName2("EnableGaltaRiaLogging") = "1" Then DebugModus = True
            End If

            'Get Cadidentifier
            cadIdentifier = GetCadIdentifier(cadsystem, config)
            ' GetCadIdentifier returns "" both for no match and for an error, so this single test
            ' covers both cases.
            If cadIdentifier.Length = 0 Then MsgBox(String.Format("Can't find CAD ID in GaltaRiaConfig.xml for ""CADSYSTEM={0}""", cadsystem)) : Exit Sub
            Dim cadConfig As XPlmComDataTypes.CStructure = config.StructureCollection.getItemByName(cadIdentifier)
            If cadConfig Is Nothing Then
                MsgBox(String.Format("Can't find Load-Configuration in GaltaRiaConfig.xml for ""CADSYSTEM={0}""", cadsystem)) : Exit Sub
            End If

            'Prepare Inputpaameters for call
            For Each item As KeyValuePair(Of String, String) In args
                ' Every command-line argument is forwarded, including CADSYSTEM, METHODENAME and
                ' SILENTMODE.
                pInput.FieldCollection.AddField(item.Key, item.Value)
            Next
            ' A non-blank SCRIPTENGINEPROGID from the command line takes precedence over the
            ' configured one. A blank or whitespace value counts as absent.
            If String.IsNullOrWhiteSpace(scriptEngineProgID) Then scriptEngineProgID = cadConfig.FieldCollection.getItemByName2("ScriptEngineProgID")
            ' InvokeMode is compared case-insensitively. An unrecognised mode does nothing and
            ' reports nothing.
            If cadConfig.FieldCollection.getItemByName2("InvokeMode").ToUpper = "D" Then 'Direct call via CadConnector/AddIn (Only CAD Systems which uses FenraTraComDataTypes-Assembly are allowed)
                Dim connectorProgID As String = cadConfig.FieldCollection.getItemByName2("ConnectorProgID")
                Dim addinProgID As String = cadConfig.FieldCollection.getItemByName2("AddinProgID")
                InvokeViaCadConnector(connectorProgID, addinProgID, scriptEngineProgID, method, pInput)
            ElseIf cadConfig.FieldCollection.getItemByName2("InvokeMode").ToUpper = "CS" Then
                'Start via FenraTraComService (FenraTraComServicexxxConnector.dll is needed for Loading
                InvokeViaComService(pInput)
            ElseIf cadConfig.FieldCollection.getItemByName2("InvokeMode").ToUpper = "CSRM" Then
                'Start via FenraTraComService (XPlmComDataTypes.dll and FenraTraComService.exe is needed for Loading)
                InvokeViaComServiceRunMacro(scriptEngineProgID, method, pInput)
            ElseIf cadConfig.FieldCollection.getItemByName2("InvokeMode").ToUpper = "XURM" Then
                'Start via FenraTraComUtilities
                InvokeViaFenraTraUtiltiesRunMacro(scriptEngineProgID, method, pInput)
            ElseIf cadConfig.FieldCollection.getItemByName2("InvokeMode").ToUpper = "TCPIP" Then
                'Start via TcpIp
                InvokeViaTcpIP(cadConfig, args)
            Else
                'Other InvokeModes are not supported yet
            End If

        Catch ex As Exception
            WriteDebugLog("ERROR", ex.ToString, "Invoke")
            If silentMode = False Then MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Direct call of the macro via the CAD connector and its addin
    ''' </summary>
    Private Sub InvokeViaCadConnector(ByVal cadConnectorProgID As String, ByVal cadAddinProgID As String, ByVal cadScriptEngineProgID As String, ByVal targetMethodName As String, ByRef pInput As XPlmComDataTypes.CParameterList)
        Try
            Dim cadConnector As Object
            Dim cadAddin As Object
            Dim pOutput As XPlmComDataTypes.CParameterList = New XPlmComDataTypes.CParameterList
            Try
                ' The inner exception is kept so the log shows why the COM object could not be
                ' created.
                cadConnector = CreateObject(cadConnectorProgID)
            Catch ex As Exception
                Throw New Exception("Initialization of CAD Connector Failed." & vbCrLf & vbCrLf & String.Format("Unable to initialize ActiveX-Component '{0}'. Is the Integration installed correctly?", cadConnectorProgID), ex)
            End Try

            ' ProgIDs are compared exactly, including case. Any other connector falls through to
            ' the generic RunMacro2 branch.
            If cadConnectorProgID = "FenraTraComSolidWorksConnector.CSolidWorks" Then
                ' The SolidWorks add-in is looked up by class ID. If it is not loaded yet, the DLL
                ' registered for that class ID is loaded and the lookup is repeated.
                Dim classID As String = MUtilities.GetClassIDFromProgID(cadAddinProgID)
                cadAddin = cadConnector.GetAddinObject(classID)
                If cadAddin Is Nothing Then
                    'Addin not loaded yet -> load it
                    Dim dllPath As String = MUtilities.GetDLLPathFromClassID(classID)
                    If Not File.Exists(dllPath) Then
                        MsgBox(String.Format("Error finding Addin ""{0}"" on location ""{1}""", cadAddinProgID, dllPath)) : Exit Sub
                    End If
                    cadConnector.LoadAddins2(dllPath)
                    cadAddin = cadConnector.GetAddinObject(classID)
                End If
                If DebugModus Then WriteDebugLog("INFO", String.Format("RunMacro Info: {0} ProgID: {1}{0} Method: {2}{0} pInput: {3}", vbCrLf, cadScriptEngineProgID, targetMethodName, pInput.toString), "")
                cadAddin.RunMacro(cadScriptEngineProgID, targetMethodName, pInput, pOutput)
            ElseIf cadConnectorProgID = "FenraTraAutoCADConnector.CAutoCAD" Then
                Dim cmdString As String = String.Empty
                Dim inputXml As String = pInput.toXMLString
                Dim docField As XPlmComDataTypes.IField = Nothing
                Dim newDocField As XPlmComDataTypes.IField = Nothing
                ' The layout is "FenraTraReciever", CR, script engine ProgID, CR, method name
                ' immediately followed by the XML, then two CRs. For engine "E", method "M" and
                ' XML "<x/>" this gives "FenraTraReciever\rE\rM<x/>\r\r".
                cmdString = String.Format("{0}{1}{2}{1}{3}{4}{1}{1}", "FenraTraReciever", vbCr, cadScriptEngineProgID, targetMethodName, inputXml)
                ' Above 2000 characters the string is rebuilt without T_DOC_DAT.DOC_NAME. The
                ' rebuilt string is not checked against the limit again.
                If cmdString.Length > 2000 Then
                    'Command string too long -> send it without the document name
                    Dim shortInput As XPlmComDataTypes.CParameterList = pInput.clone
                    shortInput.FieldCollection.RemoveByName("T_DOC_DAT.DOC_NAME")
                    cmdString = String.Format("{0}{1}{2}{1}{3}{4}{1}{1}", "FenraTraReciever", vbCr, cadScriptEngineProgID, targetMethodName, shortInput.toXMLString)
                End If
                cadConnector.InitAutoCADNET()
                If DebugModus Then WriteDebugLog("INFO", String.Format("CMD String Info: {0} cmdString: {1}", vbCrLf, cmdString), "")
                ' With no document open, a drawing is created only to receive the command and is
                ' closed again afterwards. Otherwise the command goes to the active document,
                ' which is left open.
                If CType(cadConnector.GetOpenDocumentsNET(), XPlmComDataTypes.IFieldCollection) Is Nothing Then
                    If DebugModus Then WriteDebugLog("INFO", "No open AutoCAD Document. Open one.", "")
                    newDocField = cadConnector.CreateDrawingNET(Nothing)
                    docField = newDocField
                End If
                If docField Is Nothing Then
                    docField = cadConnector.GetActiveDocumentNET()
                End If
                cadConnector.SendCommandNET(cmdString, docField.Value)
                If newDocField IsNot Nothing Then
                    cadConnector.CloseNET(newDocField.Value)
                End If
            ElseIf cadConnectorProgID = "FenraTraSolidEdgeConnector.CSolidEdge" Then
                ' Only this add-in ProgID is called through the connector. For any other value the
                ' macro runs through a fresh CXPlmUtilities, and cadAddinProgID is not used
                ' further.
                If cadAddinProgID = "CyleRel.FenraTraAddIn" Then
                    cadConnector.GetAddInObject("CyleRel.FenraTraAddIn").[Object].RunMacro(cadScriptEngineProgID, targetMethodName, pInput, pOutput)
                Else
                    Dim utilities As XPlmComConnector.CXPlmUtilities = New XPlmComConnector.CXPlmUtilities
                    If DebugModus Then WriteDebugLog("INFO", String.Format("RunMacro Info: {0} ProgID: {1}{0} Method: {2}{0} pInput: {3}", vbCrLf, cadScriptEngineProgID, targetMethodName, pInput.toString), "")
                    utilities.RunMacro(cadScriptEngineProgID, targetMethodName, pInput, pOutput)
                End If
            Else
                cadAddin = cadConnector.GetAddinObject(cadAddinProgID)
                If DebugModus Then WriteDebugLog("INFO", String.Format("RunMacro Info: {0} ProgID: {1}{0} Method: {2}{0} pInput: {3}", vbCrLf, cadScriptEngineProgID, targetMethodName, pInput.toString), "")
                cadAddin.RunMacro2(cadScriptEngineProgID, targetMethodName, pInput, pOutput)
            End If
        Catch ex As Exception
            WriteDebugLog("ERROR", ex.ToString, "InvokeViaCadConnector")
            If silentMode = False Then MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Call of the macro via FenraTraComService
    ''' </summary>
    Private Sub InvokeViaComServiceRunMacro(ByVal cadScriptEngineProgID As String, ByVal targetMethodName As String, ByRef pInput As XPlmComDataTypes.CParameterList)
        Dim globalService As XPlmComService.CGlobalService = Nothing
        Try
            Dim pOutput As XPlmComDataTypes.CParameterList = New XPlmComDataTypes.CParameterList
            globalService = New XPlmComService.CGlobalService
            If DebugModus Then WriteDebugLog("INFO", String.Format("RunMacro Info: {0} ProgID: {1}{0} Method: {2}{0} pInput: {3}", vbCrLf, cadScriptEngineProgID, targetMethodName, pInput.toString), "")
            globalService.RunMacro(cadScriptEngineProgID, targetMethodName, pInput, pOutput)
        Catch ex As Exception
            WriteDebugLog("ERROR", ex.ToString, "InvokeViaComServiceRunMacro")
            If silentMode = False Then MsgBox(ex.Message)
        Finally
            ' This drops the reference to the service object whether or not RunMacro succeeded.
            globalService = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Call of the macro via FenraTraComConnector utilities
    ''' </summary>
    Private Sub InvokeViaFenraTraUtiltiesRunMacro(ByVal cadScriptEngineProgID As String, ByVal targetMethodName As String, ByRef pInput As XPlmComDataTypes.CParameterList)
        Try
            Dim utilities As XPlmComConnector.CXPlmUtilities
            Dim pOutput As XPlmComDataTypes.CParameterList = New XPlmComDataTypes.CParameterList
            utilities = New XPlmComConnector.CXPlmUtilities
            ' This is a separate instance from pUtilities, so it reads the configuration files
            ' itself.
            utilities.ReadXmlConfigurationFiles()
            If DebugModus Then WriteDebugLog("INFO", String.Format("RunMacro Info: {0} ProgID: {1}{0} Method: {2}{0} pInput: {3}", vbCrLf, cadScriptEngineProgID, targetMethodName, pInput.toString), "")
            utilities.RunMacro(cadScriptEngineProgID, targetMethodName, pInput, pOutput)
        Catch ex As Exception
            WriteDebugLog("ERROR", ex.ToString, "InvokeViaFenraTraUtiltiesRunMacro")
            If silentMode = False Then MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Load the document via the FenraTraComService wrapper
    ''' </summary>
    Private Sub InvokeViaComService(ByRef pInput As Object)
        Try
            Dim documentLoader As Object = CreateObject("FenraTraComServiceWrapper.CDocumentLoader")
            If DebugModus Then WriteDebugLog("INFO", String.Format("LoadDocument Info: {0} pInput: {1}", vbCrLf, pInput.ToString), "")
            ' pInput is late bound here, and only its FieldCollection is passed on.
            documentLoader.LoadDocument(pInput.FieldCollection)
        Catch ex As Exception
            WriteDebugLog("ERROR", ex.ToString, "InvokeViaComService")
            If silentMode = False Then MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Get the CAD identifier for the given CAD system from the structure CAD_SYSTEM_MAPPING
    ''' </summary>
    Private Function GetCadIdentifier(ByVal cadsystemFromPlm As String, ByRef config As Object) As Object
        Dim cadIdentifier As Object
        Try
            cadIdentifier = ""
            ' The field name is matched case-insensitively and the first match wins. A missing
            ' CAD_SYSTEM_MAPPING structure raises here and ends as "".
            For Each field As XPlmComDataTypes.CField In config.StructureCollection.getItemByName("CAD_SYSTEM_MAPPING").FieldCollection
                If field.Name.ToUpper = cadsystemFromPlm.ToUpper Then
                    cadIdentifier = field.Value
                    Exit For
                End If
            Next
        Catch ex As Exception
            WriteDebugLog("ERROR", ex.ToString, "GetCadIdentifier")
            If silentMode = False Then MsgBox(ex.Message)
            cadIdentifier = ""
        End Try
        Return cadIdentifier
    End Function

    ''' <summary>
    ''' Write a line to the log file in the local work directory
    ''' </summary>
    Public Sub WriteDebugLog(ByVal logLevel As String, ByVal logMessage As String, Optional ByVal modul As String = "")
        Try
            Dim logFormat As String = "Level: {0} - DateTime: {1} - Modul: {2} - Message: {3}"
            ' The log file is LocalWorkDir\GaltaRia\Log\GaltaRia.log, and new lines are appended
            ' to it.
            Dim logDir As String = Path.Combine(pUtilities.GetProperty("LocalWorkDir"), "GaltaRia\Log")
            If Not Directory.Exists(logDir) Then
                Directory.CreateDirectory(logDir)
            End If
            Dim logFile As String = Path.Combine(logDir, "GaltaRia.log")
            If modul.Length = 0 Then modul = "Global"
            Using writer As StreamWriter = New StreamWriter(logFile, True)
                Dim logLine As String = String.Format(logFormat, logLevel, Now.ToString, modul, logMessage)
                Console.WriteLine(logLine)
                writer.WriteLine(logLine)
                writer.Flush()
                writer.Close()
            End Using
        Catch ex As Exception
            ' Logging failures never propagate. They go to the console and, when not silent, to a
            ' message box.
            If silentMode = False Then MsgBox(String.Format("Error on writing debug information: {0}", ex.ToString))
            Console.WriteLine(String.Format("Error on writing debug information: {0}", ex.ToString))
        End Try
    End Sub

    ''' <summary>
    ''' Start a call to a namespace-specific FileList opener
    ''' </summary>
    ''' <param name="imFileList">dictionary containing files for that file list to be opened (
    ''' parameter name is expected to be 'FILELIST.FILEx' with x starting with 1 and incremented by one
    ''' </param>
    ''' <remarks></remarks>
    Sub InvokeFileList(ByVal imFileList As Dictionary(Of String, String))
        Try
            'read configured CAD-specific call information
            Dim lConfig As XPlmComDataTypes.IParameterList = pUtilities.GetXmlParameterList("GaltaRiaConfig.xml", gcFileListTransactionName, Nothing)
            If lConfig Is Nothing Then
                MsgBox("Can't find transaction '" & gcFileListTransactionName & "' in GaltaRiaConfig.xml") : Exit Sub
            Else
                'Set DebugModus
                If Not lConfig.FieldCollection Is Nothing AndAlso lConfig.FieldCollection.getItemByName2("EnableGaltaRiaLogging") = "1" Then DebugModus = True
            End If

            'get cad-system dedicated list of opening CAD-system for given namespaces in given file list
            Dim lCADFileDict As New Dictionary(Of String, List(Of String))
            'get for each parameter its namespace:
            For Each lParameterName As String In imFileList.Keys
                ' Keys are the raw arguments up to the first "=". A bare file path argument
                ' arrives here as a key with no value, and it is the key, not the value, that is
                ' grouped per CAD and handed to the script.
                Dim lExtension As String = pUtilities.GetExtension(lParameterName)
                If Not String.IsNullOrEmpty(lExtension) Then
                    ' now check if this parameter is namespace "APP" -> ignore
                    If Not lParameterName.EndsWith(".exe", StringComparison.CurrentCultureIgnoreCase) Then
                        'get CAD if not namespace APP
                        Dim lExtensionCADDict = getExtensionCADDict(lConfig)
                        lExtension = lExtension.ToUpper
                        ' Extensions and CAD names are both upper case here, which is why the
                        ' literals compared below are upper case.
                        If lExtensionCADDict.ContainsKey(lExtension) AndAlso Not String.IsNullOrEmpty(lExtensionCADDict(lExtension)) Then
                            Dim lCAD As String = lExtensionCADDict(lExtension).ToUpper

                            If DebugModus Then WriteDebugLog("INFO", "CAD '" & lCAD & "' found for extension '" & lExtension & "' of parameter '" & lParameterName & "'", "InvokeFileList")

                            If lCADFileDict.ContainsKey(lCAD) Then
                                'add filepath to file list of identified cad
                                lCADFileDict(lCAD).Add(lParameterName)
                            Else
                                'add new entry for cad and add in list first filepath
                                lCADFileDict.Add(lCAD, New List(Of String))
                                'add the file path in the list with parameter names
                                lCADFileDict(lCAD).Add(lParameterName)
                            End If
                        Else
                            If DebugModus Then WriteDebugLog("INFO", "No CAD found for extension '" & lExtension & "' of parameter '" & lParameterName & "'. -> Ignore", "InvokeFileList")
                        End If
                    End If
                Else
                    If DebugModus Then WriteDebugLog("INFO", "No extension found for parameter '" & lParameterName & "'. -> Ignore.", "InvokeFileList")
                End If
            Next
            'now call cad dedicated file list handler with file list for given namespace
            For Each lCAD In lCADFileDict.Keys
                ' Only GT_FENRATRA and GT have a handler. Files mapped to any other CAD are only
                ' traced.
                If lCAD = "GT_FENRATRA" OrElse lCAD = "GT" Then
                    'handle files of namespace GT
                    handleGT(lCADFileDict(lCAD), lCAD, lConfig)
                Else
                    'else can other CAD be treated here
                    If DebugModus Then WriteDebugLog("TRACE", "No structure found for CAD '" & lCAD & "' in transaction '" & gcFileListTransactionName & " in file 'GaltaRiaConfig.xml'. Cannot handle associated file extensions.", "InvokeFileList")
                End If
            Next

        Catch ex As Exception
            ' Like the other handlers, this one always logs the error.
            WriteDebugLog("ERROR", ex.ToString, "InvokeFileList")
            If silentMode = False Then MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Main-entrypoint for CAD-specific openers
    ''' </summary>
    ''' <param name="cadConfig"></param>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    Private Sub InvokeViaTcpIP(ByVal cadConfig As XPlmComDataTypes.IStructure, ByVal args As Dictionary(Of String, String))
        Try

            'Load framework informations (field collection) from TCP/IP lighweight framework
            Dim fc As XPlmComDataTypes.CFieldCollection = New XPlmComDataTypes.CFieldCollection
            Dim pOutput As XPlmComDataTypes.CParameterList = New XPlmComDataTypes.CParameterList

            'Clientconfig to server
            Dim port As Integer = Integer.Parse(cadConfig.FieldCollection.getItemByName2("SocketID"))

            'Client
            Using client As ZenbeTra.Networking.Connection.IXPlmConnection = ZenbeTra.Networking.TcpIp.FenraTraTcpIpClient.Connect("localhost", port, ZenbeTra.Networking.Connection.XPlmConnectionStyles.Request_Response)

                For Each item As String In args.Keys 'Sending commandline arguments of client callback
                    fc.AddField(item, args(item))
                Next

                Console.WriteLine("=========== GaltaRia Invoke ============================")
                Console.Write(fc.toString)
                Console.WriteLine("==================================================================")
                Console.WriteLine()

                ' pOutput first carries the request built from the arguments, and is later
                ' replaced by the parsed reply.
                pOutput.FieldCollection.Update(fc)

                'Sending parameter-List
                client.Send(pOutput.toXMLString)

                Dim timer As Stopwatch = New Stopwatch
                timer.Start()

                'Reply of server
                Dim data As ZenbeTra.Networking.Connection.FenraTraDataContainer = client.GetAndRemoveData

                ' The reply is polled every 500 ms until it arrives. After 300 seconds, which is
                ' roughly 600 polls, a "Timeout" exception ends the call.
                While data Is Nothing
                    Thread.Sleep(500)
                    If timer.Elapsed.TotalSeconds >= 300 Then Throw New Exception("Timeout")

                    data = client.GetAndRemoveData
                End While

                ' Data that is not a message is ignored.
                If data.IsMessage Then
                    pOutput = pUtilities.GetXmlParameterListFromXMLString3(data.Message, "Parameter", Nothing)

                    Console.WriteLine()
                    Console.WriteLine("~~~~~~~~~~ Result  begin ~~~~~~~~~~~~~")
                    Console.WriteLine(pOutput.toString)
                    Console.WriteLine("~~~~~~~~~~ Result    end ~~~~~~~~~~~~~")
                    Console.WriteLine()
                End If

            End Using
        Catch e As Exception
            Console.WriteLine(e.ToString)
            ' Only the message is carried on. Invoke's handler logs it and shows it when not in
            ' silent mode.
            Throw New Exception(e.Message) 'Exceptions will be throw and cached on top level
        End Try
    End Sub

    ''' <summary>
    ''' gExtensionCADDict is the file extension 2 CAD dictionary. It is initialized on first call.
    ''' </summary>
    ''' <remarks></remarks>
    Private Function getExtensionCADDict(ByVal imConfig As XPlmComDataTypes.IParameterList) As Dictionary(Of String, String)
        ' The map is built on the first call only. Later calls ignore imConfig, and a Nothing
        ' config caches an empty map.
        If gExtensionCadDict Is Nothing Then
            gExtensionCadDict = New Dictionary(Of String, String)
            'read config for extension-2-cad mapping
            If imConfig IsNot Nothing Then
                Dim lStructure As XPlmComDataTypes.IStructure = imConfig.getStructure("FileExtensionCADMapping")
                For Each lField As XPlmComDataTypes.IField In lStructure.FieldCollection
                    Dim lKey As String = lField.Name
                    Dim lValue As String = lField.Value
                    ' Entries with an empty name or value are skipped and logged.
                    If Not String.IsNullOrEmpty(lKey) And Not String.IsNullOrEmpty(lValue) Then
                        lKey = lKey.Trim.ToUpper
                        lValue = lValue.Trim.ToUpper
                        ' Names and values are trimmed and upper-cased, so ".prt" and ".PRT"
                        ' collide and the later entry overwrites the earlier one.
                        If gExtensionCadDict.ContainsKey(lKey) Then
                            gExtensionCadDict(lKey) = lValue
                        Else
                            gExtensionCadDict.Add(lKey, lValue)
                        End If
                    Else
                        If DebugModus Then WriteDebugLog("ERROR", "Wrong entry in transaction '" & gcFileListTransactionName & " in file 'GaltaRiaConfig.xml' in structure 'FileExtensionCADMapping': " & lField.toString, "getExtensionCADDict")
                    End If
                Next
            End If
        End If
        Return gExtensionCadDict
    End Function
    ''' <summary>
    ''' handle files of NAMESPACE GT.
    ''' </summary>
    ''' <param name="imFileList"></param>
    ''' <param name="imCAD"></param>
    ''' <param name="imConfig"></param>
    ''' <remarks></remarks>
    Private Sub handleGT(ByVal imFileList As List(Of String), ByVal imCAD As String, ByVal imConfig As XPlmComDataTypes.IParameterList)
        If DebugModus Then WriteDebugLog("TRACE", "Start handleGTOpenInTool imCAD = '" & imCAD & "'", "handleGTOpenInTool")
        ' An empty or Nothing list does nothing besides the trace lines.
        If Not imFileList Is Nothing AndAlso imFileList.Count > 0 Then
            'CAD is GT. Get Initscript for GT from CADSystemPaths
            Dim lInitScriptField As XPlmComDataTypes.IField = imConfig.getFieldFromStructureCollection("initscript", imCAD)
            Dim lWaitTimeBetweenFilesField As XPlmComDataTypes.IField = imConfig.getFieldFromStructureCollection("initWaitSecondsBetweenFiles", imCAD)
            Dim lWaitSecondsBetweenFiles As Integer = 0
            Dim lWaitTimeBetweenFiles As Integer = 0
            If lWaitTimeBetweenFilesField IsNot Nothing Then
                If Integer.TryParse(lWaitTimeBetweenFilesField.StringValue, lWaitSecondsBetweenFiles) Then
                    ' This converts seconds to milliseconds, e.g. 3 becomes 3000. A missing or
                    ' non-numeric value means no wait.
                    lWaitTimeBetweenFiles = lWaitSecondsBetweenFiles * 1000 'convert seconds 2 milli seconds
                End If
            End If
            Dim lMethodField As XPlmComDataTypes.IField = imConfig.getFieldFromStructureCollection("method", imCAD)
            Dim lFilesAtOnceField As XPlmComDataTypes.IField = imConfig.getFieldFromStructureCollection("filesAtOnce", imCAD)

            If lInitScriptField IsNot Nothing AndAlso Not String.IsNullOrEmpty(lInitScriptField.Value) Then
                Dim initScript As String = lInitScriptField.Value
                initScript = initScript.Trim
                ' A relative script path is resolved against the executable's folder. A rooted
                ' path is kept as is by Path.Combine.
                initScript = Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), initScript)
                If New FileInfo(initScript).Exists Then

                    Dim lSingleCADMethodName As String = ""
                    ' GT_FENRATRA needs a method, sent as "method?" in front of the file, e.g.
                    ' Open?"C:\x y.prt". For GT the prefix stays empty and the argument is just
                    ' the quoted path.
                    If "GT_FENRATRA".Equals(imCAD) Then
                        If lMethodField IsNot Nothing AndAlso Not String.IsNullOrEmpty(lMethodField.Value) Then
                            lSingleCADMethodName = lMethodField.Value.trim
                            lSingleCADMethodName &= "?"
                        Else
                            If DebugModus Then WriteDebugLog("ERROR", "'method' not found for CAD '" & imCAD & "' in transaction '" & gcFileListTransactionName & "'. Cannot handle associated files.", "handleGTOpenInTool")
                            If DebugModus Then WriteDebugLog("TRACE", "End handleGTOpenInTool", "handleGTOpenInTool")
                            Exit Sub
                        End If
                    End If
                    'filesAtOnce:false (default behaviour of GT_FENRATRA: one file per call)
                    Dim lIsFilesAtOnce As Boolean = False
                    If lFilesAtOnceField IsNot Nothing AndAlso Not String.IsNullOrEmpty(lFilesAtOnceField.Value) Then
                        ' Only "true" or "false" in any case parse. Anything else leaves one call
                        ' per file.
                        Boolean.TryParse(lFilesAtOnceField.Value, lIsFilesAtOnce)
                    End If
                    Dim lCounter As Integer = 1
                    Dim lStrArgument As String = ""
                    Dim lStrCMD As String = ""
                    For Each lFile As String In imFileList
                        ' Each path is quoted so that spaces survive the shell command line.
                        lFile = """" & lFile & """" 'Avoid problem with spaces in path
                        ' In files-at-once mode only the first file gets the method prefix. Later
                        ' files are appended with "?" for GT_FENRATRA or a space for GT, e.g.
                        ' Open?"a.prt"?"b.prt".
                        If lIsFilesAtOnce And lCounter > 1 Then
                            If "GT_FENRATRA".Equals(imCAD) Then
                                lStrArgument &= "?" & lFile
                            Else
                                lStrArgument &= " " & lFile
                            End If
                        Else
                            lStrArgument = String.Format("{0}{1}", lSingleCADMethodName, lFile)
                        End If
                        If Not lIsFilesAtOnce Then
                            lStrCMD = """" & initScript & """" & " " & lStrArgument
                            ' The wait applies between calls, never before the first one.
                            If lCounter > 1 And lWaitTimeBetweenFiles > 0 Then
                                If DebugModus Then WriteDebugLog("TRACE", "Wait '" & lWaitTimeBetweenFiles.ToString & "' milliseconds before starting '" & initScript & "' with argument '" & lFile & "'", "handleGTOpenInTool")
                                Thread.Sleep(lWaitTimeBetweenFiles)
                            End If
                            If DebugModus Then WriteDebugLog("INFO", "Starting shell for command: " & lStrCMD, "handleGTOpenInTool")
                            ' Shell does not wait for the script to finish, so calls can overlap
                            ' unless a wait time is configured.
                            Shell(lStrCMD, AppWinStyle.MinimizedNoFocus)
                        End If
                        lCounter += 1
                    Next
                    If lIsFilesAtOnce Then
                        If Not String.IsNullOrEmpty(lStrArgument) Then
                            lStrCMD = """" & initScript & """" & " " & lStrArgument
                            If DebugModus Then WriteDebugLog("INFO", "Starting shell for command (all files at once): " & lStrCMD, "handleGTOpenInTool")
                            Shell(lStrCMD, AppWinStyle.MinimizedNoFocus)
                        Else
                            If DebugModus Then WriteDebugLog("TRACE", "Argument is empty for shell call for all files at once.", "handleGTOpenInTool")
                        End If
                    End If
                Else
                    If DebugModus Then WriteDebugLog("ERROR", "initscript '" & initScript & "' not existing for CAD '" & imCAD & "' in transaction '" & gcFileListTransactionName & "'. Cannot handle associated files.", "handleGTOpenInTool")
                End If
            Else
                If DebugModus Then WriteDebugLog("WARNING", "no initscript found for CAD '" & imCAD & "' in transaction '" & gcFileListTransactionName & "'. Cannot handle associated files.", "handleGTOpenInTool")
            End If
        End If
        If DebugModus Then WriteDebugLog("TRACE", "End handleGTOpenInTool", "handleGTOpenInTool")
    End Sub
End Module
