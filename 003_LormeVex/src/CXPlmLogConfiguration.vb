Imports System.IO
Imports System.Xml

''' <summary>
''' The session log's configuration file: log4net.config in the root folder (the environment
''' variable fenraTraRootDir, else the folder of LormeVex.dll). log4net reads its log4net
''' element; the LormeVex element holds the settings below, each a child element of that name.
''' LogFolder and DataFilePath may be relative to the file's folder; both are created, and
''' LogFolder is handed to the log4net file names as %property{xplm_logdir}.
''' </summary>
Friend Class CXPlmLogConfiguration : Implements IXPlmLogConfiguration
    Friend Const constFileName As String = "log4net.config"
    Friend Const constLogFolderPropertyName As String = "xplm_logdir"
    Private Shared _theInstance As CXPlmLogConfiguration
    Private Shared ReadOnly _levels As New CXPlmLogLevels

    Private ReadOnly _theLog As CXPlmLog
    Private ReadOnly _fileName As String
    Private _thresholdToEnableLog As CXPlmLogLevel = _levels.All
    Private _dataFileMinLogLevel As CXPlmLogLevel = _levels.Err
    Private _dataFilePath As String = ""

    Friend Shared Function GetInstance(ByVal imLog As CXPlmLog) As IXPlmLogConfiguration
        If _theInstance Is Nothing Then _theInstance = New CXPlmLogConfiguration(imLog)
        Return _theInstance
    End Function

    Private Sub New(ByVal imLog As CXPlmLog)
        _theLog = imLog
        Dim lRoot As String = Environment.GetEnvironmentVariable("fenraTraRootDir")
        If String.IsNullOrEmpty(lRoot) Then lRoot = Path.GetDirectoryName(GetType(CXPlmLogConfiguration).Assembly.Location)
        _fileName = Path.GetFullPath(Path.Combine(lRoot, constFileName))
        log4net.GlobalContext.Properties(constLogFolderPropertyName) = Path.GetDirectoryName(_fileName)
        ReadConfiguration()
    End Sub

    Public ReadOnly Property FileName As String
        Get
            Return _fileName
        End Get
    End Property

    Public ReadOnly Property FileInfo As FileInfo
        Get
            Return New FileInfo(_fileName)
        End Get
    End Property

    Public ReadOnly Property ThresholdToEnableLog As CXPlmLogLevel Implements IXPlmLogConfiguration.ThresholdToEnableLog
        Get
            Return _thresholdToEnableLog
        End Get
    End Property

    Public ReadOnly Property DataFileMinLogLevel As CXPlmLogLevel Implements IXPlmLogConfiguration.DataFileMinLogLevel
        Get
            Return _dataFileMinLogLevel
        End Get
    End Property

    Public Property MethEndTextSuccess As String = "Method ended successfully" Implements IXPlmLogConfiguration.MethEndTextSuccess
    Public Property MethEndTextError As String = "Method ended with error" Implements IXPlmLogConfiguration.MethEndTextError
    Public Property ValueDelimiter As String = ", " Implements IXPlmLogConfiguration.ValueDelimiter
    Public Property SeparatorLine As String = New String("-"c, 80)
    Public Property MethStartCodeLocation As String = "MethodStart"
    Public Property MethEndCodeLocation As String = "MethodEnd"

    ''' <summary>Folder of the data files; "" when none is configured.</summary>
    Public ReadOnly Property DataFilePath As String
        Get
            Return _dataFilePath
        End Get
    End Property

    ''' <summary>
    ''' Reads the LormeVex settings. A missing file or element keeps the current values; an
    ''' unknown level name gives Info.
    ''' </summary>
    Friend Sub ReadConfiguration()
        If Not File.Exists(_fileName) Then Return
        Dim lDocument As New XmlDocument
        lDocument.Load(_fileName)
        Dim lSection As XmlNode = lDocument.SelectSingleNode("//LormeVex")
        If lSection Is Nothing Then Return
        Dim lFolder As String = Path.GetDirectoryName(_fileName)
        For Each lSetting As XmlNode In lSection.ChildNodes
            If lSetting.NodeType <> XmlNodeType.Element Then Continue For
            Dim lValue As String = lSetting.InnerText
            Select Case lSetting.Name
                Case "ThresholdToEnableLog" : _thresholdToEnableLog = _levels.Item(lValue.Trim().ToUpperInvariant())
                Case "DataFileMinLogLevel" : _dataFileMinLogLevel = _levels.Item(lValue.Trim().ToUpperInvariant())
                Case "MethEndTextSuccess" : MethEndTextSuccess = lValue
                Case "MethEndTextError" : MethEndTextError = lValue
                Case "ValueDelimiter" : ValueDelimiter = lValue
                Case "SeparatorLine" : SeparatorLine = lValue
                Case "MethStartCodeLocation" : MethStartCodeLocation = lValue
                Case "MethEndCodeLocation" : MethEndCodeLocation = lValue
                Case "DataFilePath"
                    _dataFilePath = If(lValue = "", "", Directory.CreateDirectory(Path.Combine(lFolder, lValue)).FullName)
                Case "LogFolder"
                    log4net.GlobalContext.Properties(constLogFolderPropertyName) = Directory.CreateDirectory(Path.Combine(lFolder, lValue)).FullName
            End Select
        Next
    End Sub
End Class
