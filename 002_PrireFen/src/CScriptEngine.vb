''' <summary>
''' Exposes a COM class that runs a method of a private CMainModule instance chosen by name at run
''' time, passing it an input and an output document. RunMacro wraps each parameter list in a new
''' CXPlmDocument whose ParameterList is set to it, while RunMacro2 passes the documents straight
''' through. The constructor sets up the shared application and logger through MUtilities, and
''' Destroy releases the application.
''' </summary>
<ComClass(CScriptEngine.ClassID, CScriptEngine.InterfaceID, CScriptEngine.EventID)>
Public Class CScriptEngine

    ''' <summary>
    ''' These three GUIDs feed the ComClass attribute and fix the COM identities of the class, its
    ''' interface and its events.
    ''' </summary>
    Public Const ClassID As String = "66810D94-A2C2-4054-9C5C-EA5E28F0674A"
    Public Const InterfaceID As String = "9CFC5CC3-39E5-46EB-94C1-8786C0BE562F"
    Public Const EventID As String = "DB86EF9B-E262-44A5-8583-E20A6F616FFD"

    Private m_MainModule As New CMainModule


    Public Sub RunMacro(ByVal methodName As String, ByRef pInput As XPlmComDataTypes.CParameterList, ByRef pOutput As XPlmComDataTypes.CParameterList)
        '' call main macro
        Try
            '' call main macro; its hooks take documents, so the lists travel as their parameter lists
            Dim docInput As New XPlmComDataTypes.CXPlmDocument With {.ParameterList = pInput}
            Dim docOutput As New XPlmComDataTypes.CXPlmDocument With {.ParameterList = pOutput}
            ' CallByName with vbMethod resolves methodName at run time, so a name with no matching
            ' public method, or one taking other arguments, raises an exception that reaches the
            ' caller.
            CallByName(m_MainModule, methodName, vbMethod, docInput, docOutput)

        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Sub RunMacro2(ByVal methodName As String, ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        '' call main macro
        Try
            '' call main macro
            CallByName(m_MainModule, methodName, vbMethod, pInput, pOutput)

        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Sub New()
        MyBase.New()
        MUtilities.initApplication()
    End Sub
    Public Sub Destroy()
        MUtilities.releaseApplication()
    End Sub
End Class
