Imports XPlmComDataTypes

''' <summary>
''' COM registration takes the class, interface and event ids from the three constants below, so
''' they must stay fixed once clients have registered the engine.
''' </summary>
<ComClass(CScriptEngine.ClassID, CScriptEngine.InterfaceID, CScriptEngine.EventID)>
Public Class CScriptEngine

    Public Const ClassID As String = "5E0C7B2A-3F41-4C8E-9A6D-2B7E81C4D913"
    Public Const InterfaceID As String = "A7D2E4F1-6B38-4E05-8C9A-1F3B5D7E9024"
    Public Const EventID As String = "C3E5A7B9-1D2F-4A6C-8E0B-9F1D3B5C7A86"

    ''' <summary>
    ''' Every RunMacro and RunMacro2 call reaches this one CMainModule instance, created together
    ''' with the engine.
    ''' </summary>
    Private m_MainModule As New CMainModule

    Public Sub New()
        MyBase.New()
        ' The application is initialized at construction, before any macro can run; startCAD still
        ' calls initApplication itself and stops when it fails.
        initApplication()
    End Sub

    Public Sub Destroy()
        ' Releases what initApplication set up; callers call Destroy when they are done with the
        ' engine.
        releaseApplication()
    End Sub

    ''' <param name="methodName">name of the CMainModule method to call</param>
    Public Sub RunMacro(methodName As String, ByRef pInput As CParameterList, ByRef pOutput As CParameterList)
        Try
            ' Cleared first, so that with errorHandlerType 1 the text left in errorMessage belongs
            ' to this macro alone.
            errorMessage = Nothing
            ' CallByName finds the method by name at run time; an unknown name or a method with a
            ' different signature raises an exception, which the handler below reports.
            CallByName(m_MainModule, methodName, CallType.Method, pInput, pOutput)
        Catch ex As Exception
            errorhandler(ex)
        End Try
    End Sub

    ''' <param name="methodName">name of the CMainModule method to call</param>
    Public Sub RunMacro2(methodName As String, ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        Try
            errorMessage = Nothing
            ' Same late-bound call as RunMacro, with documents instead of parameter lists; a
            ' CMainModule method that takes ByRef Object parameters accepts both.
            CallByName(m_MainModule, methodName, CallType.Method, pInput, pOutput)
        Catch ex As Exception
            errorhandler(ex)
        End Try
    End Sub

End Class
