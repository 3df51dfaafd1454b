#Region " *** Information ***"
' Version:		0.(Klopstock).1004
' Last change:	Friday, November 17, 2017
' Name:			ExcFenraTraLogException.vb
' Module:		FenraTraLog
' DLL:			LormeVex.dll
' Assembly:		LormeVex
' Type:			Xplane Logging
' Lib. dep.:	
' Purpose:		LormeVex.dll - Exception classes
#End Region

Friend Class ExcFenraTraLogException : Inherits Exception
    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Public Sub New(ByVal message As String)
        ' Chains to the two-argument constructor with no inner exception.
        Me.New(message, Nothing)
    End Sub

End Class
