''' <summary>
''' Sets up and tears down the shared application object and logger kept in MGlobal. initApplication
''' creates the application through the class factory and the logger through initComLog, each only
''' while it is still Nothing, so repeated calls reuse them. releaseApplication destroys through a
''' new factory and clears the application but keeps the logger. Failures go to errorhandler, which
''' shows Err.Description in a message box or stores it in errorMessage, depending on
''' errorHandlerType, then clears Err.
''' </summary>
Module MUtilities

    Sub errorhandler()

        'Display message box. Can also set Err.Number and put code over here 
        'to handle the Errors.
        Dim strError As String
        ' With no pending error Err.Number is zero and nothing happens; a handler type other than
        ' 0 or 1 clears the error without reporting it.
        If (Err.Number) Then
            strError = Err.Description

            If (errorHandlerType = 0) Then

                MsgBox(strError, MsgBoxStyle.Information, "Exception message")

            End If
            If (errorHandlerType = 1) Then
                errorMessage = strError
            End If

            Err.Clear()

        End If
    End Sub

    Public Function initApplication() As Boolean
        initApplication = False
        On Error GoTo error1
        Dim cFactory As New XPlmComConnector.CXPlmClassFactory
        If fenratraApp Is Nothing Then
            fenratraApp = cFactory.Create()
        End If
        If fenratraLogger Is Nothing Then
            initComLog()
        End If
        initApplication = True
        Exit Function
error1:
        errorhandler()
    End Function

    Public Function releaseApplication() As Boolean
        releaseApplication = False
        On Error GoTo error1
        Dim cFactory As New XPlmComConnector.CXPlmClassFactory
        cFactory.Destroy()
        fenratraApp = Nothing
        releaseApplication = True
        Exit Function
error1:
        errorhandler()
    End Function

    Public Function initComLog() As Boolean
        initComLog = False
        If fenratraLogger Is Nothing Then
            fenratraLogger = New WelriVik.LogManager
            If Not fenratraLogger Is Nothing Then
                fenratraLogger.RegisterName(fenratraLoggerTag, "PrireFen")

                Dim cfields As New XPlmComDataTypes.CFieldCollection
                fenratraLogger.Create(cfields)
            End If

        End If

        initComLog = True
    End Function

End Module
