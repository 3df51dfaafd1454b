' Exposes logging to COM clients by forwarding every call to one LogManager instance that this
' object owns. The Write methods put a label of the calling code (tag, type and method) in front
' of the message and send it at that category's level. If an object is attached, they then
' serialize it through WriteObject3 and write the result raw at the same level. Enabled, LogLevel
' and LogFile are read from and written to the manager directly, and IsRunning and IsInitialized
' are both derived from its LogLevel. Create needs an IFieldCollection before anything is logged,
' and Close or Dispose finishes the log.
Option Explicit On
Option Strict On
Imports System.Runtime.InteropServices
Imports System.Reflection

''' <summary>
''' The three constants below give the class, its default interface and its events interface their
''' COM identities.
''' </summary>
<ComClass(LogWrapper.ClassId, LogWrapper.InterfaceId, LogWrapper.EventsId)>
Public Class LogWrapper
    Implements ILogWrapper5, IDisposable


#Region "COM GUIDs"
    ''' <summary>
    ''' Registered COM clients bind to these fixed identifiers, so changing any of them breaks
    ''' existing registrations.
    ''' </summary>
    Public Const ClassId As String = "765742DC-C0A7-3E59-9DBA-2F18E92C292D"
    Public Const InterfaceId As String = "E0A80B61-7EB4-33EB-A867-F8461EF3BBB3"
    Public Const EventsId As String = "42B5D5C1-2C1C-412D-BA4B-65E52A1EEE21"
#End Region

    ''' <summary>
    ''' Gets or sets the log level of information objects.
    ''' </summary>
    Public Property InfoLevel As Integer = 100 Implements ILogWrapper.InfoLevel
    ''' <summary>
    ''' Gets or sets the log level of warning objects.
    ''' </summary>
    Public Property WarningLevel As Integer = 10 Implements ILogWrapper.WarningLevel
    ''' <summary>
    ''' Gets or set the log level of error objects.
    ''' </summary>
    Public Property ErrorLevel As Integer = 1 Implements ILogWrapper.ErrorLevel
    ''' <summary>
    ''' Gets or sets the tag used to write logs.
    ''' </summary>
    Public Property Tag As String = "LW" Implements ILogWrapper.Tag
    ''' <summary>
    ''' Gets or set the log level of debug objects. Default = 200.
    ''' </summary>
    Public Property DebugLevel As Integer = 200 Implements ILogWrapper3.DebugLevel
    ''' <summary>
    ''' Gets or sets the log level for entries and leaves.
    ''' </summary>
    Public Property EnterLeaveLevel As Integer = 1000 Implements ILogWrapper5.EnterLeaveLevel
    ''' <summary>
    ''' Gets the actual log manager.
    ''' </summary>
    Public ReadOnly Property LogManager As New LogManager Implements ILogWrapper.LogManager

    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc cref="ILog3.Enabled"/>
    '''------------------------------------------------------------------------------------------------
    Public Property Enabled As Boolean Implements ILogWrapper4.Enabled
        Get
            ' The wrapper keeps no copy of these settings, so a change made through the LogManager
            ' property shows up here as well.
            Return LogManager.Enabled
        End Get
        Set(value As Boolean)
            LogManager.Enabled = value
        End Set
    End Property
    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc cref="ILog.LogLevel"/>
    '''------------------------------------------------------------------------------------------------
    Public Property LogLevel As Integer Implements ILogWrapper4.LogLevel
        Get
            Return LogManager.LogLevel
        End Get
        Set(value As Integer)
            LogManager.LogLevel = value
        End Set
    End Property
    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc cref="ILog.LogFile"/>
    '''------------------------------------------------------------------------------------------------
    Public Property LogFile As String Implements ILogWrapper4.LogFile
        Get
            Return LogManager.LogFile
        End Get
        Set(value As String)
            LogManager.LogFile = value
        End Set
    End Property
    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc cref="ILogWrapper2.IsRunning"/>
    '''------------------------------------------------------------------------------------------------
    Public ReadOnly Property IsRunning As Boolean Implements ILogWrapper2.IsRunning
        Get
            ' Only a positive level counts as running, so 0 and the -1 uninitialized marker both
            ' report False.
            Return LogManager.LogLevel > 0
        End Get
    End Property
    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc cref="ILogWrapper2.IsInitialized"/>
    '''------------------------------------------------------------------------------------------------
    Public ReadOnly Property IsInitialized As Boolean Implements ILogWrapper2.IsInitialized
        Get
            ' Only -1 counts as uninitialized, so a level of 0 reads as initialized but not
            ' running.
            Return LogManager.LogLevel <> -1
        End Get
    End Property

    '''------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Prevents the constant code conversion between COM and LogManager.
    ''' </summary>
    '''------------------------------------------------------------------------------------------------
    Private Sub WriteDispatch(ByVal pDisp As Object, ByVal level As Integer)
        ' WriteObject3 turns the object into a string using the same tag and level, and WriteRaw
        ' then writes that string. A Nothing object adds no second entry.
        If Not pDisp Is Nothing Then LogManager.WriteRaw(Tag, level, LogManager.WriteObject3(Tag, level, pDisp, "", "", ""))
    End Sub
    ''' <summary>
    ''' Walks up the call stack to find who asked for the log entry. Frame 0 is GetFrame, frame 1 is
    ''' the public Write method and frame 2 is its caller, so a call from Save in OrderForm gives
    ''' "LW::OrderForm::Save". It must only be called directly from a Write method, because any
    ''' extra layer in between moves the frame that gets read.
    ''' </summary>
    Private Function GetFrame() As String
        Dim stackTrace As New StackTrace
        ' If the stack is shallower than three frames, GetFrame(2) returns Nothing and the next
        ' line throws. The Write methods catch that, so the message is dropped.
        Dim stackFrame = stackTrace.GetFrame(2)
        Dim method As MethodBase = stackFrame.GetMethod
        ' HtmlEncode turns characters such as <, > and & in the label into entities, so the label
        ' can sit inside markup-based log output.
        Return System.Web.HttpUtility.HtmlEncode(String.Format("{0}::{1}::{2}", Tag, method.ReflectedType.Name, method.Name))
    End Function
    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc cref="ILogWrapper3.WriteDebug"/>
    '''------------------------------------------------------------------------------------------------
    Public Sub WriteDebug(ByVal msg As String, Optional pDisp As Object = Nothing) Implements ILogWrapper3.WriteDebug
        ' Any exception from the frame lookup, the formatting or the manager is caught and
        ' discarded, so logging never throws into the caller. If the text write fails, the
        ' attached object is skipped too.
        Try
            ' The text sent is "<label>: <msg>", and DebugLevel decides whether the manager keeps
            ' it.
            LogManager.WriteInfo(Tag, DebugLevel, $"{GetFrame()}: {msg}")
            WriteDispatch(pDisp, DebugLevel)
        Catch ex As Exception
        End Try
    End Sub

    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc cref="ILogWrapper.WriteInfo"/>
    '''------------------------------------------------------------------------------------------------
    Public Sub WriteInfo(ByVal msg As String, Optional pDisp As Object = Nothing) Implements ILogWrapper.WriteInfo
        Try
            LogManager.WriteInfo(Tag, InfoLevel, $"{GetFrame()}: {msg}")
            ' Same two-step pattern as WriteDebug, using InfoLevel for both the text and the
            ' attached object.
            WriteDispatch(pDisp, InfoLevel)
        Catch ex As Exception
        End Try
    End Sub

    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc cref="ILogWrapper.WriteWarning"/>
    '''------------------------------------------------------------------------------------------------
    Public Sub WriteWarning(ByVal msg As String, Optional pDisp As Object = Nothing) Implements ILogWrapper.WriteWarning
        Try
            LogManager.WriteWarning(Tag, WarningLevel, $"{GetFrame()}: {msg}")
            ' The attached object is written at WarningLevel, even though WriteDispatch sends it
            ' through WriteRaw rather than WriteWarning.
            WriteDispatch(pDisp, WarningLevel)
        Catch ex As Exception
        End Try
    End Sub

    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc cref="ILogWrapper.WriteError"/>
    '''------------------------------------------------------------------------------------------------
    Public Sub WriteError(ByVal msg As String, Optional pDisp As Object = Nothing) Implements ILogWrapper.WriteError
        Try
            LogManager.WriteError(Tag, ErrorLevel, $"{GetFrame()}: {msg}")
            ' The attached object is written at ErrorLevel through WriteRaw.
            WriteDispatch(pDisp, ErrorLevel)
        Catch ex As Exception
        End Try
    End Sub

    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc cref="ILogWrapper.Create"/>
    '''------------------------------------------------------------------------------------------------
    Public Sub Create(ByVal pData As Object) Implements ILogWrapper.Create
        Try
            ' Any other type, including Nothing, returns before Create2 is reached, and the caller
            ' gets no error.
            If Not TypeOf pData Is XPlmComDataTypes.IFieldCollection Then Return
            LogManager.Create2(pData)
        Catch ex As Exception
        End Try
    End Sub

    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc cref="ILogWrapper.Close"/>
    '''------------------------------------------------------------------------------------------------
    Public Sub Close() Implements ILogWrapper.Close
        Try
            ' Failures while closing are swallowed, so Dispose cannot throw because of them.
            LogManager.Close()
        Catch ex As Exception
        End Try
    End Sub

    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc cref="ILogWrapper.Enter"/>
    '''------------------------------------------------------------------------------------------------
    Public Sub Enter(ByVal name As String) Implements ILogWrapper.Enter
        Try
            ' Leave takes no name, so matching an exit to its Enter relies on the calls being
            ' balanced and is left to LogManager.
            LogManager.Enter(Tag, EnterLeaveLevel, name)
        Catch ex As Exception
        End Try
    End Sub

    '''------------------------------------------------------------------------------------------------
    ''' <inheritdoc cref="ILogWrapper.Leave"/>
    '''------------------------------------------------------------------------------------------------
    Public Sub Leave() Implements ILogWrapper.Leave
        Try
            LogManager.Leave(Tag, EnterLeaveLevel)
        Catch ex As Exception
        End Try
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Set after the first Dispose so that the log is closed at most once through this path.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Close runs on the first call no matter what the disposing flag is, and later calls skip
        ' it.
        If Not Me.disposedValue Then
            Close()
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' The class declares no finalizer, so the log is closed only when Dispose or Close is called
    ''' explicitly.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

End Class
