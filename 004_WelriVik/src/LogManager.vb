' Wraps one log writer behind a COM-visible facade. The writer type is chosen from a field
' collection, every call is forwarded to it, and exceptions raised while forwarding are recorded
' in an internal list instead of reaching the caller. Create2 (or the older Create, or RunAsSlave)
' must run first: it parses the fields through InputLoader and builds or adopts a writer, and
' until then every write method does nothing and every getter returns a neutral value. One writer
' can be shared by all managers in the process through a Shared field, and two flags track which
' manager created it and which published it, so Close shuts down only what this manager owns. Most
' writes translate their tag through names registered with RegisterName, a stopwatch sums the time
' spent in forwarded calls, and GetLastErrors returns the recorded errors as a field collection
' table.
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports XPlmComDataTypes

''' <summary>
''' Logging tool for the XPlaneManger and extensions
''' </summary>
<ComClass(LogManager.ClassId, LogManager.InterfaceId, LogManager.EventsId)>
Public Class LogManager
    Implements ILogManager7

    ''' <summary>
    ''' These three constants are the COM class, interface and events identifiers handed to the
    ''' ComClass attribute; COM clients bind to them, so changing any value gives the class a new
    ''' COM identity.
    ''' </summary>
    Public Const ClassId As String = "9BFF5AA5-34F2-3984-B56A-3C1E5A904F51"
    Public Const InterfaceId As String = "DD7B63FB-7E53-36C9-B7D4-CC740BEC7372"
    Public Const EventsId As String = "6B4CB136-7DA6-43B7-90C0-EB868F95377F"
    Private ReadOnly MY_VERSION As Object = $"V.{Assembly.GetAssembly(GetType(LogManager)).GetName().Version} R"

    ''' <summary>
    ''' Codes that Create2 returns as Integer: negative values mean failure and positive values mean
    ''' a usable log is attached, so a caller can test for a value above zero.
    ''' </summary>
    Private Enum CreateResult
        FAILED = -2
        NOT_CASTABLE = -1
        NOT_CREATED = 0
        NEWLY_CREATED = 1
        ALREADY_CREATED = 2
        REUSED_SINGLETON = 3
    End Enum

    ''' <summary>
    ''' Definition and safe loading of input parameters.
    ''' </summary>
    Private Class InputLoader
        ''' <summary>
        ''' Nothing for File and Type and -1 for LogLevel mark a field as absent; CheckMandatory
        ''' tests exactly these defaults, so changing them requires changing that check too.
        ''' </summary>
        Public Property File As String = Nothing
        Public Property LogLevel As Integer = -1
        Public Property Type As String = Nothing
        Public Property Title As String = "Untitled"
        Public Property Version As String = "Unknown"
        Public Property UseSingletonLog As Boolean = False

        ''' <summary>
        ''' Field names match case-insensitively and unknown names are skipped; if a name appears
        ''' twice the later value wins, since each match simply overwrites the property.
        ''' </summary>
        Public Sub New(pInput As XPlmComDataTypes.IFieldCollection)
            For Each Field As XPlmComDataTypes.IField In pInput
                If "File".Equals(Field.Name, StringComparison.InvariantCultureIgnoreCase) Then
                    File = Field.StringValue
                ElseIf "Type".Equals(Field.Name, StringComparison.InvariantCultureIgnoreCase) Then
                    Type = Field.StringValue
                ElseIf "LogLevel".Equals(Field.Name, StringComparison.InvariantCultureIgnoreCase) Then
                    ' Integer.TryParse writes straight into LogLevel; a present but unparsable
                    ' value such as "high" ends as 0, which counts as supplied, so only a wholly
                    ' absent field keeps -1 and fails CheckMandatory.
                    If Integer.TryParse(Field.StringValue, LogLevel) Then
                    Else
                        LogLevel = 0
                    End If
                ElseIf "Title".Equals(Field.Name, StringComparison.InvariantCultureIgnoreCase) Then
                    Title = Field.StringValue
                ElseIf "Version".Equals(Field.Name, StringComparison.InvariantCultureIgnoreCase) Then
                    Version = Field.StringValue
                ElseIf "UseSingletonLog".Equals(Field.Name, StringComparison.InvariantCultureIgnoreCase) AndAlso
                        "true".Equals(Field.StringValue, StringComparison.InvariantCultureIgnoreCase) Then
                    ' Only the text "true" in any casing enables the shared log; values such as
                    ' "1" or "yes" leave it False.
                    UseSingletonLog = True
                Else
                    ' Ignore all other elements.
                End If
            Next
        End Sub

        ''' <summary>
        ''' Gathers every missing field before throwing, so one exception lists all problems; with
        ''' Type and LogLevel absent the message has two lines. Empty strings count as missing for
        ''' Type and File.
        ''' </summary>
        Public Sub CheckMandatory()
            Dim sb As New StringBuilder

            If String.IsNullOrEmpty(Type) Then
                sb.AppendLine("Missing mandatory field 'Type'.")
            End If

            If String.IsNullOrEmpty(File) Then
                sb.AppendLine("Missing mandatory field 'File'.")
            End If

            If LogLevel = -1 Then
                sb.AppendLine("Missing mandatory field 'LogLevel'.")
            End If

            If sb.Length > 0 Then
                Throw New Exception(sb.ToString())
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Builds one field collection per recorded exception, holding Message and Details (the
    ''' exception's full ToString text); a Nothing entry becomes a single Fatal field. Reading
    ''' happens under the same lock that AddError uses, so a concurrent AddError waits until the
    ''' table is built.
    ''' </summary>
    Public Function GetLastErrors() As Object Implements ILogManager.GetLastErrors
        Try
            ' m_errorsLock is the lock around m_errors. Set in the Finally releases it for the next
            ' caller.
            m_errorsLock.WaitOne()

            Dim lastErrorTable As CFieldCollectionTable = New CFieldCollectionTableClass
            If m_errors Is Nothing Then
                Dim emptyErrorFc As CFieldCollection = New CFieldCollectionClass
                emptyErrorFc.AddField("Fatal", "Error collection is null.")
                lastErrorTable.Add(emptyErrorFc)
            Else
                ' Enumerating while the lock is held keeps AddError from changing the list
                ' mid-loop, which would make the enumerator throw InvalidOperationException.
                For Each err As Exception In m_errors
                    Dim errorFc As CFieldCollection = New CFieldCollectionClass
                    If err Is Nothing Then
                        errorFc.AddField("Fatal", "Error object is null.")
                    Else
                        errorFc.AddField("Message", err.Message)
                        errorFc.AddField("Details", err.ToString)
                    End If
                    lastErrorTable.Add(errorFc)
                Next
            End If

            ' Assigning to the function name sets the return value and still lets the Finally run
            ' to release the lock.
            GetLastErrors = lastErrorTable
        Finally
            m_errorsLock.Set()
        End Try
    End Function

    ''' <summary>
    ''' Starts signalled so the first WaitOne passes at once; each WaitOne consumes the signal and
    ''' the matching Set in a Finally restores it, so only one thread at a time touches m_errors.
    ''' </summary>
    Private ReadOnly m_errorsLock As AutoResetEvent = New AutoResetEvent(True)
    Private ReadOnly m_errors As List(Of System.Exception) = New List(Of Exception)


    ''' <summary>
    ''' Nothing is ignored, so this path never adds null entries; the add runs under the lock shared
    ''' with GetLastErrors.
    ''' </summary>
    Private Sub AddError(ex As Exception)
        If ex IsNot Nothing Then
            Try
                m_errorsLock.WaitOne()
                m_errors.Add(ex)
            Finally
                m_errorsLock.Set()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Maps caller tags to display names; filled by RegisterName and read by GetName.
    ''' </summary>
    Private ReadOnly m_tagMap As Dictionary(Of String, String) = New Dictionary(Of String, String)

    ''' <summary>
    ''' The first name registered for a key wins, and because of the ContainsKey check later
    ''' registrations for that key are ignored without error. A Nothing key makes the dictionary
    ''' throw, and that exception is recorded through AddError rather than raised.
    ''' </summary>
    Public Sub RegisterName(key As String, name As String) Implements ILogManager.RegisterName
        Try
            If Not m_tagMap.ContainsKey(key) Then
                m_tagMap.Add(key, name)
            End If
        Catch ex As Exception
            AddError(ex)
        End Try
    End Sub

#Region "Initialization - Shutdown"


    ''' <summary>
    ''' Shared by every LogManager in the process, so one manager can publish its log and others
    ''' adopt it through Create2 with UseSingletonLog or through RunAsSlave.
    ''' </summary>
    Private Shared m_sharedLogInstance As ILog5 = Nothing
    Private m_logInstance As ILog5 = Nothing

    ''' <summary>
    ''' True only while this manager built m_logInstance itself; Close shuts the underlying log only
    ''' when this is set, so an adopted shared log is left open.
    ''' </summary>
    Private m_IAmLogCreator As Boolean = False
    ''' <summary>
    ''' True while this manager is the one that published m_sharedLogInstance; Close clears the
    ''' shared reference only when this is set.
    ''' </summary>
    Private m_IAmSharedOwner As Boolean = False

    ''' <summary>
    ''' Sums only the time spent inside forwarded calls: each wrapper starts it before forwarding
    ''' and stops it in a Finally, and Create2 resets it to zero.
    ''' </summary>
    Private ReadOnly m_watch As New Stopwatch


    '''''''''''''''''''''''''''''''''''''''''''''
    ' MUST be called first
    ' 
    Public Function Create2(pData As Object) As Integer Implements ILogManager5.Create2

        ' Every exception below, including the null-argument one and the one from CheckMandatory,
        ' reaches the Catch at the end, is recorded and turns into FAILED (-2).
        Try
            If pData Is Nothing Then
                Throw New Exception("No log description provided.")
            End If
            Dim pInput As XPlmComDataTypes.IFieldCollection = TryCast(pData, XPlmComDataTypes.IFieldCollection)
            If pInput Is Nothing Then
                ' A non-null object of the wrong type returns NOT_CASTABLE (-1) without recording
                ' an error, unlike a null argument.
                Return CreateResult.NOT_CASTABLE
            End If

            Dim Loader As New InputLoader(pInput)
            XPlmDataTypeConverter.Config(pInput)

            ' On the singleton path, when another manager has already published a log, this
            ' manager adopts it and returns REUSED_SINGLETON before CheckMandatory runs, so File,
            ' Type and LogLevel are not needed in that case.
            If Loader.UseSingletonLog Then
                If m_sharedLogInstance IsNot Nothing Then
                    ' A different log this manager built earlier is closed first, so its file is
                    ' released before the reference is replaced by the shared one.
                    If m_IAmLogCreator AndAlso m_logInstance IsNot m_sharedLogInstance Then Close()
                    m_logInstance = m_sharedLogInstance
                    Return CreateResult.REUSED_SINGLETON
                End If
            ElseIf m_logInstance IsNot Nothing Then
                ' Without the singleton flag, a second Create2 on a manager that already holds a
                ' log keeps that log and ignores the new description.
                Return CreateResult.ALREADY_CREATED
            Else
                ' Create new instance and set it as singleton if requested.
            End If

            ' Reached only when a new log must be built: either no log is held yet, or a singleton
            ' was requested but none is published.
            Loader.CheckMandatory()

            ' Releases a log this manager built earlier before a new one replaces it, for example
            ' a non-shared log when Create2 is later called with UseSingletonLog and nothing has
            ' been published yet.
            If m_IAmLogCreator Then Close()

            ' Type names match case-insensitively, so "htmlpagelog" selects HtmlPageLog.
            If "SimpleAppendTextLog".Equals(Loader.Type, StringComparison.InvariantCultureIgnoreCase) Then
                m_logInstance = New SimpleAppendTextLog
            ElseIf "SimpleHtmlAppendLog".Equals(Loader.Type, StringComparison.InvariantCultureIgnoreCase) Then
                m_logInstance = New SimpleHtmlAppendLog
            ElseIf "SimpleXmlAppendLog".Equals(Loader.Type, StringComparison.InvariantCultureIgnoreCase) Then
                m_logInstance = New SimpleXmlAppendLog
            ElseIf "SharedAppendTextLog".Equals(Loader.Type, StringComparison.InvariantCultureIgnoreCase) Then
                m_logInstance = New SharedAppendTextLog
            ElseIf "SharedXmlAppendLog".Equals(Loader.Type, StringComparison.InvariantCultureIgnoreCase) Then
                m_logInstance = New SharedXmlAppendLog
            ElseIf "HtmlCollapsibleLog".Equals(Loader.Type, StringComparison.InvariantCultureIgnoreCase) Then
                m_logInstance = New HtmlCollapsibleLog
            ElseIf "HtmlSimplePageLog".Equals(Loader.Type, StringComparison.InvariantCultureIgnoreCase) Then
                m_logInstance = New HtmlSimplePageLog
            ElseIf "HtmlSharedPageLog".Equals(Loader.Type, StringComparison.InvariantCultureIgnoreCase) Then
                m_logInstance = New HtmlSharedPageLog
            ElseIf "HtmlPageLog".Equals(Loader.Type, StringComparison.InvariantCultureIgnoreCase) Then
                m_logInstance = New HtmlPageLog
            ElseIf "VerySimpleAppendTextLog".Equals(Loader.Type, StringComparison.InvariantCultureIgnoreCase) Then
                m_logInstance = New VerySimpleAppendTextLog
            ElseIf Loader.Type.Equals("CustomLog", StringComparison.InvariantCultureIgnoreCase) Then
                ' pData is typed Object, so getItemByName and get_StringValue are late-bound calls
                ' resolved at run time. If there is no PluginFolder field nothing is assigned, and
                ' with no log held Create2 then returns FAILED without recording an error.
                Dim pluginFolderField As Object = pData.getItemByName("PluginFolder")
                If pluginFolderField IsNot Nothing Then
                    m_logInstance = PluginLoader.Load(pluginFolderField.get_StringValue())
                End If
            Else
                ' The rejected text is quoted in the message, e.g. "Unsupported type 'Csv'", which
                ' then appears in GetLastErrors.
                Throw New Exception($"Unsupported type '{Loader.Type}'")
            End If

            If m_logInstance IsNot Nothing Then
                Try
                    ' The raw pData is passed to the writer too, so writer types can read fields
                    ' beyond those InputLoader knows.
                    m_logInstance.Create(Loader.File, Loader.LogLevel, Loader.Title, Loader.Version, pData)
                Catch
                    ' Clearing the reference before rethrowing keeps the write methods from
                    ' forwarding to a half-created log; the rethrow reaches the outer Catch, which
                    ' records it and returns FAILED.
                    m_logInstance = Nothing
                    Throw
                End Try
                ' Set before the version line and before publication, so Close will shut this log
                ' from here on.
                m_IAmLogCreator = True
                ' Example output: "Logging Tool Version: V.1.2.3.4 R (x64)". It is written at
                ' level 1 under the tag "WelriVik".
                WriteInfo("WelriVik", 1, $"Logging Tool Version: {MY_VERSION} ({If(Environment.Is64BitProcess, "x64", "x86")})")

                ' A log is published only after its Create succeeded, so other managers never
                ' adopt a log whose creation failed.
                If Loader.UseSingletonLog Then
                    m_sharedLogInstance = m_logInstance
                    m_IAmSharedOwner = True
                End If

                ' Reset stops the watch and zeroes it, so Elapsed counts from here and leaves out
                ' the version line written just above.
                m_watch.Reset()


                Return CreateResult.NEWLY_CREATED
            End If
        Catch ex As Exception
            AddError(ex)
        End Try
        Return CreateResult.FAILED
    End Function

    <Obsolete("Use ILogManager5.Create2 instead.")>
    Public Function Create(pData As Object) As Boolean Implements ILogManager.Create
        ' Only a freshly built log counts as success here; a reused shared log or an existing one
        ' returns False even though logging works.
        Dim res As CreateResult = CType(Create2(pData), CreateResult)
        If res = CreateResult.NEWLY_CREATED Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds a description holding only UseSingletonLog=true, so it succeeds only by adopting a
    ''' log that another manager has published (REUSED_SINGLETON, 3). With none published,
    ''' CheckMandatory reports Type, File and LogLevel as missing and the result is FAILED (-2).
    ''' </summary>
    Public Function RunAsSlave() As Integer Implements ILogManager5.RunAsSlave
        Try
            Dim fc As XPlmComDataTypes.CFieldCollection = New XPlmComDataTypes.CFieldCollectionClass
            fc.AddField("UseSingletonLog", "true")
            Return Create2(fc)
        Catch ex As Exception
            AddError(ex)
        End Try
        Return CreateResult.FAILED
    End Function

    ''' <summary>
    ''' Shuts the underlying log only if this manager created it, then drops the shared reference
    ''' only if this manager published it. A manager that merely adopted the shared log keeps its
    ''' own reference and does not close it. Create2 and Dispose also call this.
    ''' </summary>
    Public Sub Close() Implements ILogManager.Close
        If m_logInstance IsNot Nothing Then
            Try
                If m_IAmLogCreator Then
                    m_logInstance.Close()
                    m_IAmLogCreator = False
                    m_logInstance = Nothing
                End If

                ' Once the owner clears this, the next Create2 with UseSingletonLog builds and
                ' publishes a fresh log instead of reusing one.
                If m_IAmSharedOwner Then
                    m_sharedLogInstance = Nothing
                    m_IAmSharedOwner = False
                End If
            Catch ex As Exception
                AddError(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns the registered name for a tag, or the tag itself when it is Nothing or unregistered:
    ''' after RegisterName("DB", "Database"), "DB" becomes "Database" and "Net" stays "Net". The
    ''' Nothing check is needed because ContainsKey throws on a null key.
    ''' </summary>
    Private Function GetName(tag As String) As String
        If tag IsNot Nothing AndAlso m_tagMap.ContainsKey(tag) Then
            Return m_tagMap.Item(tag)
        End If

        Return tag
    End Function

    ''' <summary>
    ''' Total time spent in forwarded log calls since the last Create2 that built a log.
    ''' </summary>
    Public ReadOnly Property Elapsed As TimeSpan Implements ILogManager4.Elapsed
        Get
            Return m_watch.Elapsed
        End Get
    End Property

    ''' <summary>
    ''' Reads False and ignores writes while no log is attached; otherwise the value lives in the
    ''' writer, so on a shared log it affects every manager that uses it.
    ''' </summary>
    Public Property Enabled As Boolean Implements ILogManager3.Enabled
        Get
            If m_logInstance Is Nothing Then
                Return False
            End If
            Return m_logInstance.Enabled
        End Get
        Set(value As Boolean)
            If m_logInstance IsNot Nothing Then
                m_logInstance.Enabled = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The same pattern serves all the write methods below: do nothing without a log, time the
    ''' call, map the tag, forward it, and record any exception instead of raising it.
    ''' </summary>
    Public Sub Enter(tag As String, level As Integer, name As String) Implements ILogManager.Enter
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                m_logInstance.Enter(GetName(tag), level, name)
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    Public Sub Leave(tag As String, level As Integer) Implements ILogManager.Leave
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                m_logInstance.Leave(GetName(tag), level)
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns -1 without a log, the same value InputLoader uses for an absent level; the setter is
    ''' ignored in that case.
    ''' </summary>
    Public Property LogLevel As Integer Implements ILogManager4.LogLevel
        Get
            If m_logInstance IsNot Nothing Then
                Return m_logInstance.LogLevel
            End If
            Return -1
        End Get
        Set(value As Integer)
            If m_logInstance IsNot Nothing Then
                m_logInstance.LogLevel = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns an empty string without a log; the setter is ignored in that case.
    ''' </summary>
    Public Property LogFile As String Implements ILogManager4.LogFile
        Get
            If m_logInstance IsNot Nothing Then
                Return m_logInstance.LogFile
            End If
            Return ""
        End Get
        Set(value As String)
            If m_logInstance IsNot Nothing Then
                m_logInstance.LogFile = value
            End If
        End Set
    End Property

#End Region

    Public Sub WriteError(tag As String, level As Integer, s As String) Implements ILogManager.WriteError
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                m_logInstance.WriteError(GetName(tag), level, s)
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Formats here and then goes through WriteError, which runs GetName again on the already
    ''' mapped name. A format that does not match the arguments, such as "{1}" with one argument,
    ''' throws FormatException, which is recorded and nothing is written. The inner Start does
    ''' nothing because the watch is already running.
    ''' </summary>
    Public Sub WriteErrorFormatString1(tag As String, level As Integer, format As String, s As String) Implements ILogManager.WriteErrorFormatString1
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                WriteError(GetName(tag), level, String.Format(format, s))
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Placeholders index the arguments in order: "{0} -&gt; {1}" with "A" and "B" writes "A -&gt;
    ''' B".
    ''' </summary>
    Public Sub WriteErrorFormatString2(tag As String, level As Integer, format As String, s0 As String, s1 As String) Implements ILogManager.WriteErrorFormatString2
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                WriteError(GetName(tag), level, String.Format(format, s0, s1))
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Three-argument form; placeholders {0} to {2} take s0 to s2.
    ''' </summary>
    Public Sub WriteErrorFormatString3(tag As String, level As Integer, format As String, s0 As String, s1 As String, s2 As String) Implements ILogManager.WriteErrorFormatString3
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                WriteError(GetName(tag), level, String.Format(format, s0, s1, s2))
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Warning counterpart of WriteError, with the same guard, timing and error recording.
    ''' </summary>
    Public Sub WriteWarning(tag As String, level As Integer, s As String) Implements ILogManager.WriteWarning
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                m_logInstance.WriteWarning(GetName(tag), level, s)
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Formats and forwards through WriteWarning, as the error variants do through WriteError.
    ''' </summary>
    Public Sub WriteWarningFormatString1(tag As String, level As Integer, format As String, s As String) Implements ILogManager.WriteWarningFormatString1
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                WriteWarning(GetName(tag), level, String.Format(format, s))
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    Public Sub WriteWarningFormatString2(tag As String, level As Integer, format As String, s0 As String, s1 As String) Implements ILogManager.WriteWarningFormatString2
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                WriteWarning(GetName(tag), level, String.Format(format, s0, s1))
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    Public Sub WriteWarningFormatString3(tag As String, level As Integer, format As String, s0 As String, s1 As String, s2 As String) Implements ILogManager.WriteWarningFormatString3
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                WriteWarning(GetName(tag), level, String.Format(format, s0, s1, s2))
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Every WriteFormat helper below formats its arguments into one string and ends here.
    ''' </summary>
    Public Sub WriteInfo(tag As String, level As Integer, s As String) Implements ILogManager.WriteInfo
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                m_logInstance.WriteInfo(GetName(tag), level, s)
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Doubles are formatted with the current thread culture, so "{0:F2}" with 1.5 writes "1.50" or
    ''' "1,50" depending on that culture.
    ''' </summary>
    Public Sub WriteFormatDouble1(tag As String, level As Integer, format As String, d As Double) Implements ILogManager.WriteFormatDouble1
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                WriteInfo(GetName(tag), level, String.Format(format, d))
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    Public Sub WriteFormatDouble2(tag As String, level As Integer, format As String, d0 As Double, d1 As Double) Implements ILogManager.WriteFormatDouble2
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                WriteInfo(GetName(tag), level, String.Format(format, d0, d1))
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    Public Sub WriteFormatDouble3(tag As String, level As Integer, format As String, d0 As Double, d1 As Double, d2 As Double) Implements ILogManager.WriteFormatDouble3
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                WriteInfo(GetName(tag), level, String.Format(format, d0, d1, d2))
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Booleans format as "True" or "False"; "{0}/{1}" with True and False writes "True/False".
    ''' </summary>
    Public Sub WriteFormatBool1(tag As String, level As Integer, format As String, b As Boolean) Implements ILogManager.WriteFormatBool1
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                WriteInfo(GetName(tag), level, String.Format(format, b))
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    Public Sub WriteFormatBool2(tag As String, level As Integer, format As String, b0 As Boolean, b1 As Boolean) Implements ILogManager.WriteFormatBool2
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                WriteInfo(GetName(tag), level, String.Format(format, b0, b1))
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    Public Sub WriteFormatBool3(tag As String, level As Integer, format As String, b0 As Boolean, b1 As Boolean, b2 As Boolean) Implements ILogManager.WriteFormatBool3
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                WriteInfo(GetName(tag), level, String.Format(format, b0, b1, b2))
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Integers accept standard format strings, so "{0:D4}" with 7 writes "0007".
    ''' </summary>
    Public Sub WriteFormatInt1(tag As String, level As Integer, format As String, i As Integer) Implements ILogManager.WriteFormatInt1
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                WriteInfo(GetName(tag), level, String.Format(format, i))
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    Public Sub WriteFormatInt2(tag As String, level As Integer, format As String, i0 As Integer, i1 As Integer) Implements ILogManager.WriteFormatInt2
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                WriteInfo(GetName(tag), level, String.Format(format, i0, i1))
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    Public Sub WriteFormatInt3(tag As String, level As Integer, format As String, i0 As Integer, i1 As Integer, i2 As Integer) Implements ILogManager.WriteFormatInt3
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                WriteInfo(GetName(tag), level, String.Format(format, i0, i1, i2))
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' A Nothing string argument formats as empty text, so "[{0}]" writes "[]".
    ''' </summary>
    Public Sub WriteFormatString1(tag As String, level As Integer, format As String, s As String) Implements ILogManager.WriteFormatString1
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                WriteInfo(GetName(tag), level, String.Format(format, s))
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    Public Sub WriteFormatString2(tag As String, level As Integer, format As String, s0 As String, s1 As String) Implements ILogManager.WriteFormatString2
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                WriteInfo(GetName(tag), level, String.Format(format, s0, s1))
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    Public Sub WriteFormatString3(tag As String, level As Integer, format As String, s0 As String, s1 As String, s2 As String) Implements ILogManager.WriteFormatString3
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                WriteInfo(GetName(tag), level, String.Format(format, s0, s1, s2))
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub


    ''' <summary>
    ''' "{0:N0}" with 1234567 writes "1,234,567" under an English culture, because the current
    ''' culture sets the group separator.
    ''' </summary>
    Public Sub WriteFormatLong1(tag As String, level As Integer, format As String, l As Long) Implements ILogManager.WriteFormatLong1
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                WriteInfo(GetName(tag), level, String.Format(format, l))
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    Public Sub WriteFormatLong2(tag As String, level As Integer, format As String, l0 As Long, l1 As Long) Implements ILogManager.WriteFormatLong2
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                WriteInfo(GetName(tag), level, String.Format(format, l0, l1))
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    Public Sub WriteFormatLong3(tag As String, level As Integer, format As String, l0 As Long, l1 As Long, l2 As Long) Implements ILogManager.WriteFormatLong3
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                WriteInfo(GetName(tag), level, String.Format(format, l0, l1, l2))
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The object is formatted through its own ToString, or through IFormattable when a format
    ''' specifier is given; Nothing formats as empty text.
    ''' </summary>
    Public Sub WriteFormatVariant1(tag As String, level As Integer, format As String, o As Object) Implements ILogManager.WriteFormatVariant1
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                WriteInfo(GetName(tag), level, String.Format(format, o))
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    Public Sub WriteFormatVariant2(tag As String, level As Integer, format As String, o0 As Object, o1 As Object) Implements ILogManager.WriteFormatVariant2
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                WriteInfo(GetName(tag), level, String.Format(format, o0, o1))
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    Public Sub WriteFormatVariant3(tag As String, level As Integer, format As String, o0 As Object, o1 As Object, o2 As Object) Implements ILogManager.WriteFormatVariant3
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                WriteInfo(GetName(tag), level, String.Format(format, o0, o1, o2))
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Placeholder indexes follow the parameter order: {0} string, {1} double, {2} bool, {3} int,
    ''' {4} long, {5} object. "{0}: {1:F2}" with "Pi" and 3.14159 writes "Pi: 3.14"; placeholders
    ''' that are not used are simply left out.
    ''' </summary>
    Public Sub WriteFormatMulti(tag As String, level As Integer, format As String, s0 As String, d1 As Double, b2 As Boolean, i3 As Integer, l4 As Long, o5 As Object) Implements ILogManager.WriteFormatMulti
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                WriteInfo(GetName(tag), level, String.Format(format, s0, d1, b2, i3, l4, o5))
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Format and file go straight to the writer without String.Format here; only the tag is
    ''' mapped.
    ''' </summary>
    Public Sub WriteFormatFile(tag As String, level As Integer, format As String, file As String) Implements ILogManager.WriteFormatFile
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                m_logInstance.WriteFormatFile(GetName(tag), level, format, file)
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' This and the structured writers that follow pass the object and the toXml flag to the writer
    ''' unchanged, mapping only the tag.
    ''' </summary>
    Public Sub WriteField(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILogManager.WriteField
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                m_logInstance.WriteField(GetName(tag), level, pObj, toXml)
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    Public Sub WriteFieldCollection(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILogManager.WriteFieldCollection
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                m_logInstance.WriteFieldCollection(GetName(tag), level, pObj, toXml)
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    Public Sub WriteFieldCollectionTable(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILogManager.WriteFieldCollectionTable
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                m_logInstance.WriteFieldCollectionTable(GetName(tag), level, pObj, toXml)
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub
    Public Sub WriteStructure(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILogManager.WriteStructure
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                m_logInstance.WriteStructure(GetName(tag), level, pObj, toXml)
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    Public Sub WriteStructureCollection(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILogManager.WriteStructureCollection
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                m_logInstance.WriteStructureCollection(GetName(tag), level, pObj, toXml)
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    Public Sub WriteTable(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILogManager.WriteTable
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                m_logInstance.WriteTable(GetName(tag), level, pObj, toXml)
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub
    Public Sub WriteTableCollection(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILogManager.WriteTableCollection
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                m_logInstance.WriteTableCollection(GetName(tag), level, pObj, toXml)
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub
    Public Sub WriteParameterList(tag As String, level As Integer, pObj As Object, toXml As Boolean) Implements ILogManager.WriteParameterList
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                m_logInstance.WriteParameterList(GetName(tag), level, pObj, toXml)
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub
    ''' <summary>
    ''' depth is passed to the writer unchanged, along with toXml.
    ''' </summary>
    Public Sub WriteXPlmDocument(tag As String, level As Integer, pObj As Object, depth As Integer, toXml As Boolean) Implements ILogManager.WriteXPlmDocument
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                m_logInstance.WriteXPlmDocument(GetName(tag), level, pObj, depth, toXml)
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub
    ''''''''''''''''''
    ' Generic functions to handle 
    ' any type of object.
    '
    <Obsolete("Use ILogManager2.WriteObject2 instead.")>
    Public Function WriteObject(pData As Object, workspace As String) As String Implements ILogManager.WriteObject
        ' Returns an empty string both when no log is attached and when the writer throws; only
        ' the error list tells these apart from a genuinely empty result.
        If m_logInstance Is Nothing Then
            Return ""
        End If

        Try
            m_watch.Start()
            ' A Return inside the Try still runs the Finally, so the watch stops after the value
            ' is produced.
            Return m_logInstance.WriteObject(pData, workspace)
        Catch ex As Exception
            AddError(ex)
            Return ""
        Finally
            m_watch.Stop()
        End Try
    End Function

    Public Function WriteObject2(tag As String, level As Integer, pData As Object, Optional workspace As String = "") As String Implements ILogManager2.WriteObject2
        If m_logInstance Is Nothing Then
            Return ""
        End If

        Try
            m_watch.Start()
            Return m_logInstance.WriteObject2(GetName(tag), level, pData, workspace)
        Catch ex As Exception
            AddError(ex)
            Return ""
        Finally
            m_watch.Stop()
        End Try
    End Function

    Public Function WriteObject3(tag As String, level As Integer, pData As Object, Optional workspace As String = "", Optional prefix As String = "", Optional suffix As String = "") As String Implements ILogManager2.WriteObject3
        If m_logInstance Is Nothing Then
            Return ""
        End If

        Try
            m_watch.Start()
            ' Here the tag is passed as given, without GetName, unlike WriteObject2.
            Return m_logInstance.WriteObject3(tag, level, pData, workspace, prefix, suffix)
        Catch ex As Exception
            AddError(ex)
            Return ""
        Finally
            m_watch.Stop()
        End Try
    End Function

    ''' <summary>
    ''' Format and arguments reach the writer as one array, so the number of placeholders is not
    ''' capped at three as in the fixed-arity helpers.
    ''' </summary>
    Public Sub WriteFormatStringArray(tag As String, level As Integer, format As String, args() As String) Implements ILogManager2.WriteFormatStringArray
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                m_logInstance.WriteFormatStringArray(GetName(tag), level, format, args)
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Falls back to a fixed folder path both when no log is attached and when the writer throws,
    ''' since the Catch does not return.
    ''' </summary>
    Public Function GetWorkspace(additionalPath As String) As String Implements ILogManager6.GetWorkspace
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                Return m_logInstance.GetWorkspace(additionalPath)
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If

        Return "C:\Temp\FENRATRA\logs"
    End Function

    Public Sub WriteRaw(tag As String, level As Integer, pData As Object) Implements ILogManager6.WriteRaw
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                ' The tag is forwarded as given, without GetName.
                m_logInstance.WriteRaw(tag, level, pData)
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If
    End Sub
    ''' <summary>
    ''' The tag is forwarded as given; the method returns an empty string both without a log and on
    ''' failure.
    ''' </summary>
    Public Function WriteObjectToFile(tag As String, level As Integer, pData As Object, workspace As String) As Object Implements ILogManager7.WriteObjectToFile
        If m_logInstance IsNot Nothing Then
            Try
                m_watch.Start()
                Return m_logInstance.WriteObjectToFile(tag, level, pData, workspace)
            Catch ex As Exception
                AddError(ex)
            Finally
                m_watch.Stop()
            End Try
        End If

        Return ""
    End Function

#Region "dispose"
    ' To detect redundant calls
    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' disposedValue makes a repeated Dispose do nothing, so Close runs at most once through
        ' this path.
        If Not Me.disposedValue Then
            Me.Close()
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
    End Sub

    ''' <summary>
    ''' Multi-line diagnostic text, either starting "WelriVik.LogManager[" with lines such as ".Type
    ''' = HtmlPageLog," or showing "No log instance created yet.". IsSingletonEnabled reflects the
    ''' process-wide shared field, so it can read True for a manager that did not create the shared
    ''' log.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder
        sb.AppendLine("WelriVik.LogManager[")
        If m_logInstance IsNot Nothing Then
            sb.AppendLine($"    .File = {m_logInstance.LogFile},")
            sb.AppendLine($"    .Type = {m_logInstance.GetType.Name},")
            sb.AppendLine($"    .LogLevel = {m_logInstance.LogLevel},")
            sb.AppendLine($"    .Enabled = {m_logInstance.Enabled},")
            sb.AppendLine($"    .IsLogOwner = {m_IAmLogCreator},")
            sb.AppendLine($"    .IsSingletonEnabled = {m_sharedLogInstance IsNot Nothing},")
            sb.AppendLine($"    .IsSingletonOwner = {m_IAmSharedOwner}")
        Else
            sb.AppendLine("    No log instance created yet.")
        End If
        sb.Append("]")
        Return sb.ToString()
    End Function


#End Region

End Class
