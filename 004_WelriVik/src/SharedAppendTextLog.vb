' Writes a text log file that several instances can share. Create either starts the file with a
' header or attaches to an existing one, and Close either writes a footer or notes the detach.
' Close picks the branch from m_attachedFile, so only the instance that created the file writes
' its footer.
Imports System.Text

Friend Class SharedAppendTextLog
    Inherits SimpleAppendTextLog

    ''' <summary>
    ''' Set by Create when the file already existed, and read by Close.
    ''' </summary>
    Private m_attachedFile As Boolean = False
    Private m_thisInstanceDef As String = String.Empty


#Region "Public Methods"

    Public Overrides Sub Close()
        Try
            ' When AllowAccess(-1) is false, Close leaves both file and state untouched.
            If Not AllowAccess(-1) Then
                Exit Sub
            End If

            ' The instance is marked uninitialized before writing, so it counts as closed even if
            ' the write fails.
            m_initialized = False
            m_duration.Stop()

            Dim sb As New StringBuilder

            If m_attachedFile Then

                If m_customProperties.IncludeAttachDetachMessage Then
                    sb.AppendLine(String.Format("{0:yyyy'-'MM'-'dd HH:mm:ss.fff} : Log detached ({1}) for {2}",
                        Now(), m_duration.Elapsed, m_thisInstanceDef))
                End If

            Else
                CreateFooter(sb)
            End If

            IO.File.AppendAllText(m_logFile, sb.ToString)

        Catch ex As Exception
            ' Failures are counted, then rethrown to the caller.
            m_ioFail += 1
            Throw
        End Try
    End Sub

#End Region


#Region "Protected Methods"

    Public Overrides Function Create(file As String, level As Integer, title As String, version As String, pData As Object) As Boolean
        Try
            Dim fields As XPlmComDataTypes.IFieldCollection = TryCast(pData, XPlmComDataTypes.IFieldCollection)
            m_customProperties.Load(fields)

            m_logFile = file
            ' For example, "C:\logs\app.log" gives "C:\logs\app".
            m_baseTempLocation = IO.Path.Combine(
                IO.Path.GetDirectoryName(LogFile), IO.Path.GetFileNameWithoutExtension(LogFile))
            LogLevel = level

            Dim logDir As String = IO.Path.GetDirectoryName(m_logFile)
            If Not String.IsNullOrEmpty(logDir) AndAlso Not IO.Directory.Exists(logDir) Then
                IO.Directory.CreateDirectory(logDir)
            End If

            Dim processBitness As String = If(Environment.Is64BitProcess, "x64", "x86")
            Dim currentUser As String = String.Format("{0} @ {1} ({2}, {3})",
                                          Environment.UserName, Environment.MachineName,
                                          Environment.OSVersion.VersionString,
                                          If(Environment.Is64BitOperatingSystem, "x64", "x86"))
            Dim proc As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess()
            Dim domain As AppDomain = AppDomain.CurrentDomain
            Dim sb As New StringBuilder


            ' An existing file is only appended to, which keeps other instances' content; a new
            ' file gets the header through WriteAllText.
            If IO.File.Exists(m_logFile) Then
                m_attachedFile = True
                m_thisInstanceDef = String.Format("{0}", title)

                If m_customProperties.IncludeAttachDetachMessage Then
                    sb.AppendLine(String.Format("{0:yyyy'-'MM'-'dd HH:mm:ss.fff} : The log for {1} is attaching to this file ({2} ({3}), {4}, {5} ({6})), {7} ({8}), {9}, Level={10}",
                        Now(), m_thisInstanceDef, version, processBitness, currentUser, proc.Id, proc.ProcessName, domain.FriendlyName, domain.Id, System.Threading.Thread.CurrentThread.GetApartmentState, LogLevel))
                End If

                IO.File.AppendAllText(m_logFile, sb.ToString)

            Else
                CreateHeader(title, version, proc, domain, sb)
                IO.File.WriteAllText(m_logFile, sb.ToString)
            End If

            m_duration.Restart()

            m_initialized = True

            Return True

        Catch ex As Exception
            ' On failure, LogLevel drops to 0 before the exception is rethrown.
            LogLevel = 0
            Throw
        End Try
    End Function

#End Region

End Class
