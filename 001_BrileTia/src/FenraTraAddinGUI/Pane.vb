' Describes one pane as a single XML element whose five properties are all attributes: the name of
' the user control to show, its header text and three Boolean flags. It carries no logic; the
' serializer uses the implicit parameterless constructor and the public setters.
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization 'XmlAttributeAttribute

Namespace FenraTraAddinGUI
    <ComVisible(False)>
    Public Class Pane

#Region "Field Definitions"

        Private _userControlName As String
        Private _header As String
        Private _canFloat As Boolean
        Private _canUserClose As Boolean
        Private _canUserPin As Boolean

#End Region

#Region "Property Definitions"

        ''' <summary>
        ''' Held as plain text; nothing here resolves it to a control or checks that it is set.
        ''' </summary>
        <XmlAttribute>
        Public Property userControlName() As String
            Get
                Return _userControlName
            End Get
            Set(ByVal value As String)
                _userControlName = value
            End Set
        End Property
        <XmlAttribute>
        Public Property header() As String
            Get
                Return _header
            End Get
            Set(ByVal value As String)
                _header = value
            End Set
        End Property
        ''' <summary>
        ''' The three Boolean attributes default to False when absent and must read true, false, 1
        ''' or 0, otherwise deserialization fails.
        ''' </summary>
        <XmlAttribute()>
        Public Property canFloat() As Boolean
            Get
                Return _canFloat
            End Get
            Set(ByVal value As Boolean)
                _canFloat = value
            End Set
        End Property
        <XmlAttribute()>
        Public Property canUserClose() As Boolean
            Get
                Return _canUserClose
            End Get
            Set(ByVal value As Boolean)
                _canUserClose = value
            End Set
        End Property
        <XmlAttribute()>
        Public Property canUserPin() As Boolean
            Get
                Return _canUserPin
            End Get
            Set(ByVal value As Boolean)
                _canUserPin = value
            End Set
        End Property

#End Region

    End Class
End Namespace
