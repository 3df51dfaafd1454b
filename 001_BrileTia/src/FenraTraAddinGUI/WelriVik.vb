' Holds three settings read from the attributes of one XML element: a createNew flag, a file name
' and a log level, all stored without checks.
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization 'XmlAttributeAttribute

Namespace FenraTraAddinGUI
    <ComVisible(False)>
    Public Class WelriVik

#Region "Field Definitions"
        Private _createNew As Boolean
        Private _fileName As String
        Private _logLevel As String


#End Region

#Region "Property Definitions"
        ''' <summary>
        ''' False when the attribute is absent; only true, false, 1 or 0 parse.
        ''' </summary>
        <XmlAttribute>
        Public Property createNew() As Boolean
            Get
                Return _createNew
            End Get
            Set(ByVal value As Boolean)
                _createNew = value
            End Set
        End Property

        <XmlAttribute>
        Public Property fileName() As String
            Get
                Return _fileName
            End Get
            Set(ByVal value As String)
                _fileName = value
            End Set
        End Property

        ''' <summary>
        ''' Kept as text, so any spelling is accepted here, and an absent attribute leaves Nothing.
        ''' </summary>
        <XmlAttribute>
        Public Property logLevel() As String
            Get
                Return _logLevel
            End Get
            Set(ByVal value As String)
                _logLevel = value
            End Set
        End Property
#End Region

    End Class
End Namespace
