' Runs macros by name on a main-module object for COM callers, turns a failed result into an
' "ErrorMessage" field on the output parameter list, and closes the revision manager in a session
' context. The constructor hooks assembly resolution so dependent DLLs are found under the
' engine's own folder, then initializes the application. Destroy releases the application and
' unhooks the resolver. Both entry points clear the shared error state before each call, so any
' error text read afterwards was set during that call.
Imports System.IO
Imports System.Reflection
Imports PlmComConst
Imports XPlmComDataTypes
Imports XPlmSolidEdgeConnector
Imports XPlmComService

<ComClass(CScriptEngine.ClassID, CScriptEngine.InterfaceID, CScriptEngine.EventID)>
Public Class CScriptEngine

    Public Const ClassID As String = "82890384-FABB-43CD-8CF4-F300FC00A007"
    Public Const InterfaceID As String = "4F623D78-784B-459B-B6D9-D2952E6450FD"
    Public Const EventID As String = "4D15A0E2-52C3-4B42-85F8-994DA1165F62"

    ''' <summary>
    ''' Every CallByName dispatch targets this object, so its public methods are the macros that can
    ''' be run.
    ''' </summary>
    Private m_MainModule As New CMainModule

    Public Sub New()
        Try
            ' The resolver is registered before initApplication so that assemblies needed during
            ' initialization can already be found.
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf CurrentDomain_AssemblyResolve

            initApplication()
        Catch ex As Exception
            HandleCritical(ex)
        End Try
    End Sub

    Private Function CurrentDomain_AssemblyResolve(sender As Object, args As ResolveEventArgs) As Assembly
        Try
            Dim pAssembly As Assembly = Nothing

            Dim strArrayName As String() = args.Name.Split(New Char() {","c})
            Dim dllName = strArrayName(0)

            ' The search is recursive below the folder of the executing assembly; if several
            ' copies exist, the first file returned is used.
            Dim strArrayFiles As String() = Directory.GetFiles(Path.GetDirectoryName((Assembly.GetExecutingAssembly().Location)), $"{dllName}.dll", SearchOption.AllDirectories)
            If strArrayFiles IsNot Nothing AndAlso strArrayFiles.Length > 0 Then
                ' An assembly already loaded under the exact requested full name is returned as
                ' is, so it is not loaded a second time.
                If (Not IsAssemblyLoaded(args.Name, pAssembly)) Then
                    pAssembly = Assembly.Load(File.ReadAllBytes(strArrayFiles(0)))
                End If
            End If
            ' Stays Nothing when no matching file exists, which leaves the load failure to the
            ' runtime.
            Return pAssembly
        Catch ex As Exception
            HandleCritical(ex)
            Return Nothing
        End Try
    End Function

    Private Function IsAssemblyLoaded(fullName As String, ByRef pAssembly As Assembly) As Boolean
        Try
            pAssembly = Nothing

            Dim assemblies As Assembly() = AppDomain.CurrentDomain.GetAssemblies()
            For Each loadedAssembly As Assembly In assemblies
                ' Exact string comparison of full names, so a loaded assembly with a different
                ' version does not match.
                If loadedAssembly.FullName = fullName Then
                    pAssembly = loadedAssembly
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            HandleCritical(ex)
            pAssembly = Nothing
            Return False
        End Try
    End Function

    Public Sub Destroy()
        releaseApplication()
        RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf CurrentDomain_AssemblyResolve
    End Sub

    ''' <param name="methodName">name of the Method to be used
    ''' </param>
    Public Sub RunMacro(methodName As String, ByRef pInput As CParameterList, ByRef pOutput As IParameterList)
        Try
            errorMessage = Nothing
            errorHandlerType = eErrorHandler.UNHANDLED_ERROR

            ' The method is late-bound by name and must accept these two arguments; an unknown
            ' name throws and ends in the Catch block.
            Dim result As Object = CallByName(m_MainModule, methodName, CallType.Method, pInput, pOutput)

            handleErrorMessages(result, pOutput, methodName)

            ' Reached only when the call returns normally; after an exception the revision manager
            ' is not quit.
            If g_ContextIdentifier = PDM_CONTEXT.PDM_SESSION Then
                CType(xplmSolidEdge, ISolidEdge).QuitRevManager()
            End If
        Catch ex As Exception
            errorhandler(ex)
            addErrorMessageField(pOutput, "Exception in RunMacro of function " & methodName & ": " & ex.ToString())
        End Try
    End Sub

    ''' <param name="methodName">name of the Method to be used
    ''' </param>
    Public Sub RunMacro2(methodName As String, ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        Try
            errorMessage = Nothing
            errorHandlerType = eErrorHandler.UNHANDLED_ERROR

            Dim result As Object = CallByName(m_MainModule, methodName, CallType.Method, pInput, pOutput)

            ' The parameter list lives inside the document, so both must exist before an error
            ' field can be written.
            If pOutput IsNot Nothing AndAlso pOutput.ParameterList IsNot Nothing Then
                handleErrorMessages(result, pOutput.ParameterList, methodName)
            End If

            If g_ContextIdentifier = PDM_CONTEXT.PDM_SESSION Then
                CType(xplmSolidEdge, ISolidEdge).QuitRevManager()
            End If
        Catch ex As Exception
            errorhandler(ex)
            If pOutput IsNot Nothing AndAlso pOutput.ParameterList IsNot Nothing Then
                addErrorMessageField(pOutput.ParameterList, "Exception in RunMacro of function " & methodName & ": " & ex.ToString())
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Nothing, a string that GetBoolFromStringVal reads as false, or Boolean False means failure;
    ''' any other type, such as an Integer 0, counts as success.
    ''' </summary>
    Private Function isFailure(result As Object) As Boolean
        If result Is Nothing Then Return True

        If TypeOf result Is String AndAlso Not GetBoolFromStringVal(result.ToString()) Then
            Return True
        End If

        If TypeOf result Is Boolean AndAlso Not System.Convert.ToBoolean(result) Then
            Return True
        End If

        Return False
    End Function

    Private Sub addErrorMessageField(ByRef pOutput As IParameterList, msg As String)
        Dim pOutputField As IField = New CField()
        pOutputField.Name = "ErrorMessage"
        pOutputField.Value = msg
        ' The field is appended, so an existing field with the same name is not replaced.
        pOutput.FieldCollection.Add(pOutputField)
    End Sub

    Private Sub handleErrorMessages(result As Object, pOutput As IParameterList, methodName As String)
        If isFailure(result) Then
            Dim pField As IField = pOutput.FieldCollection.getItemByName("ErrorMessage")
            ' A non-empty ErrorMessage the macro already wrote is kept; otherwise the shared
            ' errorMessage is used, and the generic text only when that is empty too.
            If pField Is Nothing OrElse String.IsNullOrEmpty(pField.StringValue) Then
                If String.IsNullOrEmpty(errorMessage) Then
                    addErrorMessageField(pOutput, "Result of function " & methodName & " is false.")
                Else
                    addErrorMessageField(pOutput, errorMessage)
                End If
            End If
        End If
    End Sub

End Class
