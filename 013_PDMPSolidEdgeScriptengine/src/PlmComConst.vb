' The suite's PLM constants that the script engine names (the constants library is not in the repository).
Namespace Global.PlmComConst

    ''' <summary>
    ''' The session the engine runs a macro in. RunMacro quits the Revision Manager after a macro
    ''' when the engine's context (MGlobal.g_ContextIdentifier) equals PDM_SESSION; the context is
    ''' noContext (0) outside a vault call.
    ''' </summary>
    Public Enum PDM_CONTEXT
        PDM_SESSION = 0
    End Enum

    ''' <summary>
    ''' How messageboxhandler reports an error (MGlobal.errorHandlerType): 0 shows a message box,
    ''' 1 keeps the text in errorMessage, which RunMacro hands back as the field ErrorMessage.
    ''' </summary>
    Public Enum eErrorHandler
        UNHANDLED_ERROR = 1
    End Enum

End Namespace
