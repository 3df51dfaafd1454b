' Extends the simple XML log so that several processes can append to one shared file. Create
' checks whether the file already exists: if it does not, this instance writes the header and owns
' the file; if it does, it only appends an optional attach note and remembers a description of
' itself. Close writes the footer only for the owning instance, while attached instances add an
' optional detach note with their running time. The log path, custom properties, stopwatch and
' flags are inherited fields, and Create must run before Close.
Option Explicit On
Option Strict On
Imports System.IO
Imports System.Text

Friend Class SharedXmlAppendLog
    Inherits SimpleXmlAppendLog

    ''' <summary>
    ''' True when Create found an existing file; this is what decides between footer and detach note
    ''' in Close.
    ''' </summary>
    Private m_attachedFile As Boolean = False
    ''' <summary>
    ''' Holds the identity text (version, bitness, user, process, domain, apartment) so the detach
    ''' note can repeat the same description as the attach note.
    ''' </summary>
    Private m_thisInstanceDef As String = String.Empty

    ''' <summary>
    ''' In this log mode several instances of XPlmaneSDK.Core can write to the same log file. The
    ''' log is created by the first running instance of XPlmaneSDK.Core. The last instance of
    ''' XPlmaneSDK.Core that shutdowns will conclude the log.
    ''' </summary>
    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc />
    '''------------------------------------------------------------------------------------------------
    Public Overrides Function Create(ByVal [file] As String, ByVal level As Integer, ByVal title As String, ByVal version As String, ByVal pData As Object) As Boolean
        Try
            Dim fieldData As XPlmComDataTypes.IFieldCollection = TryCast(pData, XPlmComDataTypes.IFieldCollection)
            ' The custom properties are loaded first because IncludeAttachDetachMessage is read
            ' further down in Create and again in Close.
            m_customProperties.Load(fieldData)

            'Force to use full logging
            m_logFile = [file]
            ' Strips the extension and keeps the folder, so C:\logs\app.xml gives C:\logs\app.
            m_baseTempLocation = Path.Combine(Path.GetDirectoryName(LogFile), Path.GetFileNameWithoutExtension(LogFile))
            Me.LogLevel = level

            'Force path creation
            Dim dir = Path.GetDirectoryName(m_logFile)
            If Not String.IsNullOrEmpty(dir) AndAlso Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)

            'Grab the common environment settings
            Dim processBitness As String = If(Environment.Is64BitProcess, "x64", "x86")
            Dim currentUser As String = $"{Environment.UserName} @ {Environment.MachineName} ({Environment.OSVersion.VersionString}, {If(Environment.Is64BitOperatingSystem, "x64", "x86")})"
            Dim process As Process = Process.GetCurrentProcess
            Dim appDomain As AppDomain = AppDomain.CurrentDomain
            'Fast helper
            Dim b As New StringBuilder
            If IO.File.Exists(m_logFile) Then
                m_attachedFile = True
                m_thisInstanceDef = $"{System.Web.HttpUtility.HtmlEncode(version)} ({processBitness}), {currentUser}, {process.Id} ({process.ProcessName}), {appDomain.FriendlyName} ({appDomain.Id}), {Threading.Thread.CurrentThread.GetApartmentState}"
                ' When the option is off, b stays empty and the following append writes nothing,
                ' leaving the shared file untouched.
                If m_customProperties.IncludeAttachDetachMessage Then b.AppendLine($"<Shared date=""{Now:yyyy'-'MM'-'dd HH:mm:ss.fff}"" level=""{LogLevel}"">The log for {System.Web.HttpUtility.HtmlEncode(title)} is attaching to this file ({m_thisInstanceDef})</Shared>")
                IO.File.AppendAllText(m_logFile, b.ToString)
            Else
                CreateHeader(title, version, process, appDomain, b)
                ' WriteAllText starts the file from scratch with the header written by the base
                ' class.
                IO.File.WriteAllText(m_logFile, b.ToString)
            End If

            'Starts measuring time
            m_duration.Restart()

            ' Marks the log ready only after the file write succeeded, so a failed Create leaves
            ' it uninitialized.
            m_initialized = True
            Return True
        Catch ex As Exception
            'Will disable the log
            LogLevel = 0
            ' The level is set to 0 before the exception is rethrown, so a failed Create leaves
            ' the log disabled and the caller still sees the error.
            Throw
        End Try
    End Function

    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc cref="Close"/>
    '''------------------------------------------------------------------------------------------------
    Public Overrides Sub Close()
        Try
            ' Returns without writing when AllowAccess(-1) refuses, leaving the file and the
            ' initialized state as they were.
            If Not AllowAccess(-1) Then Return
            m_initialized = False

            'stops measuring the length of the log
            m_duration.Stop()

            'fast helper
            Dim b As New StringBuilder
            If m_attachedFile Then
                If m_customProperties.IncludeAttachDetachMessage Then
                    b.AppendLine($"<Shared date=""{Now:yyyy'-'MM'-'dd HH:mm:ss.fff}"">Log detached ({m_duration.Elapsed}) for {m_thisInstanceDef}</Shared>")
                End If
            Else
                ' Only the instance that created the file writes the footer.
                CreateFooter(b)
            End If
            File.AppendAllText(m_logFile, b.ToString)
        Catch ex As Exception
            ' Counts the failed I/O in the inherited counter, then rethrows so the caller still
            ' sees the error.
            m_ioFail += 1
            Throw
        End Try
    End Sub
End Class
