' Plain-text logger that appends one line per call to a single file. Create must run first: it
' loads the custom properties, creates the folder, overwrites the file with a header and starts
' the duration timer. Close stops the timer and appends a footer showing the elapsed time. Every
' write passes the AllowAccess gate first and counts any IO failure in m_ioFail before rethrowing.
' Enter pushes onto m_methodStack and Leave pops from it, in pairs.
Imports System.Text
Imports System.IO

Friend Class SimpleAppendTextLog
    Inherits BaseLogImpl

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The date carries its own trailing " : " separator, so with IncludeDate off a line starts
    ''' directly with the tag and has no empty leading field.
    ''' </summary>
    Protected Overrides Function GetDateStamp() As String
        If (m_customProperties.IncludeDate) Then
            Return $"{Now:yyyy-MM-dd HH:mm:ss.fff} : "
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Field order is stamp, tag, CurrentMethod, level, kind, message. With IncludeDate off, tag
    ''' Main, CurrentMethod Run and level 3, this gives "Main : Run : 3 : INFO : started".
    ''' </summary>
    Public Overrides Sub WriteInfo(tag As String, level As Integer, s As String)
        If (Not AllowAccess(level)) Then Return

        Try
            File.AppendAllText(m_logFile, String.Format("{0}{1} : {2} : {3} : INFO : {4}{5}", GetDateStamp(), tag, CurrentMethod, level, s, vbCrLf))
        Catch ex As Exception
            ' The failure is counted before the rethrow, so the caller still gets the original
            ' exception.
            m_ioFail += 1
            Throw
        End Try
    End Sub

    Public Overrides Sub WriteError(tag As String, level As Integer, s As String)
        If (Not AllowAccess(level)) Then Return

        Try
            File.AppendAllText(m_logFile, String.Format("{0}{1} : {2} : {3} : ERROR : {4}{5}", GetDateStamp(), tag, CurrentMethod, level, s, vbCrLf))
        Catch ex As Exception
            m_ioFail += 1
            Throw
        End Try
    End Sub

    Public Overrides Sub WriteWarning(tag As String, level As Integer, s As String)
        If (Not AllowAccess(level)) Then Return

        Try
            File.AppendAllText(m_logFile, String.Format("{0}{1} : {2} : {3} : WARNING : {4}{5}", GetDateStamp(), tag, CurrentMethod, level, s, vbCrLf))
        Catch ex As Exception
            m_ioFail += 1
            Throw
        End Try
    End Sub

    #Region "Methods"

    Public Overrides Function Create(file As String, level As Integer, title As String, version As String, pData As Object) As Boolean
        Try
            ' TryCast yields Nothing when pData is not a field collection, and Load then receives
            ' that Nothing.
            Dim fields = TryCast(pData, XPlmComDataTypes.IFieldCollection)

            m_customProperties.Load(fields)
            m_logFile = file

            ' Keeps the folder but drops the extension, so a LogFile of C:\logs\run.txt gives
            ' C:\logs\run.
            m_baseTempLocation = Path.Combine(Path.GetDirectoryName(LogFile), Path.GetFileNameWithoutExtension(LogFile))

            LogLevel = level

            Dim logDir = Path.GetDirectoryName(m_logFile)
            ' GetDirectoryName returns an empty string for a bare file name, and CreateDirectory
            ' would throw on an empty string, hence the guard.
            If (Not String.IsNullOrEmpty(logDir) AndAlso Not Directory.Exists(logDir)) Then
                Directory.CreateDirectory(logDir)
            End If

            Dim proc As Process = Process.GetCurrentProcess()
            Dim domain As System.AppDomain = AppDomain.CurrentDomain

            Dim sb = New System.Text.StringBuilder()
            CreateHeader(title, version, proc, domain, sb)
            ' WriteAllText replaces any existing file, so each Create starts a fresh log; all
            ' later writes only append.
            IO.File.WriteAllText(m_logFile, sb.ToString())

            ' The timer and the initialized flag are set only after the header is on disk, so a
            ' failed Create leaves both as they were.
            m_duration.Restart()
            m_initialized = True
            Return True
        Catch ex As Exception
            ' If any later step throws, this undoes the LogLevel assigned from level above, then
            ' rethrows.
            LogLevel = 0
            Throw
        End Try
    End Function

    Protected Sub CreateHeader(title As String, version As String, proc As Process, domain As System.AppDomain, sb As System.Text.StringBuilder)
        sb.AppendLine(title)
        sb.AppendLine($"Version: {version} ({If(Environment.Is64BitProcess, "x64", "x86")})")
        sb.AppendLine($"{Environment.UserName} @ {Environment.MachineName} ({Environment.OSVersion.VersionString}, {If(Environment.Is64BitOperatingSystem, "x64", "x86")})")
        sb.AppendLine($"{proc.ProcessName}, ID: {proc.Id}")
        sb.AppendLine($"{Now:yyyy'-'MM'-'dd HH:mm:ss.fff}")
        sb.AppendLine($"{domain.FriendlyName} ({domain.Id}), {Threading.Thread.CurrentThread.GetApartmentState()}")
        ' LogLevel is read here, so Create must assign it before building the header.
        sb.AppendLine($"LogLevel: {Me.LogLevel}")
        sb.AppendLine("----------------------------------------------------------------------------------------------------")
    End Sub

    Protected Sub CreateFooter(sb As System.Text.StringBuilder)
        ' The elapsed time runs from the Restart in Create to the Stop in Close, which is why
        ' Close stops the timer before building this footer.
        sb.AppendLine($"{Now:yyyy'-'MM'-'dd HH:mm:ss.fff} : Log end ({m_duration.Elapsed})")
        sb.AppendLine("----------------------------------------------------------------------------------------------------")
        sb.AppendLine("                                          Sample Vendor Ltd")
        sb.AppendLine("                                    Sample Plaza, Main Street 1")
        sb.AppendLine("                                     12345 Sampletown, Country")
        sb.AppendLine("                                          www.vendor.example")
        sb.AppendLine($"                                              (c) {Now:yyyy}")
    End Sub

    Public Overrides Sub Close()
        ' Close passes -1 to the same gate; if the gate refuses, the flag, timer and file are left
        ' untouched.
        If (Not AllowAccess(-1)) Then Return

        m_initialized = False
        m_duration.Stop()

        Dim sb = New System.Text.StringBuilder()
        CreateFooter(sb)

        File.AppendAllText(m_logFile, sb.ToString())
    End Sub

    Public Overrides Sub Enter(tag As String, level As Integer, name As String)
        Try
            ' The name is pushed before the level check, so a paired Leave, which pops regardless
            ' of level, still removes this entry when output is filtered out.
            m_methodStack.Push(name)

            If (Not AllowAccess(level)) Then Return

            ' The doubled brace is String.Format's escape, so the line ends with "--> {", which
            ' matches the "<-- }" that Leave writes.
            File.AppendAllText(m_logFile, String.Format("{0}{1} : {2} : {3} : --> {{{4}", GetDateStamp(), tag, CurrentMethod, level, vbCrLf))
        Catch ex As Exception
            m_ioFail += 1
            Throw
        End Try
    End Sub

    Public Overrides Sub Leave(tag As String, level As Integer)
        Try
            If (Not AllowAccess(level)) Then Return

            File.AppendAllText(m_logFile, String.Format("{0}{1} : {2} : {3} : <-- }}{4}", GetDateStamp(), tag, CurrentMethod, level, vbCrLf))
        Catch ex As Exception
            m_ioFail += 1
            Throw
        Finally
            ' The pop runs in Finally, whether the gate refused, the write failed or it succeeded.
            ' The count check stops an unmatched Leave from throwing on an empty stack.
            If (m_methodStack.Count > 0) Then
                m_methodStack.Pop()
            End If
        End Try
    End Sub
    #End Region
End Class
