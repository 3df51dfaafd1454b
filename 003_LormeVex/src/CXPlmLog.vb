Imports System.Reflection
Imports log4net
Imports log4net.Appender
Imports log4net.Core

''' <summary>
''' Root class for XPlm and log4net.
''' </summary>
''' <remarks>
''' attributes:
''' <list type="bullet">
''' <item>_theLogInstance:
''' Instance of the IXPlmLog class used by all threads during a FSX/P3D session
''' </item>
''' <item>_isInitialized:
''' Flag indicating whether the log has already been initialized or not
''' </item>
''' <item>_isLogEnabled:
''' Flag indicating whether the log has been enabled or not.
''' If this was reset to FALSE then no log messages will be written.
''' @see IsEnabled to set or read this flag.</item>
''' </list>
''' </remarks>
<System.Runtime.InteropServices.ComVisible(False)>
Partial Friend Class CXPlmLog
    Implements IXPlmLog
    Implements IWelriVik

    '----------------------
    '- member variables
    '----------------------
    ''' <summary>
    ''' Instance of this log class.
    ''' As log4net is a static object and the Log4NetRepository is ONE XML configuration file for a FSX/P3D session and given LormeVex shall be used by all threads and all gauges within the FSX/P3D session the CXPlmLog is only instantiated once for a session.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _theLogInstance As CXPlmLog
    ''' <summary>
    ''' Held per instance, but GetInstance creates only one instance per process.
    ''' </summary>
    Private _isInitialized As Boolean = False
    ''' <summary>
    ''' Guards Initialize against a nested call while a run is under way.
    ''' </summary>
    Private _currentlyInitializing As Boolean = False
    ''' <summary>
    ''' Starts False. It is set from the repository threshold during initialization and on
    ''' configuration changes, and by IsEnabled.
    ''' </summary>
    Private _isLogEnabled As Boolean = False

    '-----------------------------------------------------------
    '- Objects which can be requested by any gauge
    '-----------------------------------------------------------
    Private _logContext As CXPlmLogContext = Nothing
    ''' <summary>
    ''' Writes the data files in _writeDocumentToFile. It is created in the constructor.
    ''' </summary>
    Private _utilities As XPlmComConnector.CXPlmUtilities
    ''' <summary>
    ''' One instance of IXPlmLogConfiguration which is used for the whole session and global to all gauges
    ''' </summary>
    ''' <remarks>
    ''' This is probably the only way as log4net is a static object and the Log4NetRepository is ONE XML configuration file for a FSX/P3D session and given LormeVex shall be used by all gauges within the FSX/P3D session
    ''' </remarks>
    Private Shared _theLogConfiguration As CXPlmLogConfiguration

    ''' <summary>
    ''' One instance of CXPlmLogContext which is used for the whole session and is global to all gauges
    ''' </summary>
    ''' <remarks>
    ''' This is probably the only way as log4net is a static object and the Log4NetRepository is ONE XML configuration file for a FSX/P3D session and given LormeVex shall be used by all gauges within the FSX/P3D session
    ''' </remarks>
    Private Shared _theLogContext As CXPlmLogContext

    ''' <summary>
    ''' One instance of IXPlmLogLevel which is used for the whole session and global to all gauges
    ''' </summary>
    ''' <remarks>
    ''' This is probably the only way as log4net is a static object and the Log4NetRepository is ONE XML configuration file for a FSX/P3D session and given LormeVex shall be used by all gauges within the FSX/P3D session
    ''' </remarks>
    Private Shared _theLogLevels As IXPlmLogLevels

    ''' <summary>
    ''' The default level for method start and end messages. It is Nothing until
    ''' InitializeLog4net sets it to Debug.
    ''' </summary>
    Private Shared _methodStartEndLogLevel As CXPlmLogLevel

    ''' <summary>
    ''' Helper class used to print log messages if error in this class occur
    ''' </summary>
    Private Shared _logErrorHandler As New CXPlmLogLogErrorHandler("Logging", 10)

    '-----------------------------------------------------------
    '- Name of properties used by app
    '-----------------------------------------------------------
    ''' <summary>
    ''' Delimiter between the name of the declaring type and the name of the method
    ''' </summary>
    Private Const _constMethodNameDelimiter As String = "."
    ''' <summary>
    ''' These names identify log4net thread context stacks. The layouts in the log4net
    ''' configuration file read them by the same names, so renaming one drops that field from
    ''' the output.
    ''' </summary>
    Private Const _constCodeLocationPropertyName As String = "xplm_location"
    Friend Const constContextPropertyName As String = "xplm_context"
    Private Const _constXPlmDataPropertyName As String = "xplm_data"
    Private Const _constIntegerLevelPropertyName As String = "xplm_level_int"
    Private Const _constXPlmDataFilePropertyName As String = "xplm_data_file"

    ''' <summary>
    ''' This type/class is passed to log4net as the boundary type when a message is logged
    ''' </summary>
    ''' <remarks>
    ''' REMEMBER: _thisClassType cannot be a closure as this would mess up the stack paths within the log4net event
    ''' </remarks>
    Private Shared _thisClassType As Type = MethodBase.GetCurrentMethod().DeclaringType

    ''' <summary>
    ''' Counter used to make the names of the data files unique.
    ''' </summary>
    ''' <remarks>
    ''' declared as Shared as restarting FSX/P3D session will restart LormeVex
    ''' </remarks>
    Private Shared _fileCounter As Integer = 0
#Region "IXPlmLog"
    ''' <summary>
    ''' Returns a configuration object which makes the current LormeVex runtime configuration parameters available to all gauges.
    ''' </summary>
    ''' <value></value>
    ''' <remarks>The log configuration is cached.</remarks>
    ''' <returns>Instance of a class dervied from IXPlmLogConfiguration</returns>
    Public ReadOnly Property Configuration() As IXPlmLogConfiguration
        Get
            ' Nothing until initialization or InitializeEmpty has created it.
            Return _theLogConfiguration
        End Get
    End Property

    ''' <summary>
    ''' Returns the log levels which can be used by gauges and addons.
    ''' </summary>
    ''' <remarks>
    ''' This is the only way to ensure that all log levels have the same values in all gauges and addons.
    ''' Also if gauges would define log levels themselves they would unavoidable have different values compared to the log levels defined by other gauges.
    ''' </remarks>
    ''' <returns>Instance of class IXPlmLogLevels</returns>
    Public ReadOnly Property Levels() As IXPlmLogLevels Implements IXPlmLog.Levels
        Get
            Return _theLogLevels
        End Get
    End Property

    ''' <summary>
    ''' Returns an object which can be used to store properties which can be used to store the log context which shall be printed into every log message.
    ''' </summary>
    ''' <remarks>
    ''' This context can be used to filter errors in case several sessions are logged into the same file.
    ''' </remarks>
    ''' <returns>Instance of class IXPlmLogContext</returns>
    Public ReadOnly Property Context() As IXPlmLogContext
        Get
            Return _theLogContext
        End Get
    End Property

    ''' <summary>
    ''' Returns log object which is used to initialized to all gauges.
    ''' </summary>
    ''' <returns>Instance of a class implementing IXPlmLog</returns>
    ''' <remarks>
    ''' If this not the first time the log was requested then the same log instance will be returned.
    ''' When the log was initialized for the first time then it reads the log settings from the XML based log configuration file using log4net facilities.
    ''' </remarks>
    Public Shared Function GetInstance() As IXPlmLog
        '
        'Initialize log if we have never initialized log before in this gauge instance
        '
        If _theLogInstance Is Nothing Then
            Try
                ' The field is Shared, so this runs at most once per process while it
                ' succeeds, and every gauge receives the same object.
                _theLogInstance = New CXPlmLog()
            Catch ex As Exception
                ' A construction failure is shown in a message box, because the log itself
                ' cannot be used yet.
                MsgBox("GetInstance: New CXPlmLog: " & ex.Message)
            End Try
        End If
        '
        'initialize the log instance if it has not been initialized before
        '   calls to the log instance before the initialization will not work
        '
        If _theLogInstance IsNot Nothing AndAlso _theLogInstance._isInitialized = False Then
            Try
                ' Initialization errors are written by a separate error handler and swallowed.
                ' The instance is still returned: Initialize has by then filled in defaults
                ' via InitializeEmpty and marked it initialized, so later calls do not retry.
                _theLogInstance.Initialize()
            Catch ex As Exception
                Try
                    Dim lError As New CXPlmLogLogErrorHandler("Initialization", 0)
                    lError.WriteError("Log initialization failed", ex)
                    Try
                        ' Only an ExcXPlmLogInitializationException carries configuration
                        ' messages. For any other exception type this cast throws, and the
                        ' inner Catch skips the listing.
                        Dim lInitExc As ExcXPlmLogInitializationException = CType(ex, ExcXPlmLogInitializationException)
                        For Each lObj As Object In lInitExc.ConfigurationMessages
                            lError.WriteError(lObj.ToString)
                        Next
                    Catch ex2 As Exception
                    End Try
                Catch ex2 As Exception
                End Try
            End Try
        End If

        ' Every call returns the same shared instance.
        Return _theLogInstance
    End Function

    ''' <summary>
    ''' Creates the value yielded to log4net by code where the log method got called.
    ''' </summary>
    ''' <param name="imSysReflectionMethodBase">Parameter specifying the <seealso cref="System.Reflection.MemberInfo">Method</seealso>
    ''' which called the log method. It is recommended to call method like this: --GetLogCaller(Reflection.MethodBase</param>
    ''' <remarks></remarks>
    Public Function GetLogCaller(imSysReflectionMethodBase As System.Reflection.MethodBase) As String _
        Implements IXPlmLog.GetLogCaller
        ' A Nothing method gives Nothing, which every write method drops as an empty caller.
        If imSysReflectionMethodBase Is Nothing Then
            Return Nothing
        Else
            ' For example, method Run of type NS.Gauge gives "NS.Gauge.Run", which the write
            ' methods use as the log4net logger name.
            Return (imSysReflectionMethodBase.DeclaringType.ToString() & _constMethodNameDelimiter & imSysReflectionMethodBase.Name)
        End If
    End Function

    ''' <summary>
    ''' Function to query status of log, e.g. whether it is activated to write log messages or not.
    ''' </summary>
    ''' <value></value>
    ''' <remarks>If the log has not been initialized then FALSE will be returned.</remarks>
    ''' <returns>Returns TRUE if log is enabled.
    ''' </returns>
    Public Property IsEnabled() As Boolean
        Get
            ' Before initialization the getter reports False, whatever the flag holds.
            If _isInitialized = False Then
                Return False
            Else
                Return _isLogEnabled
            End If
        End Get
        Set(value As Boolean)
            ' Enabling and disabling set the shared repository threshold, so they act on every
            ' logger of the session.
            If value = True Then
                'enable log
                '@note changing the configuration level on the fly will not drop log messages which have been generated with a higher log level.
                '---> to achieve this behavior the log messages have to be dropped in WriteMessage and not delegated to the appender / log4net 
                Try
                    ' The configured ThresholdToEnableLog name is looked up in the
                    ' repository's level map. If that throws, for example because
                    ' Configuration is Nothing, the threshold falls back to All.
                    MGlobals.Log4netRepository.Threshold = MGlobals.Log4netRepository.LevelMap(Configuration.ThresholdToEnableLog.Name)
                Catch ex As Exception
                    MGlobals.Log4netRepository.Threshold = log4net.Core.Level.All
                End Try
            Else
                'disable log
                MGlobals.Log4netRepository.Threshold = log4net.Core.Level.[Off]
            End If
            ' The flag follows the request even when the threshold had to fall back to All.
            _isLogEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Writes an error to the log.
    ''' </summary>
    ''' <param name="imLogCaller">String which is used to retrieve the log object from log4net and which is also used to store the log name in the log file. </param>
    ''' <param name="imException">Exception object the error message of which will be printed. If NULL then the VB.NET error will be printed.</param>
    ''' <param name="imLevel">Level of log message. If NULL, then "Error" will be logged.</param>
    ''' <param name="imMessage">Text which shall be added to the log file. If NULL, then the message of <paramref name="imException">imException</paramref> will be added.</param>
    ''' <param name="imCodeLocation">String which contains the code location. If NULL, then no location will be added to the log message.</param>
    ''' <param name="imAdditionalInfo">Key/value pairs which are printed in addition to the default log parameters (time, message type etc)</param>
    ''' <param name="imXPlmObject">.NET object containing XML which shall be added to the log message. Only object which are accepted are derived from <see cref="XPlmComDataTypes.IXPlmDocument">IXPlmDocument</see>.
    ''' If NULL then no object will be printed.</param>
    ''' <remarks>
    ''' This is just a shortcut to <seealso cref="CXPlmLog.WriteMessage
    ''' ">WriteMessage</seealso>.
    ''' <note> This function ignores any error which occurs in its calling stack.</note>
    ''' </remarks>
    Public Sub WriteError(ByVal imLogCaller As String,
                          Optional ByVal imException As Exception = Nothing,
                          Optional ByVal imLevel As CXPlmLogLevel = Nothing,
                          Optional ByVal imMessage As String = Nothing,
                          Optional ByVal imCodeLocation As String = Nothing,
                          Optional ByVal imAdditionalInfo As CXPlmLogProperties = Nothing,
                          Optional ByVal imXPlmObject As Object = Nothing) Implements IXPlmLog.WriteError
        ' Like every public write method, this does nothing before initialization, while the
        ' log is disabled, or for an empty caller name.
        If _isInitialized = False Or _isLogEnabled = False Or String.IsNullOrEmpty(imLogCaller) = True Then Return

        ' A supplied exception takes precedence, and the Err object is not consulted at all.
        If imException IsNot Nothing Then
            WriteException(imLogCaller, imException, imLevel, imMessage, imCodeLocation, imAdditionalInfo, imXPlmObject)
        Else
            Dim lLevel As CXPlmLogLevel
            Dim lMsg As String
            Dim lEx As Exception
            '
            'set log level
            '
            If imLevel Is Nothing Then
                lLevel = Levels.Err
            Else
                lLevel = imLevel
            End If
            '
            'set message
            '
            If String.IsNullOrEmpty(imMessage) = True Then
                ' Without an explicit message the text comes from the Visual Basic Err object
                ' of the current thread: number 5 gives "5: " followed by its description.
                ' With number 0 only the description, possibly empty, is used.
                If Err.Number <> 0 Then
                    lMsg = Err.Number.ToString & ": " & Err().Description
                Else
                    lMsg = Err.Description
                End If
            Else
                lMsg = imMessage
            End If
            ' Err.GetException is Nothing when no error is pending. In that case no exception
            ' is attached, and an empty message stays empty.
            lEx = Err.GetException
            '
            'set description to exception message
            If String.IsNullOrEmpty(lMsg) = True And lEx IsNot Nothing Then
                lMsg = lEx.Message
            End If
            '
            'log the error message
            WriteMessage(imLogCaller, lLevel, lMsg, imCodeLocation, imAdditionalInfo, imXPlmObject, lEx)
        End If
    End Sub

    ''' <summary>
    ''' Writes an error to the log.
    ''' </summary>
    ''' <param name="imLogCaller">String which is used to retrieve the log object from log4net and which is also used to store the log name in the log file. </param>
    ''' <param name="imException">Exception object which shall be printed.</param>
    ''' <param name="imLevel">Level of log message. If NULL then "Err" will be logged.</param>
    ''' <param name="imMessage">Text which shall be added to the log message. If NULL, then the message object of <paramref name="imException">imException</paramref> will be added.</param>
    ''' <param name="imCodeLocation">String which contains the code location. If NULL, then no location will be added to the log message.</param>
    ''' <param name="imAdditionalInfo">Key/value pairs which are printed in addition to the default log parameters (time, message type etc)</param>
    ''' <param name="imXPlmObject">.NET object containing XML which shall be added to the log message. Only object which are accepted are derived from <see cref="XPlmComDataTypes.IXPlmDocument">IXPlmDocument</see>.
    ''' If NULL then no object will be printed.</param>
    ''' <remarks>
    ''' This is just a shortcut to <see cref="CXPlmLog.WriteMessage
    ''' ">WriteMessage</see>.
    ''' <note> This function ignores any error which occurs in its calling stack.</note>
    ''' </remarks>
    Public Sub WriteException(ByVal imLogCaller As String,
                            ByVal imException As Exception,
                            Optional ByVal imLevel As CXPlmLogLevel = Nothing,
                            Optional ByVal imMessage As String = Nothing,
                            Optional ByVal imCodeLocation As String = Nothing,
                            Optional ByVal imAdditionalInfo As CXPlmLogProperties = Nothing,
                            Optional ByVal imXPlmObject As Object = Nothing) Implements IXPlmLog.WriteException
        If _isInitialized = False Or _isLogEnabled = False Or String.IsNullOrEmpty(imLogCaller) = True Then Return

        Dim lLevel As CXPlmLogLevel
        Dim lMessage As String = Nothing

        'set log level
        If imLevel Is Nothing Then
            lLevel = Levels.Err
        Else
            lLevel = imLevel
        End If
        'set message
        If String.IsNullOrEmpty(imMessage) = True Then
            ' With neither a message nor an exception, the message stays Nothing and is logged
            ' as such.
            If imException IsNot Nothing Then
                'set description to exception message
                lMessage = imException.Message
            End If
        Else
            'use message from input parameter
            lMessage = imMessage
        End If
        'log exception message
        WriteMessage(imLogCaller, lLevel, lMessage, imCodeLocation, imAdditionalInfo, imXPlmObject, imException)
    End Sub

    ''' <summary>
    ''' Writes a separator line in the log file.
    ''' </summary>
    ''' <returns></returns>
    ''' <param name="imLogCaller">String which is used to retrieve the log object from log4net and which is also used to store the log name in the log file. </param>
    ''' <param name="imLevel">Level of log message</param>
    ''' <param name="imMessage">Text which will be printed instead of default separator line contained in the configuration file.</param>
    ''' <param name="imCodeLocation">Name of the method printing the separator line. Only used for information in the log file.</param>
    ''' <param name="imAdditionalInfo">Key/value pairs which are printed in addition to the default log parameters (time, message type etc)</param>
    ''' <param name="imXPlmObject">.NET object containing XML which shall be added to the log message. Only object which are accepted are derived from <see cref="XPlmComDataTypes.IXPlmDocument">IXPlmDocument</see>.
    ''' If NULL then no object will be printed.</param>
    ''' <param name="imException">Exception object which shall be printed.</param>
    ''' <remarks>
    ''' This is just a shortcut to <seealso cref="CXPlmLog.WriteMessage">CXPlmLog.WriteMessage</seealso>.
    ''' <note> This function ignores any error which occurs in its calling stack.</note>
    ''' </remarks>
    Public Sub WriteSeparatorLine(ByVal imLogCaller As String, ByVal imLevel As CXPlmLogLevel, Optional ByVal imMessage As String = Nothing, Optional ByVal imCodeLocation As String = Nothing, Optional ByVal imAdditionalInfo As CXPlmLogProperties = Nothing, Optional ByVal imXPlmObject As Object = Nothing, Optional ByVal imException As Exception = Nothing) Implements IXPlmLog.WriteSeparatorLine
        If _isInitialized = False Or _isLogEnabled = False Or String.IsNullOrEmpty(imLogCaller) = True Then Return

        Dim lMessage As String
        If String.IsNullOrEmpty(imMessage) = True Then
            ' An empty message is replaced by the separator line from the configuration.
            lMessage = _theLogConfiguration.SeparatorLine
        Else
            lMessage = imMessage
        End If
        'log separator line message
        WriteMessage(imLogCaller, imLevel, lMessage, imCodeLocation, imAdditionalInfo, imXPlmObject, imException)
    End Sub

    ''' <summary>
    ''' Writes one log message to the log file.
    ''' </summary>
    ''' <param name="imLogCaller">String which is used to retrieve the log object from log4net and which is also used to store the log name in the log file. </param>
    ''' <param name="imLevel">Log level for the given method/line of code.</param>
    ''' <param name="imMessage">The message being logged.</param>
    ''' <param name="imCodeLocation">Name of the method printing the separator line. Only used for information in the log file.</param>
    ''' <param name="imAdditionalInfo">Key/value pairs which are printed in addition to the default log parameters (time, message type etc)</param>
    ''' <param name="imXPlmObject">A object derived from <see cref="XPlmComDataTypes.IXPlmDocument">IXPlmDocument</see>.
    ''' If NULL then no object will be printed.</param>
    ''' <param name="imException">if not NULL then the message and stack trace of the exception will be printed</param>
    ''' <remarks>Errors are written with the internal error handler.</remarks>
    Public Sub WriteMessage(ByVal imLogCaller As String,
                               ByVal imLevel As CXPlmLogLevel,
                               ByVal imMessage As String,
                               Optional ByVal imCodeLocation As String = Nothing,
                               Optional ByVal imAdditionalInfo As CXPlmLogProperties = Nothing,
                               Optional ByVal imXPlmObject As Object = Nothing,
                               Optional ByVal imException As Exception = Nothing) Implements IXPlmLog.WriteMessage
        Try
            If _isInitialized = False Or _isLogEnabled = False Or String.IsNullOrEmpty(imLogCaller) = True Then Return

            'logger names starting with a dot are prefixed with an underscore
            Dim lLoggerName As String = imLogCaller
            ' log4net builds its logger hierarchy by splitting names at dots, so a leading dot
            ' would give an empty first segment. ".Foo" is therefore logged as "_.Foo". Only
            ' the logger name changes; imLogCaller stays as given for the context removal
            ' below.
            If lLoggerName.StartsWith(".") = True Then
                lLoggerName = "_" & lLoggerName
            End If
            'GetLogger(lLoggerName) returns a logger with a name specified by lLoggerName
            Dim lLog As log4net.ILog = log4net.LogManager.GetLogger(lLoggerName)
            If lLog IsNot Nothing Then
                'write message
                If _theLogInstance.IsEnabled = True Then
                    _WriteMessage(lLog, imLevel, imMessage, imCodeLocation, imAdditionalInfo, imXPlmObject, imException, imLogCaller)
                End If
                lLog = Nothing
            Else
                ' This exception is caught by this method's own Catch and reported through the
                ' internal error handler, so callers never see it.
                Throw New ExcFenraTraLogException("The log """ & imLogCaller & """ does not exist or is invalid.")
            End If
            '
            'remove log context because method is finishing
            '
            If imCodeLocation = _theLogConfiguration.MethEndCodeLocation Then
                _theLogContext.RemoveValues(imLogCaller)
            End If
            'Catch when the configuration is wrong or the log not made by CXPlmLogLevel type
        Catch ex As Exception
            ' No error leaves this method. Each one is written by the internal error handler
            ' instead, together with the caller and message.
            _logErrorHandler.WriteError("Error in method CXPlmLog.WriteMessage " &
                                 "(imLogCaller='" & imLogCaller & "', imMessage='" & imMessage & "': " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one log message to the log file.
    ''' </summary>
    ''' <param name="imLog">Log object which shall be used to write the message to.</param>
    ''' <param name="imLevel">Log level for the given method/line of code.</param>
    ''' <param name="imMessage">The message being logged.</param>
    ''' <param name="imCodeLocation">Name of the method printing the separator line. Only used for information in the log file.</param>
    ''' <param name="imAdditionalInfo">Key/value pairs which are printed in addition to the default log parameters (time, message type etc)</param>
    ''' <param name="imXPlmObject">A object derived from <see cref="XPlmComDataTypes.IXPlmDocument">IXPlmDocument</see>.
    ''' If NULL then no object will be printed.</param>
    ''' <param name="imException">if not NULL then the message and stack trace of the exception will be printed</param>
    ''' <returns></returns>
    ''' <remarks>This functions does NOT catch error. If the configuration file is invalid then an exception will be thrown.</remarks>
    Protected Sub _WriteMessage(ByVal imLog As log4net.ILog,
                               ByVal imLevel As CXPlmLogLevel,
                               ByVal imMessage As String,
                               Optional ByVal imCodeLocation As String = Nothing,
                               Optional ByVal imAdditionalInfo As CXPlmLogProperties = Nothing,
                               Optional ByVal imXPlmObject As Object = Nothing,
                               Optional ByVal imException As Exception = Nothing,
                               Optional ByVal imLogCaller As String = "")

        Dim lXmlString As String = Nothing
        Dim lHasInfo As Boolean = False
        Dim lFilePath As String = Nothing

        '
        'check input parameters
        '
        If _isInitialized = False Or _isLogEnabled = False Then Return
        'make sure log was retrieved
        If imLog Is Nothing Then Return
        'check whether log level is active
        If imLog.Logger.IsEnabledFor(MGlobals.Log4netRepository.LevelMap.Item(imLevel.Name)) = False _
            Then Return

        '
        'convert object to XML
        '
        If imXPlmObject IsNot Nothing Then
            'write object data
            lXmlString = getXMLStringFromXPlmObject(imXPlmObject, lHasInfo)
        Else
            ' An empty string is still pushed so that the unconditional pop of the data stack
            ' after logging always has an entry of its own to remove.
            lXmlString = ""
        End If
        '
        'push xml data
        '
        ThreadContext.Stacks.Item(_constXPlmDataPropertyName).Push(lXmlString)
        '
        'write data to file and push filename on stack
        '
        If lHasInfo = True AndAlso imLevel.CompareTo(Configuration.DataFileMinLogLevel) >= 0 Then
            ' The data file is written only when the document produced info and the level is
            ' at or above DataFileMinLogLevel. The returned text can be an error message
            ' instead of a path. It is pushed the same way, so the failure shows up in the
            ' data file field of the log line.
            lFilePath = _writeDocumentToFile(imLevel, imMessage, imCodeLocation, imAdditionalInfo, imXPlmObject, imLogCaller)
            If String.IsNullOrEmpty(lFilePath) = False Then
                ThreadContext.Stacks.Item(_constXPlmDataFilePropertyName).Push(lFilePath)
            End If
        End If
        '
        'update additional info
        '
        If imAdditionalInfo IsNot Nothing Then
            ' Additional info goes onto one stack per key. PopAdditionalInfo below walks the
            ' same collection, so the collection must not change between the push and the pop.
            Me.PushAdditionalInfo(imAdditionalInfo)
        End If
        '
        'push code location
        '
        Dim lCodeLoc As String = imCodeLocation
        If String.IsNullOrEmpty(lCodeLoc) = True Then
            lCodeLoc = ""
        End If
        ' Each value pushed onto a named log4net thread context stack here is read by the
        ' layout during the Log call below and popped right after it. Every push in this
        ' method has one matching pop, so no stack keeps an entry from this message when the
        ' next message on the same thread is written.
        ThreadContext.Stacks.Item(_constCodeLocationPropertyName).Push(lCodeLoc)
        '
        'push integer level
        '
        ThreadContext.Stacks.Item(_constIntegerLevelPropertyName).Push(CStr(imLevel.Value))
        '
        'log the message
        imLog.Logger.Log(
             _thisClassType,
              MGlobals.Log4netRepository.LevelMap.Item(imLevel.Name),
              imMessage,
              imException)
        '
        'pop code location
        '
        ThreadContext.Stacks.Item(_constCodeLocationPropertyName).Pop()
        '
        'pop additional info
        '
        If imAdditionalInfo IsNot Nothing Then
            ' Pops one entry for each key pushed by PushAdditionalInfo above.
            PopAdditionalInfo(imAdditionalInfo)
        End If
        '
        'pop data
        '
        ThreadContext.Stacks.Item(_constXPlmDataPropertyName).Pop()
        '
        'pop integer level
        '
        ThreadContext.Stacks.Item(_constIntegerLevelPropertyName).Pop()
        '
        'pop filename if necessary
        '
        If String.IsNullOrEmpty(lFilePath) = False Then
            ' The file name was pushed only when the path was non-empty, so the pop uses the
            ' same test to keep that stack balanced.
            ThreadContext.Stacks.Item(_constXPlmDataFilePropertyName).Pop()
        End If
    End Sub

    ''' <summary>
    ''' Write document to file and return file path.
    ''' </summary>
    ''' <param name="imLevel"></param>
    ''' <param name="imXPlmObject">object containing the XPlmDocument</param>
    ''' <returns>The path of the written file or an error text</returns>
    ''' <remarks></remarks>
    Protected Function _writeDocumentToFile(ByVal imLevel As CXPlmLogLevel,
                               ByVal imMessage As String,
                               Optional ByVal imCodeLocation As String = "",
                               Optional ByVal imAdditionalInfo As CXPlmLogProperties = Nothing,
                               Optional ByVal imXPlmObject As Object = Nothing,
                               Optional ByVal imLogCaller As String = "") As String

        Dim lFilePathError As String = Nothing
        Dim lFilePath As String = Nothing
        Dim lFileName As String
        Dim lFileNameBase As String = Nothing
        Dim lCounter As String
        Dim lDataFilePath As String

        '
        'data
        '
        If imXPlmObject Is Nothing Then
            ' Without a document there is nothing to write. Nothing is returned, and the
            ' caller treats that as no file.
            Return lFilePath
        Else
            Try
                ' An object that does not implement IXPlmDocument makes this cast throw. The
                ' Catch turns that into the returned error text.
                Dim lDataDocument As XPlmComDataTypes.IXPlmDocument = CType(imXPlmObject, XPlmComDataTypes.IXPlmDocument)
                '
                'assemble file path
                '
                lFileNameBase = ""
                lFileName = ""
                Dim lNewFilePath As String = ""
                lCounter = ""
                Dim lCodeLocation As String = ""
                '
                'get folder
                '
                lDataFilePath = _theLogConfiguration.DataFilePath
                ' An empty DataFilePath or a folder that does not exist yields an error text.
                ' The folder is never created here.
                If String.IsNullOrEmpty(lDataFilePath) = False Then
                    '
                    'ensure that folder exists
                    '
                    If IO.Directory.Exists(lDataFilePath) = True Then
                        '
                        'set counter
                        '
                        Dim lCounterValue As Integer = System.Threading.Interlocked.Increment(_fileCounter)
                        ' The shared counter is incremented once per attempted file and
                        ' formatted with at least three digits: 7 gives "007" and 1234 gives
                        ' "1234". Together with the second-resolution timestamp it separates
                        ' files written within the same second.
                        lCounter = lCounterValue.ToString("000")
                        '
                        'set code location
                        '
                        If _theLogConfiguration.MethStartCodeLocation.Equals(imCodeLocation) Then
                            ' The configured start and end markers are replaced by "start" and
                            ' "end", so the file name carries a short word rather than the
                            ' marker text.
                            lCodeLocation = "start"
                        ElseIf _theLogConfiguration.MethEndCodeLocation.Equals(imCodeLocation) Then
                            lCodeLocation = "end"
                        Else
                            lCodeLocation = imCodeLocation
                        End If
                        ' Only a non-empty location adds an underscore. For example, counter
                        ' 12, caller "A.B" and the start location give the base
                        ' "<yyyyMMdd_HHmmss>_012_A.B_start". Without a location the name ends
                        ' with the caller.
                        If String.IsNullOrEmpty(lCodeLocation) = False Then
                            lCodeLocation = "_" & lCodeLocation
                        End If
                        '
                        'file path = folder + data and time + counter + log caller
                        '
                        lFileNameBase = DateTime.Now.ToString("yyyyMMdd_HHmmss") & "_" & lCounter & "_" & imLogCaller & lCodeLocation
                        '
                        'remove all invalid chars
                        '
                        For Each lInvalidChar As Char In System.IO.Path.GetInvalidFileNameChars()
                            ' Characters that are not allowed in file names are dropped, not
                            ' replaced: a caller "A:B" becomes "AB". Dots are valid and stay.
                            lFileNameBase = lFileNameBase.Replace(lInvalidChar, "")
                        Next
                        lFileName = lFileNameBase & ".xml"
                        lNewFilePath = System.IO.Path.Combine(lDataFilePath, lFileName)
                        If IO.File.Exists(lNewFilePath) = True Then
                            'add unique number to the name of the file
                            Dim lUniqueString As String = System.Text.RegularExpressions.Regex.Replace(System.Convert.ToBase64String(System.Guid.NewGuid().ToByteArray()), "[/+=]", "")
                            ' A suffix is added only when the name is already taken. A GUID's
                            ' 16 bytes in Base64 give 24 characters, and removing '/', '+' and
                            ' '=' leaves at most 22 letters and digits.
                            lFileName = lFileNameBase & "_" & lUniqueString & ".xml"
                            lNewFilePath = System.IO.Path.Combine(lDataFilePath, lFileName)
                        End If
                        '
                        'write file
                        '
                        _utilities.WriteXPlmDocumentToFile(lDataDocument, lNewFilePath)
                        ' This is set only after the write call returned. An exception inside
                        ' the Try therefore leaves lFilePath empty, and the error text from
                        ' the Catch is returned instead.
                        lFilePath = lNewFilePath
                    Else
                        lFilePathError = "Could not determine data file path. " & lDataFilePath
                    End If
                Else
                    lFilePathError = "Could not determine data file path"
                End If

            Catch ex As Exception
                lFilePathError = "Error writing XPlmDocument to file: " & ex.Message
            End Try
            ' The result is the written path on success, or the error text when anything
            ' failed. It is Nothing only when no document was given.
            If String.IsNullOrEmpty(lFilePath) And String.IsNullOrEmpty(lFilePathError) = False Then
                lFilePath = lFilePathError
            End If
            Return lFilePath
        End If
    End Function

    ''' <summary>
    ''' Writes the method end log message irrespective whether method ended successfully or there was an error in <param name="imCodeLocation">imCodeLocation</param>.
    ''' </summary>
    ''' <param name="imLogCaller">Name of the log as used in the log configuration file. This is likely a method name but it can also be a feature.</param>
    ''' <param name="imSuccess">Flag indicating whether method ended successfully (TRUE) or there was an error (FALSE)</param>
    ''' <param name="imLevel">Log level used to print method end message. If NULL then value will be read from configuration file.</param>
    ''' <param name="imMessage">Message printed when method ended. If NULL, then default success or message will be taken from configuration file.</param>
    ''' <param name="imCodeLocation">Name of the method printing the separator line. Only used for information in the log file.</param>
    ''' <param name="imAdditionalInfo">Key/value pairs which are printed in addition to the default log parameters (time, message type etc)</param>
    ''' <param name="imXPlmObject">A object derived from <see cref="XPlmComDataTypes.IXPlmDocument">IXPlmDocument</see>.
    ''' If NULL then no object will be printed.</param>
    ''' <param name="imException">Exception if an error occured which shall be recorded in the message.</param>
    ''' <remarks>
    ''' This is just a wrapper to <seealso cref="CXPlmLog.WriteMessage">CXPlmLog.WriteMessage</seealso>.
    ''' </remarks>
    Public Sub WriteMethodEnd(ByVal imLogCaller As String,
                              Optional ByVal imSuccess As Boolean = True,
                               Optional ByVal imLevel As CXPlmLogLevel = Nothing,
                               Optional ByVal imMessage As String = Nothing,
                               Optional ByVal imCodeLocation As String = Nothing,
                               Optional ByVal imAdditionalInfo As CXPlmLogProperties = Nothing,
                               Optional ByVal imXPlmObject As Object = Nothing,
                               Optional ByVal imException As Exception = Nothing) Implements IXPlmLog.WriteMethodEnd
        If _isInitialized = False Or _isLogEnabled = False Or String.IsNullOrEmpty(imLogCaller) = True Then Return

        Dim lLevel As CXPlmLogLevel
        Dim lCodeLoc As String
        Dim lMsg As String

        'set log level
        If imLevel Is Nothing Then
            ' The default level is the method start/end level, which InitializeLog4net sets to
            ' Debug.
            lLevel = _methodStartEndLogLevel
        Else
            lLevel = imLevel
        End If
        'set code location
        If String.IsNullOrEmpty(imCodeLocation) Then
            ' The default location is the configured end marker, which makes WriteMessage drop
            ' the context stored for this caller. A custom location keeps the context.
            lCodeLoc = _theLogConfiguration.MethEndCodeLocation
        Else
            lCodeLoc = imCodeLocation
        End If
        'set message
        If String.IsNullOrEmpty(imMessage) Then
            ' The message is chosen in this order: the explicit message; the configured
            ' success text on success; otherwise the exception message; the configured error
            ' text only when no exception is given.
            If imSuccess = True Then
                lMsg = Configuration.MethEndTextSuccess
            Else
                If imException IsNot Nothing Then
                    lMsg = imException.Message
                Else
                    lMsg = Configuration.MethEndTextError
                End If
            End If
        Else
            lMsg = imMessage
        End If

        'log end of method call
        WriteMessage(imLogCaller, lLevel, lMsg, lCodeLoc, imAdditionalInfo, imXPlmObject, imException)
    End Sub

    ''' <summary>
    ''' Writes the method end log message if method ended successfully in <param name="imCodeLocation">imCodeLocation</param>.
    ''' </summary>
    ''' <param name="imLogCaller">Name of the log as used in the log configuration file. This is likely a method name but it can also be a feature.</param>
    ''' <param name="imLevel">Log level used to print method end message. If NULL then value will be read from configuration file.</param>
    ''' <param name="imMessage">Message printed when method ended. If NULL, then default success or message will be taken from configuration file.</param>
    ''' <param name="imCodeLocation">Code location string</param>
    ''' <param name="imAdditionalInfo">Key/value pairs which are printed in addition to the default log parameters (time, message type etc)</param>
    ''' <param name="imXPlmObject">.NET object containing XML which shall be added to the log message. Only object which are accepted are derived from <see cref="XPlmComDataTypes.IXPlmDocument">IXPlmDocument</see>.
    ''' If NULL then no object will be printed.</param>
    ''' <param name="imException">Exception if an error occured which shall be recorded in the message.</param>
    ''' <remarks>
    ''' This is just a wrapper to <seealso cref="CXPlmLog.WriteMessage">CXPlmLog.WriteMessage</seealso>.
    ''' </remarks>
    Public Sub WriteMethodEndSuccess(ByVal imLogCaller As String,
                              Optional ByVal imLevel As CXPlmLogLevel = Nothing,
                               Optional ByVal imMessage As String = Nothing,
                               Optional ByVal imCodeLocation As String = Nothing,
                               Optional ByVal imAdditionalInfo As CXPlmLogProperties = Nothing,
                               Optional ByVal imXPlmObject As Object = Nothing,
                               Optional ByVal imException As Exception = Nothing) Implements IXPlmLog.WriteMethodEndSuccess
        If _isInitialized = False Or _isLogEnabled = False Or String.IsNullOrEmpty(imLogCaller) = True Then Return

        ' Same as WriteMethodEnd with success fixed to True. The guard repeats the one in
        ' WriteMethodEnd.
        WriteMethodEnd(imLogCaller, True, imLevel, imMessage, imCodeLocation, imAdditionalInfo, imXPlmObject, imException)
    End Sub

    ''' <summary>
    ''' Writes the method end log message if method had an error <param name="imCodeLocation">imCodeLocation</param>.
    ''' </summary>
    ''' <param name="imLogCaller">Name of the log as used in the log configuration file. This is likely a method name but it can also be a feature.</param>
    ''' <param name="imException">Exception if an error occured which shall be recorded in the message.</param>
    ''' <param name="imLevel">Log level used to print method end message.</param>
    ''' <param name="imMessage">Message printed when method ended. If NULL, then default success or message will be taken from configuration file.</param>
    ''' <param name="imCodeLocation">Code location string</param>
    ''' <param name="imAdditionalInfo">Key/value pairs which are printed in addition to the default log parameters (time, message type etc)</param>
    ''' <param name="imXPlmObject">.NET object containing XML which shall be added to the log message. Only object which are accepted are derived from <see cref="XPlmComDataTypes.IXPlmDocument">IXPlmDocument</see>.
    ''' If NULL then no object will be printed.</param>
    ''' <remarks>
    ''' This is just a wrapper to <seealso cref="CXPlmLog.WriteMessage">CXPlmLog.WriteMessage</seealso>.
    ''' </remarks>
    Public Sub WriteMethodEndError(ByVal imLogCaller As String,
                               Optional ByVal imException As Exception = Nothing,
                               Optional ByVal imLevel As CXPlmLogLevel = Nothing,
                               Optional ByVal imMessage As String = Nothing,
                               Optional ByVal imCodeLocation As String = Nothing,
                               Optional ByVal imAdditionalInfo As CXPlmLogProperties = Nothing,
                               Optional ByVal imXPlmObject As Object = Nothing) Implements IXPlmLog.WriteMethodEndError
        If _isInitialized = False Or _isLogEnabled = False Or String.IsNullOrEmpty(imLogCaller) = True Then Return

        ' Same as WriteMethodEnd with success fixed to False, so an empty message falls back
        ' to the exception message or the configured error text.
        WriteMethodEnd(imLogCaller, False, imLevel, imMessage, imCodeLocation, imAdditionalInfo, imXPlmObject, imException)
    End Sub

    ''' <summary>
    ''' Writes the method start log message.
    ''' </summary>
    ''' <param name="imLogCaller">Name of the log as used in the log configuration file. This is likely a method name but it can also be a feature.</param>
    ''' <param name="imLevel">Log level used to print method end message.</param>
    ''' <param name="imMessage">Message printed when method ended. If NULL, then default success or message will be taken from configuration file.</param>
    ''' <param name="imCodeLocation">Parameter providing code location. If NULL the location will be taken from configuration file</param>
    ''' <param name="imAdditionalInfo">Key/value pairs which are printed in addition to the default log parameters (time, message type etc)</param>
    ''' <param name="imXPlmObject">.NET object containing XML which shall be added to the log message. Only object which are accepted are derived from <see cref="XPlmComDataTypes.IXPlmDocument">IXPlmDocument</see>.
    ''' If NULL then no object will be printed.</param>
    ''' <param name="imException">Exception object which shall be printed. This is usually NULL unless the log message is supposed to log the start of an exception handler.</param>
    ''' <remarks>
    ''' This is just a wrapper to <seealso cref="CXPlmLog.WriteMessage">CXPlmLog.WriteMessage</seealso>.
    ''' </remarks>
    Public Sub WriteMethodStart(ByVal imLogCaller As String,
                          Optional ByVal imLevel As CXPlmLogLevel = Nothing,
                           Optional ByVal imMessage As String = Nothing,
                           Optional ByVal imCodeLocation As String = Nothing,
                           Optional ByVal imAdditionalInfo As CXPlmLogProperties = Nothing,
                           Optional ByVal imXPlmObject As Object = Nothing,
                           Optional ByVal imException As Exception = Nothing) Implements IXPlmLog.WriteMethodStart
        If _isInitialized = False Or _isLogEnabled = False Or String.IsNullOrEmpty(imLogCaller) = True Then Return

        Dim lLevel As CXPlmLogLevel
        Dim lCodeLoc As String

        'set log level
        If imLevel Is Nothing Then
            ' The default level is the method start/end level, as in WriteMethodEnd.
            lLevel = _methodStartEndLogLevel
        Else
            lLevel = imLevel
        End If
        'set code location
        If String.IsNullOrEmpty(imCodeLocation) = True Then
            ' The configured start marker is the default location. Unlike the end marker, it
            ' causes no context change in WriteMessage.
            lCodeLoc = _theLogConfiguration.MethStartCodeLocation
        Else
            lCodeLoc = imCodeLocation
        End If

        'log beginning of method call
        WriteMessage(imLogCaller,
                     lLevel,
                     imMessage,
                     lCodeLoc,
                     imAdditionalInfo,
                     imXPlmObject,
                     imException)
    End Sub

#End Region

#Region "Initialize"
    ''' <summary>
    ''' Constructor which instantiates singleton parameters which allow access to critical class variables before actual method implementations are available.
    ''' </summary>
    ''' <remarks>Nothing in the constructor shall be executed which throws an exception before the Initialize method has been called.</remarks>
    Friend Sub New()
        ' Only the utilities object is created here. All other setup waits for Initialize.
        _utilities = New XPlmComConnector.CXPlmUtilitiesClass
    End Sub
    ''' <summary>
    ''' Initialize the log instance.
    ''' This must be called before any other actions are performed.
    ''' If the log instance has already been initialized or is just in the course of being initialized then it will not be executed again.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Protected Sub Initialize()

        If _isInitialized = False AndAlso
            _currentlyInitializing = False Then

            ' The flag is set before any work begins, so a nested call reached during
            ' initialization returns at once instead of starting a second run.
            _currentlyInitializing = True
            Try
                'this shall only initialize what is thread safe
                '@note dont initialize context here as context writes text file with content of mdc to disk and this cannot be reverted
                '   => log may not get initialized if this triggers an error
                InitializeAssemblyResolveEventHandler()
                'initialize log4net
                InitializeLog4net()

            Catch ex As Exception
                ' On failure the defaults are filled in and the instance is marked
                ' initialized, so it stays usable and is not initialized again. The exception
                ' is then rethrown for GetInstance to report.
                InitializeEmpty()
                Throw ex
            Finally
                ' Cleared in every case, so the guard never stays set after a failed attempt.
                _currentlyInitializing = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Initialize log after error with default values.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub InitializeEmpty()
        Dim lObjectName As String = ""
        'log configuration
        Try
            ' Each object is created in its own Try, so one failure does not prevent the
            ' others. Objects already created by the failed run are kept.
            If _theLogConfiguration Is Nothing Then
                lObjectName = "Configuration"
                _theLogConfiguration = CType(CXPlmLogConfiguration.GetInstance(Me), CXPlmLogConfiguration)
            End If
        Catch ex As Exception
            Dim LErrorHandler As New CXPlmLogLogErrorHandler
            LErrorHandler.WriteWarning("Initialization of empty log instance failed: " & lObjectName, ex)
        End Try
        Try
            If _theLogContext Is Nothing Then
                lObjectName = "Context"
                _theLogContext = New CXPlmLogContext(Me)
            End If
        Catch ex As Exception
            Dim LErrorHandler As New CXPlmLogLogErrorHandler
            LErrorHandler.WriteWarning("Initialization of empty log instance failed: " & lObjectName, ex)
        End Try
        Try
            If _theLogLevels Is Nothing Then
                lObjectName = "Levels (hard coded)"
                ' The hard-coded level set is used here instead of CXPlmLogLevels.
                _theLogLevels = New CXPlmLogLevelsHardCoded()
            End If
        Catch ex As Exception
            Dim LErrorHandler As New CXPlmLogLogErrorHandler
            LErrorHandler.WriteWarning("Initialization of empty log instance failed: " & lObjectName, ex)
        End Try

        ' The instance is marked initialized even if every step failed. _isLogEnabled is not
        ' touched here, so writes still return early while it is False.
        _isInitialized = True
    End Sub

    Protected Sub InitializeAssemblyResolveEventHandler()

        'subscribe to AssemblyResolveEventHandler
        '@note the dll guard looks after the dll which implements the event handler
        '   => it must be created before the dll goes out of memory
        '   => _theLogInstance is static and will not go away before the session is ending
        'if error then exception will be thrown
        If _isInitialized = False Then
            Try
                ' Runs before InitializeLog4net (see Initialize). Any failure is wrapped, so
                ' Initialize falls back to the defaults.
                CXPlmLog4netResolveHandler.subscribeAssemblyResolveEventHandler()

            Catch ex As Exception
                Throw New ExcXPlmLogInitializationException _
                ("Error during log initialization (AssemblyResolveEventHandler)",
                  ex, Nothing)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Initialize log4net by reading the log configuration file.
    ''' The log4net configuration file must exist and be well structured otherwise an error message will be printed and initialization will fail.
    ''' If log4net configuration file contains no error then log messages can be printed.
    ''' </summary>
    ''' <remarks>XML log configuration file is defined in .NET interface assembly.config file.</remarks>
    ''' <exception cref="ExcXPlmLogInitializationException">If there was an error reading the log4net configuration file.</exception>
    Protected Sub InitializeLog4net()
        ' Holds the messages returned by ConfigureAndWatch, which are attached to the
        ' no-appender exception.
        Dim lConfigInfo As ICollection
        Dim lConfiguredNow As Boolean = False
        'method name used to retrieve log name used to print messages if Log4Net object could not be initialized
        Dim lLogCaller As String = GetLogCaller(MethodBase.GetCurrentMethod())

        'repository.Configured is TRUE only if ConfigureAndWatch has been executed successfully once
        If _isInitialized = False Then
            Try
                'read log config file
                CXPlmLogFactory.InitXPlmApplication()

                'make sure that there is an instance of the configuration file
                If _theLogConfiguration Is Nothing Then
                    ' The configuration object must exist before ConfigureAndWatch, because
                    ' its FileInfo names the file to read and watch.
                    _theLogConfiguration = CType(CXPlmLogConfiguration.GetInstance(Me), CXPlmLogConfiguration)
                End If
                'make sure that there is an instance of the context file
                If _theLogContext Is Nothing Then
                    _theLogContext = New CXPlmLogContext(Me)
                End If
                If _theLogLevels Is Nothing Then
                    _theLogLevels = New CXPlmLogLevels
                End If
                '
                'All methods and gauges use the same log4net repository object
                If MGlobals.Log4netRepository Is Nothing Then
                    _isInitialized = False
                    ' One repository serves all gauges and threads, so it is fetched only if
                    ' none has been stored yet.
                    MGlobals.Log4netRepository = log4net.LogManager.GetRepository()
                End If


                '
                'Configure log4Net logger
                '	=> throws exception if the configuration file contains an error
                '	=> throws exception if there is no appender in the configuration file or the appenders are badly configured
                If MGlobals.Log4netRepository.Configured = False Then
                    'start watching out for configuration changes to the logger configuration file
                    lConfigInfo = log4net.Config.XmlConfigurator.ConfigureAndWatch(_theLogConfiguration.FileInfo)
                    'check whether repository was successfully configured
                    If MGlobals.Log4netRepository.Configured = False Then
                        ' Configured stays False when the file could not be applied. The
                        ' repository's configuration messages travel with the exception so
                        ' GetInstance can list them.
                        Throw New ExcXPlmLogInitializationException _
                        ("Logging configuration file " & _theLogConfiguration.FileName & " is wrong",
                          MGlobals.Log4netRepository.ConfigurationMessages)
                    End If
                    'check whether a valid appender has been created
                    If MGlobals.Log4netRepository.GetAppenders.Count = 0 Then
                        ' A readable file without any working appender would make every
                        ' message vanish, so it is treated as an initialization failure.
                        Throw New ExcXPlmLogInitializationException _
                           ("Config file " & _theLogConfiguration.FileName & " is wrong. No appender has been correctly initialized.",
                            lConfigInfo)
                    End If
                    'add error handler to appenders
                    For Each lAppender As IAppender In MGlobals.Log4netRepository.GetAppenders
                        Try
                            ' An appender not derived from AppenderSkeleton makes this cast
                            ' throw, and that appender keeps its default error handler.
                            CType(lAppender, AppenderSkeleton).ErrorHandler = New CXPlmLogLogErrorHandler_Log4net("Appender '" & lAppender.Name & "'", 5)
                        Catch ex As Exception
                            'ignore errors

                        End Try
                    Next lAppender

                    'remember to write info when Log is initialized with config file
                    lConfiguredNow = True

                    'add event handler which is called when the log configuration has been changed
                    AddHandler MGlobals.Log4netRepository.ConfigurationChanged, AddressOf handleConfigurationChanged

                    GC.Collect()
                End If

                'turn enable / disable on, based on the threshold of the repository
                updateIsLogEnabled()
                ' This level is the default for method start and end messages, and for script
                ' calls at those locations. It is assigned only here.
                _methodStartEndLogLevel = _theLogLevels.Debug
                ' Set once log4net is configured and the levels are known. A later exception
                ' still ends in InitializeEmpty, which keeps it True.
                _isInitialized = True

                'write info when Log is initialized with config file
                If lConfiguredNow = True Then
                    WriteMessage(lLogCaller, Levels.Info, "log4net initialized using file " & _theLogConfiguration.FileName)
                End If

                '
                'If log is enabled and there are configuration messages then print the messages after the initialization of the log
                If _isLogEnabled = True And
                    MGlobals.Log4netRepository.ConfigurationMessages.Count > 0 And
                    MGlobals.Log4netRepository.GetAppenders.Count > 0 Then
                    ' Configuration messages are printed only when logging is enabled, at
                    ' least one message exists and an appender is present.
                    Dim lLog As log4net.ILog = log4net.LogManager.GetLogger(lLogCaller)
                    For Each lMsg As Object In MGlobals.Log4netRepository.ConfigurationMessages
                        Dim lLevel As CXPlmLogLevel
                        'change level to warning if the message contains the keyword "ERROR" but not [ERROR]
                        If InStr(lMsg.ToString, "ERROR") > 0 And InStr(lMsg.ToString, "[ERROR]") = 0 Then
                            lLevel = Levels.Warn
                        Else
                            lLevel = Levels.DebugFinest
                        End If
                        'we do not need a context for the initialization
                        _WriteMessage(lLog, lLevel, lMsg.ToString,,,,, "")
                    Next
                End If

            Catch ex As ExcXPlmLogInitializationException
                'nest initialization exception for use in the catch of Initialize method
                Throw ex
            Catch ex As Exception
                ' Other exceptions are wrapped in the initialization type, so GetInstance can
                ' handle all failures alike.
                Throw New ExcXPlmLogInitializationException _
                       ("Error during log initialization",
                        ex, Nothing)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Handle changes to the log4net configuration file.
    ''' </summary>
    ''' <remarks>
    ''' This method reads the most recent version of the LormeVex configuration.
    ''' </remarks>
    Private Sub handleConfigurationChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' A changed file can switch the threshold to Off or back, so the enabled flag is
        ' re-read from the repository on every change, in the same way as updateIsLogEnabled.
        If MGlobals.Log4netRepository.Threshold = log4net.Core.Level.Off Then
            _isLogEnabled = False
        Else
            _isLogEnabled = True
        End If
        Dim lLogCaller As String = GetLogCaller(MethodBase.GetCurrentMethod())
        'update the configuration settings
        '   any error will have already been printed in the task which called this
        Try
            ' Re-reads the LormeVex settings, so they follow the file without a restart.
            CType(Configuration, CXPlmLogConfiguration).ReadConfiguration()
        Catch ex As Exception
            ' A failure is logged as a warning through the log itself.
            WriteMessage(lLogCaller, Levels.Warn, "Error updating XPlm log settings",,,, ex)
        End Try
    End Sub

#End Region

#Region "Thread Context (Diagnostic Context)"
    ''' <summary>
    ''' Push additional info parameters on the 
    '''  log4net Diagnostic Context (log4net.mdc) stack.
    ''' </summary>
    ''' <remarks>Every single push needs to be followed by a corresponding pop.</remarks>
    Private Sub PushAdditionalInfo(ByVal imAdditionalInfo As CXPlmLogProperties)
        '------------------
        '- Push info
        '------------------
        For Each lEntry As KeyValuePair(Of String, String) In imAdditionalInfo
            ' Each key gets its own thread context stack, so a layout can print the value by
            ' key name. PopAdditionalInfo removes the values pushed for one message.
            log4net.ThreadContext.Stacks.Item(lEntry.Key).Push(lEntry.Value)
        Next

    End Sub
    Private Sub PopAdditionalInfo(ByVal imAdditionalInfo As CXPlmLogProperties)
        ' Pops once per entry, so every key stack returns to its previous depth.
        For Each lEntry As KeyValuePair(Of String, String) In imAdditionalInfo
            log4net.ThreadContext.Stacks.Item(lEntry.Key).Pop()
        Next
    End Sub

    ''' <summary>
    ''' Read the repository threshold and update enable log
    ''' </summary>
    ''' <remarks>
    ''' The log is disabled if the threshold of the repository is Off.
    ''' </remarks>
    Private Sub updateIsLogEnabled()
        If MGlobals.Log4netRepository.Threshold = log4net.Core.Level.Off Then
            _isLogEnabled = False
        Else
            _isLogEnabled = True
        End If

    End Sub
#End Region

#Region "File"
    ''' <summary>
    ''' this method converts the xplmdocument to a string and removes the name tag in the elements structure, table and field
    ''' and adds name as an attribute to the relevant element
    ''' it also replaces the value tag with value as an attribute in element field
    ''' </summary>
    ''' <returns></returns>
    ''' <param name="imXmlString">The string containing the xml data</param>
    ''' <param name="XmlWrapperElement">Optional parameter of type XElement, which contains the XElement to which the Xml document shall be added to. If NULL then a new XElement object will be returned which containes the XML document as first entry </param>
    ''' <remarks>Moving the name and value tags into attributes avoids duplication and improves readability for the user.
    ''' If the string cannot be converted then it is returned unchanged.</remarks>
    Friend Function convertXmlString(ByVal imXmlString As String, Optional ByRef XmlWrapperElement As XElement = Nothing) As String
        ' Nothing and empty strings are returned as given.
        If String.IsNullOrEmpty(imXmlString) = True Then
            Return imXmlString
        End If
        Try
            'Xml string to XElement (LINQ tree)
            Dim lXmlDocument As XDocument = XDocument.Parse(imXmlString)

            'replace "Name" tag with Name attribute for Structure element
            '------------------------------------------------------------
            For Each lelem As XElement In lXmlDocument.Descendants(XName.Get("Structure", ""))
                ' The Name child becomes an attribute and the child is removed:
                ' <Table><Name>T1</Name>…</Table> becomes <Table Name="T1">…</Table>. Without
                ' a Name child the axis value is Nothing, and no Name attribute is kept.
                lelem.@Name = lelem.<Name>.Value
                lelem.Elements("Name").Remove()
            Next
            'replace "Name" tag with Name attribute for Table element
            '--------------------------------------------------------
            For Each lelem As XElement In lXmlDocument.Descendants(XName.Get("Table", ""))
                lelem.@Name = lelem.<Name>.Value
                lelem.Elements("Name").Remove()
            Next
            ' replace name and value tags with attributes for Field Element
            '--------------------------------------------------------------
            For Each lelem As XElement In lXmlDocument.Descendants(XName.Get("Field", ""))
                'replace name and value tag for Field Element
                lelem.@Name = lelem.<Name>.Value
                ' For Field both children move into attributes:
                ' <Field><Name>Alt</Name><Value>100</Value></Field> becomes <Field Name="Alt"
                ' Value="100" />. Only elements without a namespace match these Descendants
                ' calls.
                lelem.@Value = lelem.<Value>.Value
                lelem.Elements("Name").Remove()
                lelem.Elements("Value").Remove()
            Next

            'XElement to string, XmlWrapperElement(xml) is not null if this method is called on that basis.
            Dim textwriter As New IO.StringWriter
            Dim xmlTextWriter As New System.Xml.XmlTextWriter(textwriter)
            xmlTextWriter.Formatting = System.Xml.Formatting.Indented
            ' The output is indented with three spaces per level.
            xmlTextWriter.Indentation = 3

            If XmlWrapperElement Is Nothing Then
                lXmlDocument.WriteTo(xmlTextWriter)
            Else
                ' With a wrapper, the converted root is added to it and the whole wrapper is
                ' written, so the ByRef wrapper holds the document afterwards.
                XmlWrapperElement.Add(lXmlDocument.Root)
                XmlWrapperElement.WriteTo(xmlTextWriter)
            End If

            Return textwriter.ToString()
        Catch ex As Exception
        End Try
        ' Any parse or write error returns the input unchanged.
        Return imXmlString
    End Function
#End Region

#Region "IWelriVik"

    Friend ReadOnly Property Log4NetRepository As Object
        Get
            Return MGlobals.Log4netRepository
        End Get
    End Property

    ''' <summary>
    ''' This is Private, so it is reached only through IWelriVik. It forwards to the public
    ''' property, so both interfaces share one flag and one threshold.
    ''' </summary>
    Private Property IsEnabled1 As Boolean Implements IWelriVik.IsEnabled
        Get
            Return Me.IsEnabled
        End Get
        Set(value As Boolean)
            Me.IsEnabled = value
        End Set
    End Property

    Public Sub WriteMessage(imLogCaller As String,
                            imLevel As Integer,
                            imMessage As String,
                            Optional imCodeLocation As String = Nothing,
                            Optional imXPlmObject As Object = Nothing) Implements IWelriVik.WriteMessage

        If _isInitialized = False Or _isLogEnabled = False Or String.IsNullOrEmpty(imLogCaller) = True Then Return
        Try
            'try to get the log level from integer
            'take care of old scripts which pass integer levels and short code location strings

            Dim lLevel As CXPlmLogLevel

            Dim lCodeLocation As String = imCodeLocation

            'map the code location strings used by scripts to the code locations read from the configuration file
            Select Case lCodeLocation
                ' Shorthand markers from scripts are mapped to the configured markers, so a
                ' script end call also clears the caller's context in WriteMessage. Select
                ' Case compares exactly: "START" is left as given.
                Case "->", "-->", "--->", "Start", "start", "Begin", "begin"
                    lCodeLocation = _theLogConfiguration.MethStartCodeLocation
                Case "<-", "<--", "<---", "End", "end", "Finish", "finish"
                    lCodeLocation = _theLogConfiguration.MethEndCodeLocation
            End Select

            'get log level from integer
            lLevel = CType(_theLogLevels, CXPlmLogLevels).GetByIntegerKey(imLevel)
            ' OrElse keeps Value from being read on Nothing. At a start or end location, an
            ' unknown level, or one strictly between the start/end level and Err, is replaced
            ' by the start/end level. Err and above, and levels at or below the start/end
            ' level, are kept.
            If (lLevel Is Nothing OrElse (lLevel.Value() < _theLogLevels.Err.Value() And lLevel.Value() > _methodStartEndLogLevel.Value())) And
                (lCodeLocation = _theLogConfiguration.MethStartCodeLocation Or lCodeLocation = _theLogConfiguration.MethEndCodeLocation) Then
                'use method start end log level
                lLevel = _methodStartEndLogLevel
            End If

            'print the default success or error message from the configuration file if the message is empty
            Dim lMessage As String

            If String.IsNullOrEmpty(imMessage) = True Then
                ' The raw integer decides the default text: below Err gives the success text,
                ' Err and above gives the error text. This applies also at locations that are
                ' not a method end.
                If imLevel < _theLogLevels.Err.Value() Then
                    lMessage = Configuration.MethEndTextSuccess
                Else
                    lMessage = Configuration.MethEndTextError
                End If
            Else
                lMessage = imMessage
            End If

            WriteMessage(imLogCaller,
                         lLevel,
                         lMessage,
                         lCodeLocation,
                         Nothing,
                         imXPlmObject,
                         Nothing)
        Catch ex As Exception
            Try
                Dim lLogCaller As String = GetLogCaller(MethodBase.GetCurrentMethod())
                ' Errors are reported through WriteException under this method's name. A
                ' failure there is ignored, so nothing reaches the COM caller.
                WriteException(lLogCaller, ex)
            Catch
                ' ignore errors
            End Try

        End Try
    End Sub

#End Region
End Class
