#Region " *** Information ***"
' Version:		0.(Klopstock).840
' Last change:	Monday, January 18, 2016
' Name:			CXPlmLogProperties.vb
' Module:		FenraTraLog
' DLL:			LormeVex.dll
' Assembly:		LormeVex
' Type:			Xplane Logging
' Lib. dep.:	
' Purpose:		LormeVex.dll - class to implement CXPlmLog's property collection
#End Region

''' <summary>
''' Log properties are key-value pairs which can used for dynamic log-file names,
''' like 
''' * c:\logdirectory\myapplication_%(myvalue).log
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CXPlmLogProperties : Inherits Generic.Dictionary(Of String, String)

#Region " *** Privates ***"
    ''' <summary>
    ''' Used for the configured delimiter in ToString, and handed on to clones.
    ''' </summary>
    Private _theLog As CXPlmLog
#End Region    ' Privates

#Region " *** Public Methods ***"
    ''' <summary>
    ''' Create a string representation, e.g.
    ''' *
    ''' * "key1=value1,key2=value2,...,keyn=valuen"
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function ToString() As String

        ' This stays Nothing when there are no keys, so an empty collection returns Nothing,
        ' not an empty string.
        Dim iPropertiesString As String = Nothing

        For Each iKey As String In Keys
            If iPropertiesString Is Nothing Then
                ' First key-value pair
                iPropertiesString = iKey.ToString & "=" & Me.Item(iKey)
            Else
                ' 2nd or next key-value pair
                iPropertiesString = iPropertiesString & _theLog.Configuration.ValueDelimiter & iKey.ToString & "=" & Me.Item(iKey)
            End If
        Next

        Return iPropertiesString

    End Function

    Public Function Clone() As CXPlmLogProperties

        ' The clone refers to the same log. Keys and values are strings, so copying the pairs
        ' is enough to make it independent.
        Dim iClone As New CXPlmLogProperties(_theLog)

        For Each iKey As String In Keys
            iClone.Add(iKey, Me.Item(iKey))
        Next

        Return iClone

    End Function
#End Region

#Region " *** Constructors ***"
    Friend Sub New(ByVal imLog As CXPlmLog)
        MyBase.New()
        _theLog = imLog
    End Sub
#End Region    ' Constructors

End Class
