' Abstract base for loggers that passes every structured write through one gate and hands the
' resulting text to the derived class's WriteInfo. A call goes through only when the logger is
' initialized and enabled, its LogLevel is at least the requested level, and fewer than three
' write failures have been counted; each public method that calls WriteInfo adds to that count and
' rethrows when its body throws. XPlmDataTypeConverter turns data objects into text or XML, which
' is either logged inline or, through WriteObjectToFile, saved to a GUID-named file. Enter and
' Leave keep a stack of method names whose top is CurrentMethod. WriteObject2 and WriteObject3 set
' tag, level, prefix and suffix fields only for the length of one call.
Imports System.IO

''' <summary>
'''   Provides a base log implementation.
''' </summary>
''' <remarks>
'''   It is considered an error to call <see cref="M:WriteInfo"></see>, <see cref="M:WriteError"></see> or <see cref="M:WriteWarning"></see>
'''   with a null tag.
''' </remarks>
Friend MustInherit Class BaseLogImpl
    Implements ILog5

    ''' <summary>
    ''' Starts False, and AllowAccess refuses every write until it becomes True.
    ''' </summary>
    Protected m_initialized As Boolean = False
    Protected m_logFile As String = Nothing
    ''' <summary>
    ''' Non-generic stack of names pushed by Enter and popped by Leave; its top is what
    ''' CurrentMethod reports.
    ''' </summary>
    Protected m_methodStack As New Stack
    ''' <summary>
    ''' Count of gated writes that threw; once it reaches 3, AllowAccess returns False, so the
    ''' logger goes quiet instead of failing again on each call.
    ''' </summary>
    Protected m_ioFail As Integer = 0
    Protected m_duration As New Stopwatch

    ' The default base root location to save data objects.
    Protected m_baseTempLocation As String = String.Empty

    ' The log level used to write a data object using WriteObject.
    Protected m_writeObjectLevel As Integer = 1
    ''' <summary>
    ''' Non-empty only while WriteObject2 or WriteObject3 is running, because both restore it to
    ''' empty in their Finally blocks.
    ''' </summary>
    Protected m_writeObjectTag As String = String.Empty

    ''' <summary>
    ''' Holds the IncludeDate and IncludeAttachDetachMessage switches, both True until Load reads
    ''' other values.
    ''' </summary>
    Protected ReadOnly m_customProperties As New CustomProperties

#Region "ILog Interface"

    Public Property Enabled As Boolean Implements ILog3.Enabled
        Set
            _Enabled = value
        End Set
        Get
            Return _Enabled
        End Get
    End Property
    Private _Enabled As Boolean = True

    Public Property LogLevel As Integer Implements ILog.LogLevel
        Set
            _LogLevel = value
        End Set
        Get
            Return _LogLevel
        End Get
    End Property
    ''' <summary>
    ''' With the default of -1, no write at level 0 or above passes AllowAccess until LogLevel is
    ''' assigned. Example: with LogLevel 2, writes at levels 1 and 2 pass and a write at level 3 is
    ''' dropped.
    ''' </summary>
    Private _LogLevel As Integer = -1

    Public Property LogFile As String Implements ILog.LogFile
        Get
            Return m_logFile
        End Get
        Set(value As String)
            ' If a file already exists at the new path, it is renamed aside as
            ' "<path>-<yyyyMMddHHmmssfff>.bak". Otherwise the target folder is created and the
            ' current log file is moved there. Any exception from these steps is swallowed, and
            ' m_logFile takes the new value in every case.
            Try
                If File.Exists(value) Then
                    File.Move(value, String.Format("{0}-{1:yyyyMMddHHmmssfff}.bak", value, Now))
                Else
                    Dim directoryName = Path.GetDirectoryName(value)
                    If Not Directory.Exists(directoryName) Then
                        Directory.CreateDirectory(directoryName)
                    End If
                    File.Move(m_logFile, value)
                End If
            Catch ex As Exception

            End Try
            m_logFile = value
        End Set
    End Property

    ''' <summary>
    ''' Does nothing and exists only to satisfy the interface.
    ''' </summary>
    <Obsolete("Will be handled by log manager.")>
    Public Sub Register(key As String, name As String) Implements ILog.Register
    End Sub

    <Obsolete("Will be handled by log manager.")>
    Public Function GetName(tag As String) As String Implements ILog.GetName
        ' Returns an empty string for any tag.
        Return ""
    End Function

#End Region ' "ILog Interface"

#Region "Protected Implementation"

    Protected Function AllowAccess(level As Integer) As Boolean
        ' All four conditions must hold. Example: initialized, enabled, LogLevel 3, requested
        ' level 2 and two failures so far gives True; a third failure makes it False.
        Return m_initialized And Enabled And LogLevel >= level And m_ioFail < 3
    End Function

    Protected ReadOnly Property CurrentMethod As String
        Get
            ' Reports the most recent name passed to Enter that Leave has not yet popped, or
            ' "Unknown" when the stack is empty.
            If (m_methodStack.Count > 0) Then
                Return CStr(m_methodStack.Peek())
            Else
                Return "Unknown"
            End If
        End Get
    End Property

    ''' <summary>
    ''' proposedExt is filled by the converter but not used here. Callers other than
    ''' WriteXPlmDocument pass a depth of -1.
    ''' </summary>
    Protected Overridable Sub WriteUsingConverter(tag As String, level As Integer, pData As Object, depth As Integer, toXml As Boolean)
        Dim proposedExt As String = Nothing
        Dim output As String = Nothing
        ' toXml chooses between the XML and plain-text forms of the same converter, and depth is
        ' passed through unchanged.
        If toXml Then
            output = XPlmDataTypeConverter.ToXmlString(pData, proposedExt, depth)
        Else
            output = XPlmDataTypeConverter.ToString(pData, proposedExt, depth)
        End If
        WriteInfo(tag, level, output)
    End Sub

#End Region

#Region "ILog2 Implementation"

    Public Overridable Sub WriteRaw(tag As String, level As Integer, pData As Object) Implements ILog4.WriteRaw
        If AllowAccess(level) Then
            Try
                Dim proposedExt As String = Nothing
                ' Always logs the XML form, whatever the caller wants. Formatting with "{0}" turns
                ' a Nothing result into an empty string.
                WriteInfo(tag, level, String.Format("{0}", XPlmDataTypeConverter.ToXmlString(pData, proposedExt, -1)))
            Catch ex As Exception
                ' Counting before the rethrow means three such failures shut AllowAccess for all
                ' later writes.
                m_ioFail += 1
                Throw
            Finally
            End Try
        End If
    End Sub

    Public Overridable Sub WriteFormatFile(tag As String, level As Integer, format As String, file As String) Implements ILog.WriteFormatFile
        If AllowAccess(level) Then
            Try
                ' file fills the {0} placeholder of format, so "Saved to {0}" with "C:\a.xml"
                ' gives "Saved to C:\a.xml". A format that uses {1} throws FormatException, which
                ' is counted as a failure.
                WriteInfo(tag, level, String.Format(format, file))
            Catch ex As Exception
                m_ioFail += 1
                Throw
            Finally
            End Try
        End If
    End Sub

    Public Overridable Sub Enter(tag As String, level As Integer, name As String) Implements ILog.Enter

        Try
            ' Pushed before the access check so that every Enter, logged or not, leaves an entry
            ' for the matching Leave to pop.
            m_methodStack.Push(name)
            If (Not AllowAccess(level)) Then
                Exit Sub
            End If
            ' Runs after the push, so CurrentMethod already names the entered method during this
            ' WriteInfo call.
            WriteInfo(tag, level, "-->")
        Catch ex As Exception
            m_ioFail += 1
            Throw
        Finally
        End Try

    End Sub

    Public Overridable Sub Leave(tag As String, level As Integer) Implements ILog.Leave

        Try
            If (Not AllowAccess(level)) Then
                Exit Sub
            End If
            WriteInfo(tag, level, "<--")
        Catch ex As Exception
            m_ioFail += 1
            Throw
        Finally
            ' Popping in Finally happens even when the level is filtered out or WriteInfo throws,
            ' which keeps the stack in step with Enter. The Count check makes a Leave with no
            ' matching Enter harmless.
            If (m_methodStack.Count > 0) Then
                Me.m_methodStack.Pop()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' The Write methods from here through WriteParameterList differ only in name: each hands the
    ''' object to WriteUsingConverter with the same arguments under the same gate and failure
    ''' counting.
    ''' </summary>
    Public Overridable Sub WriteField(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILog.WriteField
        If AllowAccess(level) Then
            Try
                WriteUsingConverter(tag, level, pObj, -1, toXml)
            Catch ex As Exception
                m_ioFail += 1
                Throw
            Finally
            End Try
        End If
    End Sub

    Public Overridable Sub WriteFieldCollection(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILog.WriteFieldCollection
        If AllowAccess(level) Then
            Try
                WriteUsingConverter(tag, level, pObj, -1, toXml)
            Catch ex As Exception
                m_ioFail += 1
                Throw
            Finally
            End Try
        End If
    End Sub

    Public Overridable Sub WriteFieldCollectionTable(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILog.WriteFieldCollectionTable
        If AllowAccess(level) Then
            Try
                WriteUsingConverter(tag, level, pObj, -1, toXml)
            Catch ex As Exception
                m_ioFail += 1
                Throw
            Finally
            End Try
        End If
    End Sub

    Public Overridable Sub WriteStructure(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILog.WriteStructure
        If AllowAccess(level) Then
            Try
                WriteUsingConverter(tag, level, pObj, -1, toXml)
            Catch ex As Exception
                m_ioFail += 1
                Throw
            Finally
            End Try
        End If
    End Sub

    Public Overridable Sub WriteStructureCollection(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILog.WriteStructureCollection
        If AllowAccess(level) Then
            Try
                WriteUsingConverter(tag, level, pObj, -1, toXml)
            Catch ex As Exception
                m_ioFail += 1
                Throw
            Finally
            End Try
        End If
    End Sub

    Public Overridable Sub WriteTable(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILog.WriteTable
        If AllowAccess(level) Then
            Try
                WriteUsingConverter(tag, level, pObj, -1, toXml)
            Catch ex As Exception
                m_ioFail += 1
                Throw
            Finally
            End Try
        End If
    End Sub

    Public Overridable Sub WriteTableCollection(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILog.WriteTableCollection
        If AllowAccess(level) Then
            Try
                WriteUsingConverter(tag, level, pObj, -1, toXml)
            Catch ex As Exception
                m_ioFail += 1
                Throw
            Finally
            End Try
        End If
    End Sub

    Public Overridable Sub WriteParameterList(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILog.WriteParameterList
        If AllowAccess(level) Then
            Try
                WriteUsingConverter(tag, level, pObj, -1, toXml)
            Catch ex As Exception
                m_ioFail += 1
                Throw
            Finally
            End Try
        End If
    End Sub

    Public Overridable Sub WriteXPlmDocument(tag As String, level As Integer, pObj As Object, depth As Integer, toXml As Boolean) Implements ILog.WriteXPlmDocument
        If AllowAccess(level) Then
            Try
                ' This is the only gated method that forwards the caller's depth to the converter.
                WriteUsingConverter(tag, level, pObj, depth, toXml)
            Catch ex As Exception
                m_ioFail += 1
                Throw
            Finally
            End Try
        End If
    End Sub

    <Obsolete("Use ILog2.WriteObject2 instead.")>
    Public Overridable Function WriteObject(pData As Object, workspace As String) As String Implements ILog.WriteObject
        ' The gate uses m_writeObjectLevel rather than a parameter: outside WriteObject2 that is
        ' 1, and inside it is the level the caller gave.
        If Not AllowAccess(m_writeObjectLevel) Then
            Return ""
        ElseIf (pData Is Nothing) Then
            Return ""
        End If

        Dim proposedExt As String = Nothing
        ' Returns the XML text instead of writing it to the log.
        Return XPlmDataTypeConverter.ToXmlString(pData, proposedExt, -1)
    End Function

    Public Overridable Function WriteObject2(tag As String, level As Integer, pData As Object, Optional workspace As String = "") As String Implements ILog2.WriteObject2

        ' The same level is checked again inside WriteObject, through m_writeObjectLevel, which is
        ' set just below.
        If Not AllowAccess(level) Then
            Return ""
        Else
            Try
                m_writeObjectTag = tag
                m_writeObjectLevel = level
                Return Me.WriteObject(pData, workspace)
            Finally
                ' Restoring the defaults in Finally means a throw from WriteObject cannot leave
                ' this call's tag or level behind for later WriteObject calls.
                m_writeObjectTag = String.Empty
                m_writeObjectLevel = 1
            End Try
        End If
    End Function

    Public Function WriteObject3(tag As String, level As Integer, pData As Object _
                                 , Optional workspace As String = "", Optional prefix As String = "", Optional suffix As String = "") As String Implements ILog2.WriteObject3
        ' Has no access check of its own; WriteObject2 performs it. WriteObject2's Finally already
        ' resets tag and level, so only prefix and suffix depend on this Finally.
        Try
            m_prefix = prefix
            m_suffix = suffix
            m_writeObjectTag = tag
            m_writeObjectLevel = level
            Return Me.WriteObject2(tag, level, pData, workspace)
        Finally
            m_prefix = String.Empty
            m_suffix = String.Empty
            m_writeObjectTag = String.Empty
            m_writeObjectLevel = 1
        End Try
    End Function


    Public Sub WriteFormatStringArray(tag As String, level As Integer, format As String, args() As String) Implements ILog2.WriteFormatStringArray
        If AllowAccess(level) Then
            Try
                ' args is passed as the argument array of the format, so "{0}-{1}" with {"a","b"}
                ' gives "a-b". Too few elements throws FormatException, which is counted as a
                ' failure.
                WriteInfo(tag, level, String.Format(format, args))
            Catch ex As Exception
                m_ioFail += 1
                Throw
            Finally
            End Try
        End If
    End Sub

    Public Function GetWorkspace(additionalPath As String) As String Implements ILog4.GetWorkspace
        ' Example: base "C:\tmp" with "run1" gives "C:\tmp\run1". Because Path.Combine is used, a
        ' rooted additionalPath replaces the base entirely.
        If (String.IsNullOrEmpty(additionalPath)) Then
            Return m_baseTempLocation
        Else
            Return Path.Combine(m_baseTempLocation, additionalPath)
        End If
    End Function

    Public Function WriteObjectToFile(tag As String, level As Integer, pData As Object, workspace As String) _
        As Object Implements ILog5.WriteObjectToFile
        ' Unlike the other gated methods, this one counts no failures in m_ioFail; errors from
        ' conversion or file I/O propagate directly.
        If Not AllowAccess(level) Then
            Return ""
        End If

        Dim proposedExt As String = Nothing
        Dim xmlData As String = XPlmDataTypeConverter.ToXmlString(pData, proposedExt, -1)

        ' Setup the location where the data object pData will be written
        ' Note: Instead of creating a workspace for the log file, I elected
        '       to store the objects in a separate folder.
        Dim fileName = String.Format("{0}{1}", Guid.NewGuid(), proposedExt)

        Dim fullName As String = Nothing
        ' With no workspace, files go to a "welrivik.files" folder beside the log file.
        If (String.IsNullOrEmpty(workspace)) Then
            ' Example: LogFile "C:\logs\app.log" gives "C:\logs\welrivik.files\<guid><ext>".
            fullName = Path.Combine(Path.GetDirectoryName(LogFile), "welrivik.files", fileName)
        Else
            fullName = Path.Combine(workspace, fileName)
        End If

        ' CreateDirectory does nothing when the folder already exists, so repeated calls can share
        ' one folder.
        Directory.CreateDirectory(Path.GetDirectoryName(fullName))
        File.WriteAllText(fullName, xmlData)
        ' Returns an absolute path, so a relative workspace is resolved against the process's
        ' current directory.
        Return New FileInfo(fullName).FullName
    End Function

#End Region ' "ILog2 Implementation"

#Region "Custom Properties"

    ''' <summary>
    ''' Read-only from outside; its values change only through Load.
    ''' </summary>
    Protected Class CustomProperties
        Private m_includeDate As Boolean = True
        Private m_includeAttachDetachMessage As Boolean = True

        Public ReadOnly Property IncludeDate As Boolean
            Get
                Return m_includeDate
            End Get
        End Property

        Public ReadOnly Property IncludeAttachDetachMessage As Boolean
            Get
                Return m_includeAttachDetachMessage
            End Get
        End Property

        Public Sub Load(pData As XPlmComDataTypes.IFieldCollection)
            ' A Nothing collection leaves both flags as they were.
            If (pData Is Nothing) Then
                Return
            End If
            Dim temp As Boolean = False
            ' Boolean.TryParse accepts "true" or "false" in any case. Any other value resets the
            ' flag to True instead of keeping its previous value. Example: "False" gives False,
            ' and "no" gives True.
            If Boolean.TryParse(pData.getItemByName2("IncludeDate"), temp) Then
                m_includeDate = temp
            Else
                m_includeDate = True
            End If
            If Boolean.TryParse(pData.getItemByName2("IncludeAttachDetachMessage"), temp) Then
                m_includeAttachDetachMessage = temp
            Else
                m_includeAttachDetachMessage = True
            End If


        End Sub
    End Class

#End Region

#Region "To be overridden by the derived classes"
    ''' <summary>
    ''' Every gated write above ends here after AllowAccess passes, and the calling method counts
    ''' any exception thrown from it in m_ioFail.
    ''' </summary>
    Public MustOverride Sub WriteInfo(tag As String, level As Integer, s As String) Implements ILog.WriteInfo
    Public MustOverride Sub WriteError(tag As String, level As Integer, s As String) Implements ILog.WriteError
    Public MustOverride Sub WriteWarning(tag As String, level As Integer, s As String) Implements ILog.WriteWarning
    Public MustOverride Function Create(file As String, level As Integer, title As String, version As String, pData As Object) As Boolean Implements ILog.Create
    Public MustOverride Sub Close() Implements ILog.Close
    Protected MustOverride Function GetDateStamp() As String
#End Region

    ''' <summary>
    ''' Set by WriteObject3 for one call and emptied in its Finally; protected so derived classes
    ''' can read them.
    ''' </summary>
    Protected m_prefix As String = String.Empty
    Protected m_suffix As String = String.Empty
End Class
