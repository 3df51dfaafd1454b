Imports XPlmComConnector

''' <summary>
''' Process-wide state of the script engine, shared by its modules.
''' </summary>
Module MGlobal
    Public utilities As CXPlmUtilities
    Public factory As CXPlmClassFactory
    Public app As CXPlmComApplication
    Public comLog As WelriVik.LogManager = Nothing
    Public pdmpLoggingTagName As String = "FileFormatPluginScriptengine"
    ''' <summary>
    ''' 0 shows errors in a message box, 1 keeps the text in errorMessage (property ErrorHandlerType).
    ''' </summary>
    Public errorHandlerType As Long = 0
    Public errorMessage As String = Nothing
    ''' <summary>
    ''' Seconds to wait for the CAD system to start (property TimeForCADSystemToStart).
    ''' </summary>
    Public TimeForCADSystemToStart As Integer = 30
End Module
