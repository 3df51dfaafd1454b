''' <summary>
''' Values printed with every message through the log4net property xplm_context. No caller in the
''' suite sets any, so the property prints as nothing and a method end has no values to drop.
''' </summary>
Friend Class CXPlmLogContext : Implements IXPlmLogContext
    Friend Sub New(ByVal imLog As CXPlmLog)
    End Sub

    Public Sub RemoveValues(imLogCaller As String) Implements IXPlmLogContext.RemoveValues
    End Sub
End Class
