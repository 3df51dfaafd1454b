Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Closes the message boxes that the code under test shows (run the tests under xvfb-run) and keeps
''' their texts, so a test neither hangs on a MsgBox nor misses what it says.
''' </summary>
Public NotInheritable Class MsgBoxWatcher
    Implements IDisposable

    Private ReadOnly m_texts As New List(Of String)
    Private ReadOnly m_thread As Thread
    Private m_run As Boolean = True

    Public Sub New()
        m_thread = New Thread(AddressOf Watch) With {.IsBackground = True}
        m_thread.Start()
    End Sub

    Public ReadOnly Property Texts As List(Of String)
        Get
            SyncLock m_texts
                Return New List(Of String)(m_texts)
            End SyncLock
        End Get
    End Property

    Private Sub Watch()
        Dim seen As New HashSet(Of Form)
        Do While m_run
            Thread.Sleep(100)
            Try
                For Each box As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                    If Not seen.Add(box) Then Continue For
                    ' Mono's message box keeps its text in this field.
                    Dim text As Object = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(box)
                    SyncLock m_texts
                        m_texts.Add(If(CStr(text), box.Text))
                    End SyncLock
                    box.BeginInvoke(New MethodInvoker(AddressOf box.Close))
                Next
            Catch ex As Exception
                ' No display or a form closing meanwhile: look again.
            End Try
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_run = False
        m_thread.Join()
    End Sub
End Class
