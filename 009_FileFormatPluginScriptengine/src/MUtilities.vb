' Sets up and tears down the shared connector objects for the script engine, reads the XML
' configuration, routes errors and writes log entries. initApplication must run first: it creates
' the utilities object that the other helpers query, reads the settings for the error mode and the
' start-up timeout, starts logging, and then creates the factory and the app object.
' releaseApplication undoes that work while the init flag is set. readStructureFromDisc turns a
' model's parameter list into one document per configuration and recurses through
' readStructureFromDisc_ to attach a child document for each model that a configuration table
' references. Errors either open a message box or are stored in MGlobal.errorMessage, depending on
' errorHandlerType, and each log helper does nothing unless comLog exists and is enabled.
Imports System.IO
Imports System.Threading
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports XPlmComConnector
Imports XPlmComDataTypes

Module MUtilities

    ''' <summary>
    ''' These Win32 calls let startCreoParametric remember the foreground window before launching
    ''' the start-up script and bring it back afterward.
    ''' </summary>
    Private Declare Function GetForegroundWindow Lib "user32" () As IntPtr
    Private Declare Function SetForegroundWindow Lib "user32" (ByVal hWnd As IntPtr) As Boolean
    ''' <summary>
    ''' Guards initApplication and releaseApplication, so a repeated call does nothing until the
    ''' other one has run.
    ''' </summary>
    Private m_init As Boolean = False    'Init Flag for this module
    Private m_connected As Boolean = False   'Connected Flag

    ' This procedure handles errors
    Public Sub errorhandler()
        ' This overload is reached after On Error GoTo, so Err holds the pending error; with
        ' number 0 it returns without logging or clearing anything.
        If Err.Number = 0 Then
            Exit Sub
        End If

        Dim errorMessage As String
        errorMessage = Err.Description
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)
        log(1, errorMessage)

        ' Mode 0 shows a modal message box, and any other value stores the text for the caller to
        ' read; initApplication only ever sets 0 or 1.
        If (errorHandlerType = 0) Then
            'CATIA or SolidWorks automation case
            MsgBox(errorMessage, vbInformation, "Exception message")
        Else
            'Creo or NX automation case
            MGlobal.errorMessage = errorMessage
        End If

        ' Clearing Err means a later call with no new error exits at the first check instead of
        ' reporting the same message twice.
        Err.Clear()
        logEnd(1)
    End Sub

    ''' <summary>
    ''' Overload for Try/Catch code: it logs the full exception through log(level, ex) rather than
    ''' only the message, and it leaves Err untouched.
    ''' </summary>
    Public Sub errorhandler(ByVal ex As Exception)
        Dim errorMessage As String = ex.Message
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)
        log(1, ex)

        If (errorHandlerType = 0) Then
            'CATIA or SolidWorks automation case
            MsgBox(errorMessage, vbInformation, "Exception message")
        Else
            'Creo or NX automation case
            MGlobal.errorMessage = errorMessage
        End If
        logEnd(1)
    End Sub

    Public Function initApplication() As Boolean
        Dim retVal As Boolean = False
        On Error GoTo error_handler

        ' The setup runs once per init cycle, and a second call simply returns True without
        ' recreating the objects.
        If (m_init = False) Then
            'Access xml configuration dialogs
            utilities = New CXPlmUtilities
            utilities.ReadXmlConfigurationFiles()

            Dim errorhandlerTypeString As String = utilities.GetProperty("ErrorHandlerType")
            ' A Nothing string converts to 0, while non-numeric text throws and jumps to
            ' error_handler, so the function returns False.
            Dim errorhandlerTypeValue As Integer = Convert.ToInt32(errorhandlerTypeString)
            ' Any value other than 1, for example 0 or 5, falls back to 0, so the mode stays 0 or
            ' 1.
            If (errorhandlerTypeValue <> 1) Then
                errorHandlerType = 0    'CATIA or SolidWorks automation case
            Else
                errorHandlerType = errorhandlerTypeValue    'Creo or NX automation case
            End If

            Dim startUpTime As String = utilities.GetProperty("TimeForCADSystemToStart")
            Dim time As Integer
            ' A missing or non-integer value keeps the current timeout, so "abc" changes nothing
            ' while "45" sets 45 seconds for the polling loop in startCreoParametric.
            If (Not String.IsNullOrEmpty(startUpTime) AndAlso Integer.TryParse(startUpTime, time)) Then
                TimeForCADSystemToStart = time
            End If

            ' Logging starts only after the configuration files are read, because initLogging
            ' reads its settings through utilities.
            initLogging()
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)
            log(1, "WelriVik was instantiated")

            factory = New CXPlmClassFactory
            log(1, "factory was instantiated")
            app = factory.Create
            log(1, "app was instantiated")
            logEnd(1)
            ' The flag is set last, so a failure partway through leaves it False and the next call
            ' repeats the whole setup.
            m_init = True   'Flag changed by Init

        End If
        retVal = True
        Return retVal
' This label is reached only through On Error, and retVal is still False here because the success
' path returns before it.
error_handler:
        errorhandler()
        Return retVal
    End Function

    Public Function releaseApplication() As Boolean
        Dim retVal As Boolean = False
        On Error GoTo error_handler


        If (m_init = True) Then     'Released only if MUtilities module was initiatated
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)
            utilities = Nothing
            log(1, "utilities was destroyed")

            app = Nothing
            log(1, "app was destroyed")
            ' Only factory gets an explicit Destroy call; utilities and app are released by
            ' clearing their references.
            If (factory IsNot Nothing) Then
                factory.Destroy()
                factory = Nothing
                log(1, "factory was destroyed")
            End If
            log(1, "comLog is getting destroyed")

            logEnd(1)
            ' Resetting the flag lets a later initApplication build fresh objects.
            m_init = False   'init set to false if application is released
        End If
        retVal = True
        Return retVal
error_handler:
        errorhandler()
        Return retVal
    End Function
#Region "CheckResult"

    ' Checks the result document for a possible error
    Public Sub checkResult(ByVal pResult As IXPlmDocument)
        ' An empty or missing ErrorMessage counts as success, and any text becomes a thrown
        ' Exception that the caller must catch.
        Dim sError As String = Nothing

        'The result may be Nothing or a Nothing parameterlist
        'in which case we do not need to check for an error message
        If (Not pResult Is Nothing) AndAlso (Not pResult.ParameterList Is Nothing) Then
            'See if the error message is defined in the Parameter List
            sError = pResult.ParameterList.FieldCollection.getItemByName2("ErrorMessage")
            If (Not String.IsNullOrEmpty(sError)) Then
                Throw New Exception(sError)
            End If
        End If
    End Sub

#End Region

#Region "Create a Download Table"

    ''' <summary>
    ''' Returns Nothing when the model has no parameter list or when no requested configuration has
    ''' a table; the Catch rethrows with Throw, which keeps the original stack trace.
    ''' </summary>
    Public Function readStructureFromDisc(ByVal strModelFullName As String, ByVal strActiveConfig As String) As IXPlmDocumentCollection
        Try
            'Array of configuration names is filled in
            Dim documents As IXPlmDocumentCollection = Nothing
            ' The model's "Parameter" list holds the ModelConfigurationNames structure plus one
            ' table per configuration name, and each row of a table describes a child model.
            Dim parameterlist As IParameterList = utilities.GetXmlParameterList3(strModelFullName, "Parameter", Nothing)
            If (parameterlist IsNot Nothing) Then
                Dim modelConfigurationNames As IStructure = parameterlist.getStructure("ModelConfigurationNames")
                'fill table for all configuration if the parameter strActiveConfig 
                'is not set, else only fill table for the strActiveCOnfig configuration
                Dim configuration As String
                ' With no active configuration, every field name in ModelConfigurationNames is
                ' tried; names A and B give two documents only if tables A and B both exist.
                If (String.IsNullOrEmpty(strActiveConfig) = True) Then
                    For Each modelConfField As IField In modelConfigurationNames.FieldCollection
                        configuration = modelConfField.Name
                        'get Table from parameter list
                        Dim modelTable As ITable = parameterlist.getTable(configuration)
                        If (Not modelTable Is Nothing) Then
                            'Create the document for the configuration
                            Dim configurationDocument As IXPlmDocument = New CXPlmDocument
                            configurationDocument.ParameterList = New CParameterList
                            ' The collection is cloned so that each configuration document can get
                            ' its own ModelConfiguration value without changing the shared list.
                            configurationDocument.ParameterList.FieldCollection = parameterlist.FieldCollection.clone
                            configurationDocument.ParameterList.FieldCollection.getItemByName("ModelConfiguration").Value = configuration

                            For Each fieldColl As IFieldCollection In modelTable.FieldCollectionTable
                                readStructureFromDisc_(fieldColl, configurationDocument)
                            Next fieldColl

                            'Add document to collection
                            If (documents Is Nothing) Then
                                documents = New CXPlmDocumentCollection
                            End If
                            documents.Add(configurationDocument)
                        End If
                    Next modelConfField
                Else
                    'We are only interested in the active configuration
                    configuration = strActiveConfig
                    'get Table from parameter list
                    Dim modelTable As ITable = parameterlist.getTable(configuration)
                    If (Not modelTable Is Nothing) Then
                        'Create the document for the configuration
                        Dim configurationDocument As IXPlmDocument = New CXPlmDocument
                        configurationDocument.ParameterList = New CParameterList
                        ' This branch does the same as the loop above, but only for the one named
                        ' configuration.
                        configurationDocument.ParameterList.FieldCollection = parameterlist.FieldCollection.clone
                        configurationDocument.ParameterList.FieldCollection.getItemByName("ModelConfiguration").Value = configuration

                        For Each fieldColl As IFieldCollection In modelTable.FieldCollectionTable
                            readStructureFromDisc_(fieldColl, configurationDocument)
                        Next fieldColl

                        'Add document to collection
                        If (documents Is Nothing) Then
                            documents = New CXPlmDocumentCollection
                        End If
                        documents.Add(configurationDocument)
                    End If
                End If

            End If
            Return documents
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Depth-first recursion: the row becomes a child document under pParent, and then the row's
    ''' own model is loaded and each row of its configuration table is added beneath that child. The
    ''' child takes the row's field collection directly, without cloning it.
    ''' </summary>
    Public Sub readStructureFromDisc_(ByRef pChildFieldColl As IFieldCollection, ByRef pParent As IXPlmDocument)
        Try
            'Create new Document
            Dim childDocument As IXPlmDocument = New CXPlmDocument
            childDocument.ParameterList = New CParameterList
            childDocument.ParameterList.FieldCollection = pChildFieldColl
            ' Children is created only when the first child arrives, so leaf documents keep
            ' Nothing here.
            If (pParent.Children Is Nothing) Then
                pParent.Children = New CXPlmDocumentCollection
            End If
            pParent.Children.Add(childDocument)

            Dim modelFullName As String = pChildFieldColl.getItemByName2("ModelFullName")
            Dim configuration As String = pChildFieldColl.getItemByName2("ModelConfiguration")
            ' ModelFullName and ModelConfiguration from the row pick the next file and table; a
            ' model with no parameter list or no table ends its branch as a leaf.
            Dim parameterlist As IParameterList = utilities.GetXmlParameterList3(modelFullName, "Parameter", Nothing)

            If (parameterlist IsNot Nothing) Then
                'get Table from parameter list
                Dim modelTable As ITable = parameterlist.getTable(configuration)
                If (Not modelTable Is Nothing) Then
                    'Get the document collection from the chached table
                    For Each fieldColl As IFieldCollection In modelTable.FieldCollectionTable
                        readStructureFromDisc_(fieldColl, childDocument)
                    Next fieldColl
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub
#End Region

#Region "Utilities"

    ''' <summary>
    ''' Returns the ModelConfigurationNames structure, or Nothing when the model has no parameter
    ''' list; the utilities object must already exist.
    ''' </summary>
    Public Function readConfigurations(ByVal strModelFullName As String) As IStructure
        Try
            Dim modelConfigurationsNames As IStructure = Nothing
            Dim parameterlist As IParameterList = utilities.GetXmlParameterList3(strModelFullName, "Parameter", Nothing)
            If (parameterlist IsNot Nothing) Then
                modelConfigurationsNames = parameterlist.getStructure("ModelConfigurationNames")
            End If
            Return modelConfigurationsNames
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' <summary>
    ' This method is used to start Creo Parametric.
    ' The Creo Parametric executable is expected to be in the System PATH environment variable.
    ' </summary>
    Public Sub startCreoParametric()
        ' This sub creates and loads its own utilities object and assigns it to the shared
        ' variable, so it does not depend on initApplication.
        Try

            ' Get a handle of the calling application
            Dim applicationHandle As IntPtr = 0
            utilities = New CXPlmUtilities
            utilities.ReadXmlConfigurationFiles()

            'Start Creo
            Dim secondsWaited As Long = 0
            Dim creoConnectionIdFile As String = utilities.GetProperty("CreoParametricPDMPConnectionIdPIDFile")
            Dim creoStartupScript As String = utilities.GetProperty("CreoParametricPDMPStartupScript")
            Dim creoShowWindow As String = utilities.GetProperty("CreoParametricPDMPStartupShowWindow")
            Dim show As Boolean = True
            If Not String.IsNullOrEmpty(creoShowWindow) Then
                ' Convert.ToBoolean accepts "True" or "False" in any letter case; other text
                ' throws and ends in errorhandler(ex).
                show = Convert.ToBoolean(creoShowWindow)
            End If

            If (creoConnectionIdFile IsNot Nothing _
                AndAlso creoConnectionIdFile.Trim.Length > 0 _
                    AndAlso (Not File.Exists(creoConnectionIdFile))) Then
                Try
                    ' The handle is taken before the launch so the calling window can be brought
                    ' back to the front after the wait.
                    applicationHandle = GetForegroundWindow()
                Catch ex As Exception
                End Try

                Dim procStart As New Process
                procStart.StartInfo.FileName = creoStartupScript
                If Not show Then
                    procStart.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                End If
                procStart.Start()
                ' Dispose frees only the Process object; the started script keeps running.
                procStart.Dispose()

            Else
                ' Pushing secondsWaited past the limit skips the wait loop when no id file is configured or
                ' the file already exists.
                secondsWaited = TimeForCADSystemToStart + 1
            End If

            ' Polls once per second, so TimeForCADSystemToStart counts seconds. With 30 the loop
            ' runs up to 31 times, because secondsWaited starts at 0 and the bound is inclusive. It ends early
            ' once the connection id file appears, and a timeout returns without an error.
            Do While secondsWaited <= TimeForCADSystemToStart
                Thread.Sleep(1000)
                If (creoConnectionIdFile IsNot Nothing _
                    AndAlso creoConnectionIdFile.Trim.Length > 0 _
                        AndAlso File.Exists(creoConnectionIdFile)) Then Exit Do
                secondsWaited += 1
            Loop

            ' The handle is nonzero only when the script was launched and GetForegroundWindow
            ' returned a window.
            If (applicationHandle <> 0) Then
                Try
                    SetForegroundWindow(applicationHandle)
                Catch
                End Try
            End If
        Catch ex As Exception
            ' Errors are reported through errorhandler and not rethrown, so the caller never sees
            ' an exception from this sub.
            errorhandler(ex)
        End Try
    End Sub

    Public Sub startNX()
        ' startNX was not implemented for this reference implementation
    End Sub

    ''' <summary>
    ''' Creates the log manager only once and configures it only while it is disabled, so repeated
    ''' calls do not create a second log; it returns True even when logging stays off.
    ''' </summary>
    Function initLogging() As Boolean
        Dim retVal As Boolean = False
        Try
            If comLog Is Nothing Then
                comLog = New WelriVik.LogManager
            End If
            If comLog?.Enabled = False Then
                Dim enablePDMPLoggingString As String = utilities?.GetProperty("EnablePDMPLogging")
                Dim pdmpLogLevelString As String = utilities?.GetProperty("PDMPLogLevel")
                Dim pdmpLogFile As String = utilities?.GetProperty("PDMPLogFile")
                Dim pdmpLogIncludeDate As String = utilities?.GetProperty("PDMPLogIncludeDate")
                Dim pdmpLogType As String = utilities?.GetProperty("PDMPLogType")
                Dim enablePDMPLogging As Boolean = False
                If Not String.IsNullOrEmpty(enablePDMPLoggingString) Then enablePDMPLogging = Convert.ToBoolean(enablePDMPLoggingString)
                Dim pdmpLogLevel As Integer = 0
                ' For example, "3" gives level 3 and a missing value gives 0, while non-numeric
                ' text throws and the Catch reports it.
                If Not String.IsNullOrEmpty(pdmpLogLevelString) Then pdmpLogLevel = Convert.ToInt32(pdmpLogLevelString)

                If enablePDMPLogging Then
                    If String.IsNullOrEmpty(pdmpLogFile) Then
                        ' Just setting the return value for that case means we don't need logging and so we can omit some reporting.
                        retVal = True
                    Else
                        If String.IsNullOrEmpty(pdmpLogType) Then
                            ' With no type configured, the log falls back to a shared, appending
                            ' XML log.
                            pdmpLogType = "SharedXMLAppendLog"
                        End If
                        Dim logParams As IFieldCollection = New CFieldCollection
                        logParams.AddField("File", pdmpLogFile)
                        logParams.AddField("Type", pdmpLogType)
                        logParams.AddField("LogLevel", pdmpLogLevel)
                        logParams.AddField("IncludeDate", pdmpLogIncludeDate)
                        logParams.AddField("Title", Assembly.GetExecutingAssembly().FullName)
                        logParams.AddField("Version", $"V.{Assembly.GetAssembly(GetType(CScriptEngine)).GetName().Version}")
                        logParams.AddField("UseSingletonLog", "true")
                        ' The tag is registered before the log is created, and every helper below
                        ' writes under this same tag name.
                        comLog.RegisterName(pdmpLoggingTagName, pdmpLoggingTagName)
                        'Create2 accepts a param list instead of just the filename.
                        comLog.Create2(logParams)
                    End If
                End If
            End If

            retVal = True
        Catch ex As Exception
            errorhandler()
        End Try
        Return retVal
    End Function

    Sub logStart(ByVal method As System.Reflection.MethodBase, ByVal level As Integer)
        ' comLog?.Enabled gives Nothing when comLog is Nothing, and If treats that as False, so
        ' calls made before initLogging write nothing.
        If comLog?.Enabled Then
            comLog.Enter(pdmpLoggingTagName, level, method.Name)
        End If
    End Sub

    Sub logEnd(ByVal level As Integer)
        If comLog?.Enabled Then
            comLog.Leave(pdmpLoggingTagName, level)
        End If
    End Sub

    Sub log(ByVal level As Integer, ByVal message As String)
        If comLog?.Enabled Then
            comLog.WriteInfo(pdmpLoggingTagName, level, message)
        End If
    End Sub

    Sub log(ByVal level As Integer, ByVal message As String, ByVal doc As IXPlmDocument)
        If comLog?.Enabled Then
            If Not String.IsNullOrEmpty(message) Then
                comLog.WriteInfo(pdmpLoggingTagName, level, message)
            End If
            ' When logging is enabled, doc must not be Nothing, because its ParameterList is read
            ' directly.
            comLog.WriteParameterList(pdmpLoggingTagName, level, doc.ParameterList, True)
        End If
    End Sub

    Sub log(ByVal level As Integer, message As String, ByVal paramList As IParameterList)
        If comLog?.Enabled Then
            If Not String.IsNullOrEmpty(message) Then
                comLog.WriteInfo(pdmpLoggingTagName, level, message)
            End If
            comLog.WriteParameterList(pdmpLoggingTagName, level, paramList, True)
        End If
    End Sub

    ''' <summary>
    ''' ex.ToString writes the exception type, the message and the stack trace as an error entry.
    ''' </summary>
    Sub log(ByVal level As Integer, ByVal ex As Exception)
        If comLog?.Enabled Then
            comLog.WriteError(pdmpLoggingTagName, level, ex.ToString)
        End If
    End Sub
#End Region

End Module
