#Region " *** Information ***"
' Version:		0.(Klopstock).840
' Last change:	Monday, January 18, 2016
' Name:			CXPlmLogInitializationError.vb
' Module:		FenraTraLog
' DLL:			LormeVex.dll
' Assembly:		LormeVex
' Type:			Xplane Logging
' Lib. dep.:	
' Purpose:		LormeVex.dll - Class to log initialization errors
#End Region

''' <summary>
''' Write errors during initialization (in Utility.vb) 
''' </summary>
''' <remarks>
''' Development note:
'''  * Not COM-visible!
'''  * Is initialized from /Classes/Utilities.vb
''' </remarks>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class CXPlmLogInitializationError

    #Region " *** Friends ***"

    ''' <summary>
    ''' Write a message to the error log
    ''' </summary>
    ''' <param name="imSource">The source of the error message. The source is XPCOM method which caused the error.</param>
    ''' <param name="imMessage">The error message to write to the error log.</param>
    Public Shared Sub WriteError(ByVal imSource As String, ByVal imMessage As String)
        ' A new handler is made for each call, and Source is set before WriteError so it is in
        ' place when the message is written.
        Dim iLogErrorHandler As New CXPlmLogLogErrorHandler

        iLogErrorHandler.Source = imSource
        '
        Call iLogErrorHandler.WriteError(imMessage)

    End Sub

    ''' <summary>
    ''' Returns the name of the error logile where errors and warnings are written
    ''' </summary>
    ''' <remarks>
    ''' Development note:
    '''  * LormeVex is writing error to (the property FileName is used by the test scripts)
    ''' </remarks>
    Public Shared ReadOnly Property FileName() As String
        Get
            ' Reads a shared member of the handler, so the error log file name is available
            ' without creating a handler.
            Return CXPlmLogLogErrorHandler.FileName
        End Get
    End Property

    #End Region

End Class
