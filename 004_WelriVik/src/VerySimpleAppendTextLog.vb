' Keeps a plain-text log where every entry is a single line appended with File.AppendAllText,
' which opens and closes the file on each write and takes no lock. Each line carries a timestamp,
' a random per-instance number, the tag, the level and the name most recently pushed by Enter. An
' entry is written only when its level is less than or equal to LogLevel. Create sets the path and
' level, appends a CREATE line and starts a stopwatch, and Close appends the elapsed time.
' Structured objects go through XPlmDataTypeConverter, either into a log line or, with
' WriteObjectToFile, into a separate file. The WriteObject methods pass tag and level to
' WriteObject through fields rather than parameters.
Option Explicit On
Option Strict On
Imports System.IO

''' <summary>
''' The idea of this am extremely lightweight log is to have no locks during the appending process. Timestamps and other information
''' is preserved but no display style is implemented. This log does NOT manage start/end situation. The log file grows and Log Manager will split it.
''' </summary>
Friend Class VerySimpleAppendTextLog
    Implements ILog5

#Region "Log properties"
    Private _Enabled As Boolean = True
    Public Property Enabled As Boolean Implements ILog3.Enabled
        Get
            Return _Enabled
        End Get
        Set(value As Boolean)
            _Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' Starts at 0 until Create sets it, so before then only entries at level 0 or below pass the
    ''' level checks.
    ''' </summary>
    Private _LogLevel As Integer
    Public Property LogLevel As Integer Implements ILog.LogLevel
        Get
            Return _LogLevel
        End Get
        Set(value As Integer)
            _LogLevel = value
        End Set
    End Property

    Private _LogFile As String
    Public Property LogFile As String Implements ILog.LogFile
        Get
            Return _LogFile
        End Get
        Set(value As String)
            _LogFile = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' A single Random shared by all instances, from which each log draws its id.
    ''' </summary>
    Private Shared ReadOnly SharedRandom As Random = New Random()
    ''' <summary>
    ''' Holds the names pushed by Enter; the top one labels each line until the matching Leave
    ''' removes it.
    ''' </summary>
    Private ReadOnly m_stack As Stack = New Stack
    Private ReadOnly m_watch As Stopwatch = New Stopwatch
    ''' <summary>
    ''' Next(999999) yields a value from 0 to 998998 plus one more, that is 0 through 999998. It
    ''' lets lines from different instances appending to the same file be told apart.
    ''' </summary>
    Private ReadOnly m_rndID As Integer = SharedRandom.Next(999999)
    ''' <summary>
    ''' Empty until Create sets it, and GetWorkspace builds its paths from it.
    ''' </summary>
    Private m_baseTempLocation As String = String.Empty
    ''' <summary>
    '''The field used to supply the level to the conversion function. Default = 1
    ''' </summary>
    Private m_writeObjectLevel As Integer = 1
    ''' <summary>
    ''' The field used to supply the <see cref="m_writeObjectTag"/> to the conversion function. Default = empty.
    ''' </summary>
    Private m_writeObjectTag As String = String.Empty
    Private m_prefix As String = String.Empty
    Private m_suffix As String = String.Empty

    Private Function GetCurrentMethod() As String
        ' With "Save" on top of the stack this returns " - Save"; with an empty stack it returns
        ' an empty string, so that part of the line simply disappears.
        Return If(m_stack.Count > 0, $" - {m_stack.Peek}", "")
    End Function

    Private Sub AppendText(ByVal tag As String, ByVal level As Integer, ByVal s As String)
        ' With id 4217, tag LW and level 100 the line reads "<timestamp> -   4217 - LW - 100 -
        ' Save - text". The {m_rndID,6} format pads the id to six characters on the left. Nothing
        ' here catches errors, so I/O failures reach the caller.
        File.AppendAllText(LogFile, $"{Now:yyyy-MM-dd HH:mm:ss.fff} - {m_rndID,6} - {tag} - {level}{GetCurrentMethod()} - {s}{vbCrLf}")
    End Sub

    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc />
    '''------------------------------------------------------------------------------------------------
    Public Sub WriteFormatStringArray(ByVal tag As String, ByVal level As Integer, ByVal format As String, ByVal args() As String) Implements ILog2.WriteFormatStringArray
        If level > LogLevel Then Return
        ' Casting the String array to Object() passes its elements as the format arguments, so
        ' args(0) fills {0}, args(1) fills {1} and so on, instead of the whole array filling {0}.
        AppendText(tag, level, String.Format(format, CType(args, Object())))
    End Sub

    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc />
    '''------------------------------------------------------------------------------------------------
    Public Sub WriteFormatFile(ByVal tag As String, ByVal level As Integer, ByVal format As String, ByVal file As String) Implements ILog.WriteFormatFile
        If level > LogLevel Then Return
        ' The file name is the only argument, so only {0} in the format can be filled.
        AppendText(tag, level, String.Format(format, file))
    End Sub

    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc />
    '''------------------------------------------------------------------------------------------------
    Public Sub [Enter](ByVal tag As String, ByVal level As Integer, ByVal name As String) Implements ILog.Enter
        ' The name is pushed before the level check because Leave pops regardless of level;
        ' without this order, filtered Enter calls would let Leave pop names that belong to outer
        ' calls.
        m_stack.Push(name)
        If level > LogLevel Then Return
        AppendText(tag, level, "-->")
    End Sub

    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc />
    '''------------------------------------------------------------------------------------------------
    Public Sub Leave(ByVal tag As String, ByVal level As Integer) Implements ILog.Leave
        ' The "<--" line is written before the pop so that it still carries the name of the method
        ' being left. The Count guard makes an unmatched Leave do nothing.
        If LogLevel >= level Then AppendText(tag, level, "<--")
        If m_stack.Count > 0 Then m_stack.Pop()
    End Sub

    Public Sub WriteRaw(tag As String, level As Integer, pData As Object) Implements ILog4.WriteRaw
        If level > LogLevel Then Return
        ' The interpolation calls ToString on pData, and Nothing becomes an empty entry text.
        AppendText(tag, level, $"{pData}")
    End Sub

    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc />
    '''------------------------------------------------------------------------------------------------
    Public Sub WriteInfo(ByVal tag As String, ByVal level As Integer, ByVal s As String) Implements ILog.WriteInfo
        If level > LogLevel Then Return
        AppendText(tag, level, s)
    End Sub

    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc />
    '''------------------------------------------------------------------------------------------------
    Public Sub WriteError(ByVal tag As String, ByVal level As Integer, ByVal s As String) Implements ILog.WriteError
        If level > LogLevel Then Return
        AppendText(tag, level, $"ERROR - {s}")
    End Sub

    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc />
    '''------------------------------------------------------------------------------------------------
    Public Sub WriteWarning(ByVal tag As String, ByVal level As Integer, ByVal s As String) Implements ILog.WriteWarning
        If level > LogLevel Then Return
        AppendText(tag, level, $"Warning - {s}")
    End Sub

    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc />
    '''------------------------------------------------------------------------------------------------
    <Obsolete("Will be handled by log manager.")>
    Public Sub Register(ByVal key As String, ByVal name As String) Implements ILog.Register
        'Will be handled by log manager.
    End Sub

    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc />
    '''------------------------------------------------------------------------------------------------
    Public Sub Close() Implements ILog.Close
        ' Not filtered by level. If Create was never called, LogFile is Nothing and AppendAllText
        ' throws.
        m_watch.Stop()
        File.AppendAllText(LogFile, $"{Now:yyyy'-'MM'-'dd HH:mm:ss.fff} - {m_rndID,6} - Log duration: {m_watch.Elapsed}{vbCrLf}")
    End Sub

#Region "XplmCom Advanced Data Domain"
    ''' <inheritdoc cref="ILog.WriteField"/>
    '''------------------------------------------------------------------------------------------------
    Public Sub WriteField(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILog.WriteField
        If level > LogLevel Then Return
        ' Passes -1 as the depth, as do the other structured writers below; only WriteXPlmDocument
        ' forwards a depth chosen by the caller.
        WriteUsingConverter(tag, level, pObj, -1, toXml)
    End Sub

    ''' <inheritdoc cref="ILog.WriteFieldCollection"/>
    '''------------------------------------------------------------------------------------------------
    Public Sub WriteFieldCollection(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILog.WriteFieldCollection
        If level > LogLevel Then Return
        WriteUsingConverter(tag, level, pObj, -1, toXml)
    End Sub

    ''' <inheritdoc cref="ILog.WriteFieldCollectionTable"/>
    '''------------------------------------------------------------------------------------------------
    Public Sub WriteFieldCollectionTable(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILog.WriteFieldCollectionTable
        If level > LogLevel Then Return
        WriteUsingConverter(tag, level, pObj, -1, toXml)
    End Sub

    ''' <inheritdoc cref="ILog.WriteStructure"/>
    '''------------------------------------------------------------------------------------------------
    Public Sub WriteStructure(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILog.WriteStructure
        If level > LogLevel Then Return
        WriteUsingConverter(tag, level, pObj, -1, toXml)
    End Sub

    ''' <inheritdoc cref="ILog.WriteStructureCollection"/>
    '''------------------------------------------------------------------------------------------------
    Public Sub WriteStructureCollection(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILog.WriteStructureCollection
        If level > LogLevel Then Return
        WriteUsingConverter(tag, level, pObj, -1, toXml)
    End Sub

    ''' <inheritdoc cref="ILog.WriteTable"/>
    '''------------------------------------------------------------------------------------------------
    Public Sub WriteTable(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILog.WriteTable
        If level > LogLevel Then Return
        WriteUsingConverter(tag, level, pObj, -1, toXml)
    End Sub

    ''' <inheritdoc cref="ILog.WriteTableCollection"/>
    '''------------------------------------------------------------------------------------------------
    Public Sub WriteTableCollection(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILog.WriteTableCollection
        If level > LogLevel Then Return
        WriteUsingConverter(tag, level, pObj, -1, toXml)
    End Sub

    ''' <inheritdoc cref="ILog.WriteParameterList"/>
    '''------------------------------------------------------------------------------------------------
    Public Sub WriteParameterList(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILog.WriteParameterList
        If level > LogLevel Then Return
        WriteUsingConverter(tag, level, pObj, -1, toXml)
    End Sub

    ''' <inheritdoc cref="ILog.WriteXPlmDocument"/>
    '''------------------------------------------------------------------------------------------------
    Public Sub WriteXPlmDocument(tag As String, level As Integer, pObj As Object, depth As Integer, toXml As Boolean) Implements ILog.WriteXPlmDocument
        If level > LogLevel Then Return
        ' This is the only structured writer that passes the caller's depth on to the converter.
        WriteUsingConverter(tag, level, pObj, depth, toXml)
    End Sub

    Private Sub WriteUsingConverter(tag As String, level As Integer, pObj As Object, depth As Integer, toXml As Boolean)
        Dim proposedExt As String = Nothing
        Dim s As String = Nothing
        ' The proposed extension returned by the converter is not used here.
        If toXml Then s = XPlmDataTypeConverter.ToXmlString(pObj, proposedExt, depth) Else s = XPlmDataTypeConverter.ToString(pObj, proposedExt, depth)
        AppendText(tag, level, s)
    End Sub
#End Region

#Region "Obsolete methods to be placed here"
    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc cref="ILog2.WriteObject2"/>
    '''------------------------------------------------------------------------------------------------
    Public Function WriteObject2(ByVal tag As String, ByVal level As Integer, ByVal pData As Object, Optional ByVal workspace As String = "") As String Implements ILog2.WriteObject2
        ' WriteObject has no tag or level parameters, so the level is placed in m_writeObjectLevel
        ' for WriteObject's own check. A filtered call returns an empty string.
        If level > LogLevel Then Return ""
        Try
            m_writeObjectTag = tag
            m_writeObjectLevel = level
            Return WriteObject(pData, workspace)
        Catch ex As Exception
            ' Only the failure path resets the fields here; a successful call leaves them set
            ' until WriteObject3's Finally, or the next call, overwrites them.
            m_writeObjectTag = String.Empty
            m_writeObjectLevel = 1
        End Try
        ' Reached only after an exception, so failure returns Nothing while a filtered call
        ' returns an empty string.
        Return Nothing
    End Function
    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc cref="ILog2.WriteObject3"/>
    '''------------------------------------------------------------------------------------------------
    Public Function WriteObject3(ByVal tag As String, ByVal level As Integer, pData As Object, Optional workspace As String = "", Optional prefix As String = "", Optional suffix As String = "") As String Implements ILog2.WriteObject3
        If level > LogLevel Then Return ""
        Try
            m_prefix = prefix
            m_suffix = suffix
            m_writeObjectTag = tag
            m_writeObjectLevel = level
            ' WriteObject2 stores the same tag and level again, so the result matches a direct
            ' WriteObject2 call.
            Return WriteObject2(tag, level, pData, workspace)
        Finally
            ' The Finally runs on every exit, so fields set for this call are never left behind:
            ' they go back to empty and 1.
            m_prefix = String.Empty
            m_suffix = String.Empty
            m_writeObjectTag = String.Empty
            m_writeObjectLevel = 1
        End Try
    End Function

    <Obsolete("Will be handled by log manager.")>
    Public Function GetName(ByVal tag As String) As String Implements ILog.GetName
        Return ""
    End Function
#End Region

    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc />
    '''------------------------------------------------------------------------------------------------
    Public Function Create(ByVal [file] As String, ByVal level As Integer, ByVal title As String, ByVal version As String, ByVal pData As Object) As Boolean Implements ILog.Create
        'Force path creation
        Dim dir As String = Path.GetDirectoryName(file)
        ' Only a path that names a folder triggers creation; a bare file name uses the current
        ' directory as it is.
        If Not String.IsNullOrEmpty(dir) AndAlso Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
        Me.LogLevel = level
        Me.LogFile = file
        ' For D:\logs\run.txt this gives D:\logs\run, the base folder for GetWorkspace.
        m_baseTempLocation = Path.Combine(Path.GetDirectoryName(LogFile), Path.GetFileNameWithoutExtension(LogFile))

        Dim proc As Process = Process.GetCurrentProcess
        Dim domain As AppDomain = AppDomain.CurrentDomain
        ' The CREATE line is appended, not written over, so entries from earlier runs stay in the
        ' file. This line is not filtered by level.
        IO.File.AppendAllText(file, $"{Now:yyyy'-'MM'-'dd HH:mm:ss.fff} - {m_rndID,6} - CREATE - {title} ({version}) {Environment.UserName} @ {Environment.MachineName} ({Environment.OSVersion.VersionString}, {If(Environment.Is64BitOperatingSystem, "x64", "x86")}) {proc.ProcessName}, ID: {proc.Id} {domain.FriendlyName} ({domain.Id}), {Threading.Thread.CurrentThread.GetApartmentState} LogLevel: {Me.LogLevel}{vbCrLf}")

        'Starts measuring time
        m_watch.Restart()
        ' Every normal exit returns True; failures surface as exceptions because nothing here
        ' catches them.
        Return True
    End Function

    ''' <summary>
    ''' Converts a given XPlmDataTypes object into an XML string.
    ''' </summary>
    ''' <param name="pData">must be an super type object of a valid XPlmDataType or a data type object of a valid XPlmDataType implementation.</param>
    <Obsolete("Use ILog2.WriteObject2 instead.")>
    Public Function WriteObject(ByVal pData As Object, ByVal workspace As String) As String Implements ILog.WriteObject
        ' Filters on the level field, not on a parameter. A direct call uses whatever WriteObject2
        ' or WriteObject3 last left there, which is 1 after a WriteObject3 call.
        If m_writeObjectLevel > LogLevel Then Return ""
        Dim proposedExt As String = Nothing
        ' Always produces the XML form with depth -1, unlike WriteUsingConverter.
        Return XPlmDataTypeConverter.ToXmlString(pData, proposedExt, -1)
    End Function

    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc />
    '''------------------------------------------------------------------------------------------------
    Public Function GetWorkspace(ByVal additionalPath As String) As String Implements ILog4.GetWorkspace
        ' An empty or Nothing argument returns the base folder itself. Before Create the base
        ' folder is empty, and Path.Combine then returns additionalPath unchanged.
        If String.IsNullOrEmpty(additionalPath) Then Return m_baseTempLocation
        Return Path.Combine(m_baseTempLocation, additionalPath)
    End Function

    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc />
    '''------------------------------------------------------------------------------------------------
    Public Function WriteObjectToFile(ByVal tag As String, ByVal level As Integer, ByVal pData As Object, ByVal workspace As String) As Object Implements ILog5.WriteObjectToFile
        ' A filtered call returns an empty string instead of a path.
        If level > LogLevel Then Return ""
        Dim proposedExt As String = Nothing
        ' The file name is a new GUID followed by the converter's proposed extension, so each call writes a
        ' separate file.
        Dim output As String = XPlmDataTypeConverter.ToXmlString(pData, proposedExt, -1)

        'Creates a non existing random file name with tag extension
        Dim name As String = $"{Guid.NewGuid()}{proposedExt}"

        'Mix with workspace
        Dim file As String = Nothing
        If String.IsNullOrEmpty(workspace) Then
            ' Without a workspace, the file goes next to the log file, not into the GetWorkspace
            ' folder.
            file = Path.Combine(Path.GetDirectoryName(LogFile), name)
        Else
            file = Path.Combine(workspace, name)
        End If

        'Creates the workspace and the file
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        ' The CreateDirectory call just above does nothing if the folder already exists. The file
        ' gets the converter's XML output, and its extension comes from the extension the
        ' converter proposed.
        IO.File.WriteAllText(file, output)

        'No need to return the workspace. We have the full file path
        Return (New FileInfo(file)).FullName
    End Function
End Class
