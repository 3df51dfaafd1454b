Imports System.Runtime.InteropServices
Imports XPlmComDataTypes

''' <summary>
''' The commands of the script engine, called by name through RunMacro/RunMacro2.
''' </summary>
<ComVisible(False)>
Public Class CMainModule

    ''' <summary>
    ''' Starts the configured CAD system and waits until it is up. It takes no input, so it is
    ''' called with documents, parameter lists or Nothing alike.
    ''' </summary>
    Public Function startCAD(ByRef pInput As Object, ByRef pOutput As Object) As Boolean
        startCAD = False
        Try
            If initApplication() = False Then Exit Function
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 1)
            startCreoParametric()
            startCAD = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(1)
        End Try
    End Function

End Class
