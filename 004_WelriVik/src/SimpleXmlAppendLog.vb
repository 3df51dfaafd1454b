' Writes a log as one XML file, built by appending text fragments to disk. Create overwrites the
' file with an XML declaration and an open WelriVik root element, and only after it succeeds do
' Enter and Leave write anything. Enter and Leave nest Method elements and keep a stack of method
' names. The Write methods append Info, Error or Warning elements, and Close appends the footer
' that closes the root. Enter, Leave and the write helpers each open the file anew with
' File.AppendAllText and share an I/O failure counter; after three failures Enter and Leave stop
' writing.
Imports System.IO
Imports System.Text
Imports XPlmComDataTypes

Friend Class SimpleXmlAppendLog
    Inherits BaseLogImpl

    ''' <summary>
    ''' Space, angle brackets, asterisk, question mark, double quote, pipe and tab; GetUriSafePath
    ''' percent-encodes each of these.
    ''' </summary>
    Private Shared ReadOnly RESERVED_CHARACTERS As String = String.Format(" <>*?""|{0}", vbTab)

    ''' <summary>
    ''' Returns an attribute with a leading space so it can sit straight after the element name;
    ''' when dates are off, an element reads "&lt;Info caller=...&gt;".
    ''' </summary>
    Protected Overrides Function GetDateStamp() As String
        If (m_customProperties.IncludeDate) Then
            Return String.Format(" date=""{0:yyyy-MM-dd HH:mm:ss.fff}""", Now())
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Closing tags cannot carry attributes, so the time is written as an XML comment after the
    ''' closing tag.
    ''' </summary>
    Protected Function GetDateStampEnd() As String
        If (m_customProperties.IncludeDate) Then
            Return String.Format(" <!-- {0:yyyy-MM-dd HH:mm:ss.fff} -->", Now())
        Else
            Return ""
        End If
    End Function

    Public Overrides Sub Close()
        If (Not AllowAccess(-1)) Then Return
        ' Cleared before the footer so that later Enter and Leave calls return early instead of
        ' writing after the closing root tag.
        m_initialized = False
        m_duration.Stop()
        Dim sb As StringBuilder = New StringBuilder()
        ' The footer closes the WelriVik root element that CreateHeader left open; without Close
        ' the file is not well-formed XML.
        CreateFooter(sb)
        File.AppendAllText(m_logFile, sb.ToString())
    End Sub

    Public Overrides Sub Enter(tag As String, level As Integer, name As String)
        If Not m_initialized Then Return
        ' LogLevel is 0 when Create has failed; after three failed appends, Enter and Leave return
        ' quietly instead of throwing again.
        If LogLevel = 0 Then Return
        If (m_ioFail >= 3) Then Return
        If (Not AllowAccess(level)) Then Return
        Try
            ' The name is pushed before the write, so it stays on the stack even if the append
            ' fails.
            m_methodStack.Push(name)
            ' Name and caller are HTML-encoded so quotes or angle brackets cannot break the
            ' attributes; the element stays open until a matching Leave.
            File.AppendAllText(m_logFile, String.Format("<Method{0} name=""{1}"" caller=""{2}"">{3}", GetDateStamp(), System.Web.HttpUtility.HtmlEncode(name), System.Web.HttpUtility.HtmlEncode(tag), vbNewLine))
        Catch ex As Exception
            ' The failure is counted for the guard above and then rethrown, so the caller still
            ' sees the exception.
            m_ioFail += 1
            Throw
        End Try
    End Sub

    Public Overrides Sub Leave(tag As String, level As Integer)
        If Not m_initialized Then Return
        If LogLevel = 0 Then Return
        If (m_ioFail >= 3) Then Return
        If (Not AllowAccess(level)) Then Return
        Try
            ' Guards against Leave without Enter, because popping an empty Stack throws
            ' InvalidOperationException.
            If (m_methodStack.Count > 0) Then
                m_methodStack.Pop()
            End If
            ' Closes the most recently opened Method element whatever tag is passed; tag is not
            ' written.
            File.AppendAllText(m_logFile, String.Format("</Method>{0}{1}", GetDateStampEnd(), vbNewLine))
        Catch ex As Exception
            m_ioFail += 1
            Throw
        End Try
    End Sub

    Public Overrides Sub WriteRaw(tag As String, level As Integer, pData As Object)
        If (Not AllowAccess(level)) Then Return

        Try
            Dim xmlTag = "Info"
            Dim proposedExt As String = Nothing
            ' The converter output is inserted unencoded because it is XML markup that becomes the
            ' element's content; proposedExt is not used afterwards.
            Dim msg As String = XPlmDataTypeConverter.ToXmlString(pData, proposedExt, -1)
            File.AppendAllText(m_logFile, String.Format("<{0}{1} caller=""{2}"" level=""{3}"">{4}</{5}>{6}", xmlTag, GetDateStamp(), System.Web.HttpUtility.HtmlEncode(tag), level, msg, xmlTag, vbNewLine))
        Catch ex As Exception
            m_ioFail += 1
            Throw
        End Try
    End Sub

    Private Sub WriteText(xmlTag As String, caller As String, level As Integer, msg As String)
        Try
            ' Unlike WriteRaw, the message is text, so it is encoded: "a<b" becomes "a&lt;b".
            File.AppendAllText(m_logFile, String.Format("<{0}{1} caller=""{2}"" level=""{3}"">{4}</{5}>{6}", xmlTag, GetDateStamp(), System.Web.HttpUtility.HtmlEncode(caller), level, System.Web.HttpUtility.HtmlEncode( msg), xmlTag, vbNewLine))
        Catch ex As Exception
            m_ioFail += 1
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The data-type writers below call this without depth and get 2; only WriteXPlmDocument passes
    ''' its own depth.
    ''' </summary>
    Private Sub WriteXml(pDisp As Object, Optional depth As Integer = 2)
        Try
            Dim proposedExt As String = Nothing
            File.AppendAllText(m_logFile, String.Format("<Info{0}>{1}</Info>{2}", GetDateStamp(), XPlmDataTypeConverter.ToXmlString(pDisp, proposedExt, depth), vbNewLine))
        Catch ex As Exception
            m_ioFail += 1
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Error, Info and Warning differ only in the element name passed to WriteText.
    ''' </summary>
    Public Overrides Sub WriteError(tag As String, level As Integer, s As String)
        If (Not AllowAccess(level)) Then Return
        WriteText("Error", tag, level, s)
    End Sub

    Public Overrides Sub WriteInfo(tag As String, level As Integer, s As String)
        If Not AllowAccess(level) Then Return
        WriteText("Info", tag, level, s)
    End Sub

    Public Overrides Sub WriteWarning(tag As String, level As Integer, s As String)
        If Not AllowAccess(level) Then Return
        WriteText("Warning", tag, level, s)
    End Sub

    Public Overrides Function Create(file As String, level As Integer, title As String, version As String, pData As Object) As Boolean
        Try
            ' TryCast gives Nothing when pData is not an IFieldCollection, and that Nothing is
            ' passed to Load as it is.
            Dim fields = TryCast(pData, IFieldCollection)
            m_customProperties.Load(fields)

            m_logFile = file
            ' Directory plus file name without extension, for example "C:\logs\run.xml" gives
            ' "C:\logs\run".
            m_baseTempLocation = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(LogFile), System.IO.Path.GetFileNameWithoutExtension(LogFile))
            LogLevel = level

            Dim dir = System.IO.Path.GetDirectoryName(m_logFile)
            ' GetDirectoryName returns an empty string for a bare file name such as "run.xml", so
            ' no directory is created then.
            If (Not String.IsNullOrEmpty(dir) AndAlso Not Directory.Exists(dir)) Then
                Directory.CreateDirectory(dir)
            End If

            Dim sb As StringBuilder = New StringBuilder()
            CreateHeader(title, version, Process.GetCurrentProcess(), AppDomain.CurrentDomain, sb)
            ' WriteAllText replaces any existing file, so each Create starts a new document that
            ' the other methods then append to.
            System.IO.File.WriteAllText(m_logFile, sb.ToString())

            ' Timing restarts here and stops in Close.
            m_duration.Restart()
            ' Set last, so a failure in any step above leaves Enter and Leave disabled.
            m_initialized = True

            Return True
        Catch ex As Exception
            ' make sure no log is written at all.
            LogLevel = 0
            Throw
        End Try
    End Function

    Protected Sub CreateHeader(title As String, version As String, proc As Process, domain As AppDomain, sb As StringBuilder)
        sb.AppendLine("<?xml version=""1.0"" encoding=""utf-8"" ?>")
        ' The root is opened with its attributes on the following lines and is left open until
        ' CreateFooter.
        sb.AppendLine("<WelriVik")
        ' File, title and version are encoded; the user, machine, OS, process and domain values
        ' below are written unencoded.
        sb.AppendLine(String.Format(" file=""{0}""", System.Web.HttpUtility.HtmlEncode(m_logFile)))
        ' The quoted '-' makes the separators literal in the date format.
        sb.AppendLine(String.Format(" date=""{0:yyyy'-'MM'-'dd HH:mm:ss.fff}""", Now()))
        sb.AppendLine(String.Format(" title=""{0}""", System.Web.HttpUtility.HtmlEncode(title)))
        sb.AppendLine(String.Format(" level=""{0}""", LogLevel))
        sb.AppendLine(String.Format(" version=""{0}"" bitness=""{1}""", System.Web.HttpUtility.HtmlEncode(version), If(Environment.Is64BitProcess, "x64", "x86")))
        sb.AppendLine(String.Format(" user=""{0}"" machine=""{1}""", Environment.UserName, Environment.MachineName))
        sb.AppendLine(String.Format(" os=""{0}"" osbitness=""{1}""", Environment.OSVersion.VersionString, If(Environment.Is64BitOperatingSystem, "x64", "x86")))
        sb.AppendLine(String.Format(" process=""{0}, ID: {1}""", proc.ProcessName, proc.Id))
        sb.AppendLine(String.Format(" domainfriendlyname=""{0}"" domainid=""{1}"" apartment=""{2}""", domain.FriendlyName, domain.Id, System.Threading.Thread.CurrentThread.GetApartmentState()))
        sb.AppendLine(">")
    End Sub

    Protected Sub CreateFooter(sb As StringBuilder)
        ' Closes the root opened by CreateHeader, then adds an XML comment block with fixed text
        ' and the current year.
        sb.AppendLine("</WelriVik>")
        sb.AppendLine("<!--")
        sb.AppendLine("    Example Software Ltd")
        sb.AppendLine("    Sample Plaza, Main Street 1")
        sb.AppendLine("    12345 Sampletown")
        sb.AppendLine("    www.vendor.example")
        sb.AppendLine(String.Format("    (c) {0:yyyy}", Now()))
        sb.AppendLine("-->")
    End Sub

    Public Overrides Function WriteObject(pData As Object, workspace As String) As String
        ' Returns the XML as a string instead of writing it; an empty string when access is
        ' refused or pData is Nothing. The workspace argument is not used.
        If (Not AllowAccess(m_writeObjectLevel)) Then Return ""
        If (pData Is Nothing) Then Return ""
        Dim proposedExt As String = Nothing
        Return XPlmDataTypeConverter.ToXmlString(pData, proposedExt, -1)
    End Function

    Private Function GetUriSafePath(file As String) As String
        Dim pathsb As StringBuilder = New StringBuilder()
        Dim chars As Char() = file.ToCharArray()
        For Each c In chars
            If (SimpleXmlAppendLog.RESERVED_CHARACTERS.Contains(c)) Then
                pathsb.Append(String.Format("%{0:X}", Convert.ToInt32(c)))
            Else
                pathsb.Append(c)
            End If
        Next
        ' The result is padded with one space on each side.
        Return String.Format(" file:///{0} ", pathsb.ToString.Replace("\", "/"))
    End Function

#Region "FENRATRA interface: document"

    ''' <summary>
    ''' With toXml set, the object is written as converter XML at the caller's depth, and tag and
    ''' level are not written; otherwise the base class handles it.
    ''' </summary>
    Public Overrides Sub WriteXPlmDocument(tag As String, level As Integer, pObj As Object, depth As Integer, toXml As Boolean)
        If (Not AllowAccess(level)) Then Return
        If (pObj Is Nothing) Then Return

        If toXml Then
            WriteXml(pObj, depth)
        Else
            MyBase.WriteXPlmDocument(tag, level, pObj, depth, toXml)
        End If
    End Sub

#End Region

#Region "FENRATRA interface: data types"

    ''' <summary>
    ''' Each data-type writer below follows the same pattern: it skips on refused access or Nothing,
    ''' then either writes XML at depth 2 or defers to the base class.
    ''' </summary>
    Public Overrides Sub WriteParameterList(tag As String, level As Integer, pObj As Object, toXml As Boolean)
        If (Not AllowAccess(level)) Then Return
        If (pObj Is Nothing) Then Return

        If toXml Then
            WriteXml(pObj)
        Else
            MyBase.WriteParameterList(tag, level, pObj, toXml)
        End If
    End Sub

    Public Overrides Sub WriteFieldCollection(tag As String, level As Integer, pObj As Object, toXml As Boolean)
        If (Not AllowAccess(level)) Then Return
        If (pObj Is Nothing) Then Return

        If toXml Then
            WriteXml(pObj)
        Else
            MyBase.WriteFieldCollection(tag, level, pObj, toXml)
        End If
    End Sub

    Public Overrides Sub WriteField(tag As String, level As Integer, pObj As Object, toXml As Boolean)
        If (Not AllowAccess(level)) Then Return
        If (pObj Is Nothing) Then Return

        If toXml Then
            WriteXml(pObj)
        Else
            MyBase.WriteField(tag, level, pObj, toXml)
        End If
    End Sub

    Public Overrides Sub WriteStructure(tag As String, level As Integer, pObj As Object, toXml As Boolean)
        If (Not AllowAccess(level)) Then Return
        If (pObj Is Nothing) Then Return

        If toXml Then
            WriteXml(pObj)
        Else
            MyBase.WriteStructure(tag, level, pObj, toXml)
        End If
    End Sub

    Public Overrides Sub WriteStructureCollection(tag As String, level As Integer, pObj As Object, toXml As Boolean)
        If (Not AllowAccess(level)) Then Return
        If (pObj Is Nothing) Then Return

        If toXml Then
            WriteXml(pObj)
        Else
            MyBase.WriteStructureCollection(tag, level, pObj, toXml)
        End If
    End Sub

    Public Overrides Sub WriteTable(tag As String, level As Integer, pObj As Object, toXml As Boolean)
        If (Not AllowAccess(level)) Then Return
        If (pObj Is Nothing) Then Return

        If toXml Then
            WriteXml(pObj)
        Else
            MyBase.WriteTable(tag, level, pObj, toXml)
        End If
    End Sub

    Public Overrides Sub WriteTableCollection(tag As String, level As Integer, pObj As Object, toXml As Boolean)
        If (Not AllowAccess(level)) Then Return
        If (pObj Is Nothing) Then Return

        If toXml Then
            WriteXml(pObj)
        Else
            MyBase.WriteTableCollection(tag, level, pObj, toXml)
        End If
    End Sub

    Public Overrides Sub WriteFieldCollectionTable(tag As String, level As Integer, pObj As Object, toXml As Boolean)
        If (Not AllowAccess(level)) Then Return
        If (pObj Is Nothing) Then Return

        If toXml Then
            WriteXml(pObj)
        Else
            MyBase.WriteFieldCollectionTable(tag, level, pObj, toXml)
        End If
    End Sub

#End Region

End Class
