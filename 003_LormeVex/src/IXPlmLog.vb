''' <summary>
''' The session log as .NET callers use it. CXPlmLogFactory.GetLog returns it.
''' </summary>
Public Interface IXPlmLog
    ''' <summary>
    ''' The level objects that callers pass as imLevel to the Write methods below.
    ''' </summary>
    ReadOnly Property Levels() As IXPlmLogLevels
    Function GetLogCaller(imSysReflectionMethodBase As System.Reflection.MethodBase) As String
    ''' <summary>
    ''' Only imLogCaller is required. For imXPlmObject, getXMLStringFromXPlmObject prints XML only
    ''' for an IXPlmDocument; any other object gives no XML, and so no data file.
    ''' </summary>
    Sub WriteError(ByVal imLogCaller As String,
                   Optional ByVal imException As Exception = Nothing,
                   Optional ByVal imLevel As CXPlmLogLevel = Nothing,
                   Optional ByVal imMessage As String = Nothing,
                   Optional ByVal imCodeLocation As String = Nothing,
                   Optional ByVal imAdditionalInfo As CXPlmLogProperties = Nothing,
                   Optional ByVal imXPlmObject As Object = Nothing)
    ''' <summary>
    ''' Unlike WriteError, the exception is required here, and it is the second argument.
    ''' </summary>
    Sub WriteException(ByVal imLogCaller As String,
                       ByVal imException As Exception,
                       Optional ByVal imLevel As CXPlmLogLevel = Nothing,
                       Optional ByVal imMessage As String = Nothing,
                       Optional ByVal imCodeLocation As String = Nothing,
                       Optional ByVal imAdditionalInfo As CXPlmLogProperties = Nothing,
                       Optional ByVal imXPlmObject As Object = Nothing)
    ''' <summary>
    ''' The level is required and the exception comes last. This matches WriteMessage, not
    ''' WriteError, so positional calls must follow each signature.
    ''' </summary>
    Sub WriteSeparatorLine(ByVal imLogCaller As String, ByVal imLevel As CXPlmLogLevel, Optional ByVal imMessage As String = Nothing, Optional ByVal imCodeLocation As String = Nothing, Optional ByVal imAdditionalInfo As CXPlmLogProperties = Nothing, Optional ByVal imXPlmObject As Object = Nothing, Optional ByVal imException As Exception = Nothing)
    ''' <summary>
    ''' Both the level and the message are required here. IWelriVik offers a narrower overload that
    ''' takes an integer level.
    ''' </summary>
    Sub WriteMessage(ByVal imLogCaller As String,
                     ByVal imLevel As CXPlmLogLevel,
                     ByVal imMessage As String,
                     Optional ByVal imCodeLocation As String = Nothing,
                     Optional ByVal imAdditionalInfo As CXPlmLogProperties = Nothing,
                     Optional ByVal imXPlmObject As Object = Nothing,
                     Optional ByVal imException As Exception = Nothing)
    ''' <summary>
    ''' imSuccess defaults to True. The success and error texts come from MethEndTextSuccess and
    ''' MethEndTextError of the configuration.
    ''' </summary>
    Sub WriteMethodEnd(ByVal imLogCaller As String,
                       Optional ByVal imSuccess As Boolean = True,
                       Optional ByVal imLevel As CXPlmLogLevel = Nothing,
                       Optional ByVal imMessage As String = Nothing,
                       Optional ByVal imCodeLocation As String = Nothing,
                       Optional ByVal imAdditionalInfo As CXPlmLogProperties = Nothing,
                       Optional ByVal imXPlmObject As Object = Nothing,
                       Optional ByVal imException As Exception = Nothing)
    ''' <summary>
    ''' Same as WriteMethodEnd with imSuccess True, with the exception as the last argument.
    ''' </summary>
    Sub WriteMethodEndSuccess(ByVal imLogCaller As String,
                              Optional ByVal imLevel As CXPlmLogLevel = Nothing,
                              Optional ByVal imMessage As String = Nothing,
                              Optional ByVal imCodeLocation As String = Nothing,
                              Optional ByVal imAdditionalInfo As CXPlmLogProperties = Nothing,
                              Optional ByVal imXPlmObject As Object = Nothing,
                              Optional ByVal imException As Exception = Nothing)
    ''' <summary>
    ''' Same as WriteMethodEnd with imSuccess False. Here the exception moves to the second
    ''' position, as in WriteError.
    ''' </summary>
    Sub WriteMethodEndError(ByVal imLogCaller As String,
                            Optional ByVal imException As Exception = Nothing,
                            Optional ByVal imLevel As CXPlmLogLevel = Nothing,
                            Optional ByVal imMessage As String = Nothing,
                            Optional ByVal imCodeLocation As String = Nothing,
                            Optional ByVal imAdditionalInfo As CXPlmLogProperties = Nothing,
                            Optional ByVal imXPlmObject As Object = Nothing)
    ''' <summary>
    ''' Pass the same imLogCaller string to the matching WriteMethodEnd call, since the context
    ''' drops values by that string.
    ''' </summary>
    Sub WriteMethodStart(ByVal imLogCaller As String,
                         Optional ByVal imLevel As CXPlmLogLevel = Nothing,
                         Optional ByVal imMessage As String = Nothing,
                         Optional ByVal imCodeLocation As String = Nothing,
                         Optional ByVal imAdditionalInfo As CXPlmLogProperties = Nothing,
                         Optional ByVal imXPlmObject As Object = Nothing,
                         Optional ByVal imException As Exception = Nothing)
End Interface

''' <summary>
''' The session log as scripts use it: integer levels and the short start and end markers.
''' </summary>
Public Interface IWelriVik
    ''' <summary>
    ''' Writable, so a script can switch the log on and off at run time.
    ''' </summary>
    Property IsEnabled As Boolean
    ''' <summary>
    ''' The level is a plain Integer. With the hard-coded table, 40000 is INFO and 70000 is ERROR.
    ''' There are no additional-info or exception parameters.
    ''' </summary>
    Sub WriteMessage(imLogCaller As String,
                     imLevel As Integer,
                     imMessage As String,
                     Optional imCodeLocation As String = Nothing,
                     Optional imXPlmObject As Object = Nothing)
End Interface

''' <summary>
''' The levels of the session log, from Off (highest) to All (lowest).
''' </summary>
Public Interface IXPlmLogLevels
    ''' <summary>
    ''' In CXPlmLogLevelsHardCoded each item is a KeyValuePair keyed by name, not a CXPlmLogLevel.
    ''' </summary>
    Function GetEnumerator() As IEnumerator
    ReadOnly Property Off() As CXPlmLogLevel
    ReadOnly Property Emergency() As CXPlmLogLevel
    ReadOnly Property Fatal() As CXPlmLogLevel
    ReadOnly Property Alert() As CXPlmLogLevel
    ReadOnly Property Critical() As CXPlmLogLevel
    ReadOnly Property Severe() As CXPlmLogLevel
    ReadOnly Property Err() As CXPlmLogLevel
    ''' <summary>
    ''' Bracketed because Error is a Visual Basic keyword. In CXPlmLogLevelsHardCoded it returns the
    ''' same level as Err.
    ''' </summary>
    ReadOnly Property [Error]() As CXPlmLogLevel
    ReadOnly Property Warn() As CXPlmLogLevel
    ReadOnly Property Notice() As CXPlmLogLevel
    ReadOnly Property Info() As CXPlmLogLevel
    ReadOnly Property Debug() As CXPlmLogLevel
    ''' <summary>
    ''' Backed by the keys "FINER" (20000) and "FINEST" (10000) in the hard-coded table.
    ''' </summary>
    ReadOnly Property DebugFiner() As CXPlmLogLevel
    ReadOnly Property DebugFinest() As CXPlmLogLevel
    ReadOnly Property All() As CXPlmLogLevel
End Interface

''' <summary>
''' The LormeVex settings read from the log configuration file.
''' </summary>
Public Interface IXPlmLogConfiguration
    ''' <summary>The repository threshold set when the log is enabled.</summary>
    ReadOnly Property ThresholdToEnableLog As CXPlmLogLevel
    ''' <summary>Messages with a document at or above this level also write the document to a data file.</summary>
    ReadOnly Property DataFileMinLogLevel As CXPlmLogLevel
    ''' <summary>
    ''' Defaults in CXPlmLogConfiguration: "Method ended successfully" and, for the next property,
    ''' "Method ended with error". Both can be set in the LormeVex element of the configuration
    ''' file.
    ''' </summary>
    ReadOnly Property MethEndTextSuccess As String
    ReadOnly Property MethEndTextError As String
    ''' <summary>Separates key=value pairs of additional info and context.</summary>
    ReadOnly Property ValueDelimiter As String
End Interface

''' <summary>
''' Values printed with every log message (log4net property xplm_context); a method end drops
''' those of its caller.
''' </summary>
Public Interface IXPlmLogContext
    ''' <summary>
    ''' CXPlmLogContext implements this with an empty body, so a call has no effect there.
    ''' </summary>
    Sub RemoveValues(imLogCaller As String)
End Interface
