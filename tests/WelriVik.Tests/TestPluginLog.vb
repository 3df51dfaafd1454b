' A log writer plug-in for the Type CustomLog: LogManager loads the first class of this assembly
' that implements ILog. It keeps the lines it is given in Lines.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Members implement ILog through ILog4 while only ILog5 is listed, which compiles only if ILog5
''' inherits them. Only Create, WriteInfo and Close record anything; every other member is empty or
''' returns a constant.
''' </summary>
Public Class TestPluginLog
    Implements ILog5

    ''' <summary>
    ''' Lines is shared by every instance and every test. Parallelization is disabled for this
    ''' assembly, and the plug-in test clears it before use.
    ''' </summary>
    Public Shared ReadOnly Lines As New List(Of String)

    ''' <summary>
    ''' Enabled starts True, so a freshly created plug-in reports itself enabled.
    ''' </summary>
    Public Property Enabled As Boolean = True Implements ILog3.Enabled
    Public Property LogLevel As Integer Implements ILog.LogLevel
    Public Property LogFile As String Implements ILog.LogFile

    ''' <summary>
    ''' Records Create followed by the title, so Title Plug gives Create Plug. It stores the file
    ''' and level, ignores version and pData, and always reports success.
    ''' </summary>
    Public Function Create(file As String, level As Integer, title As String, version As String, pData As Object) As Boolean Implements ILog.Create
        LogFile = file : LogLevel = level : Lines.Add("Create " & title)
        Return True
    End Function
    Public Sub WriteInfo(tag As String, level As Integer, s As String) Implements ILog.WriteInfo
        ' The same level filter a manager applies: the line is kept when level is at most
        ' LogLevel. Tag T with text via plugin is recorded as T via plugin.
        If level <= LogLevel Then Lines.Add($"{tag} {s}")
    End Sub
    Public Sub Close() Implements ILog.Close
        ' Close records its line unconditionally, even if Create was never called. Because it is
        ' recorded last, the plug-in test can check the order.
        Lines.Add("Close")
    End Sub
    Public Sub WriteError(tag As String, level As Integer, s As String) Implements ILog.WriteError
    End Sub
    Public Sub WriteWarning(tag As String, level As Integer, s As String) Implements ILog.WriteWarning
    End Sub
    Public Sub WriteFormatFile(tag As String, level As Integer, format As String, file As String) Implements ILog.WriteFormatFile
    End Sub
    Public Sub Enter(tag As String, level As Integer, name As String) Implements ILog.Enter
    End Sub
    Public Sub Leave(tag As String, level As Integer) Implements ILog.Leave
    End Sub
    Public Sub Register(key As String, name As String) Implements ILog.Register
    End Sub
    ''' <summary>
    ''' Register keeps nothing, so GetName returns the tag unchanged.
    ''' </summary>
    Public Function GetName(tag As String) As String Implements ILog.GetName
        Return tag
    End Function
    Public Sub WriteField(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILog.WriteField
    End Sub
    Public Sub WriteFieldCollection(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILog.WriteFieldCollection
    End Sub
    Public Sub WriteFieldCollectionTable(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILog.WriteFieldCollectionTable
    End Sub
    Public Sub WriteStructure(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILog.WriteStructure
    End Sub
    Public Sub WriteStructureCollection(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILog.WriteStructureCollection
    End Sub
    Public Sub WriteTable(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILog.WriteTable
    End Sub
    Public Sub WriteTableCollection(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILog.WriteTableCollection
    End Sub
    Public Sub WriteParameterList(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILog.WriteParameterList
    End Sub
    Public Sub WriteXPlmDocument(tag As String, level As Integer, pObj As Object, depth As Integer, toXml As Boolean) Implements ILog.WriteXPlmDocument
    End Sub
    Public Function WriteObject(pData As Object, workspace As String) As String Implements ILog.WriteObject
        Return ""
    End Function
    Public Function WriteObject2(tag As String, level As Integer, pData As Object, Optional workspace As String = "") As String Implements ILog2.WriteObject2
        Return ""
    End Function
    Public Function WriteObject3(tag As String, level As Integer, pData As Object, Optional workspace As String = "", Optional prefix As String = "", Optional suffix As String = "") As String Implements ILog2.WriteObject3
        Return ""
    End Function
    Public Sub WriteFormatStringArray(tag As String, level As Integer, format As String, args() As String) Implements ILog2.WriteFormatStringArray
    End Sub
    Public Function GetWorkspace(additionalPath As String) As String Implements ILog4.GetWorkspace
        Return ""
    End Function
    Public Sub WriteRaw(tag As String, level As Integer, pData As Object) Implements ILog4.WriteRaw
    End Sub
    ''' <summary>
    ''' The file-writing member returns an empty string instead of writing, so nothing reaches disk.
    ''' </summary>
    Public Function WriteObjectToFile(tag As String, level As Integer, pData As Object, workspace As String) As Object Implements ILog5.WriteObjectToFile
        Return ""
    End Function
End Class
