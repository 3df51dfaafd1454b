' Describes one event binding as a flat XML element: every property is a string, Boolean or
' Integer written as an attribute, and the class holds no logic or checks of its own. The
' serializer fills it through the public setters and the implicit parameterless constructor, so a
' missing attribute leaves the type default: Nothing for the strings, False for enabled and 0 for
' buttonID.
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization 'XmlAttributeAttribute

Namespace FenraTraAddinGUI
    <ComVisible(False)>
    Public Class EventItem

#Region "Field Definitions"

        Private _name As String
        Private _enabled As Boolean
        Private _abbonent As String
        Private _buttonID As Integer
        Private _pageIdentifier As String
        Private _destinationUserControl As String
        Private _methodname As String
        Private _sciptengine As String

#End Region

#Region "Properties Definitions"

        <XmlAttribute>
        Public Property name() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
            End Set
        End Property

        ''' <summary>
        ''' XmlSerializer reads this from the attribute text and accepts true, false, 1 or 0; any
        ''' other text makes deserialization fail.
        ''' </summary>
        <XmlAttribute>
        Public Property enabled() As Boolean
            Get
                Return _enabled
            End Get
            Set(ByVal value As Boolean)
                _enabled = value
            End Set
        End Property


        <XmlAttribute>
        Public Property abbonent() As String
            Get
                Return _abbonent
            End Get
            Set(ByVal value As String)
                _abbonent = value
            End Set
        End Property

        ''' <summary>
        ''' Parsed as an integer, so a non-numeric attribute fails the whole read, and an absent
        ''' attribute cannot be told apart from an explicit 0.
        ''' </summary>
        <XmlAttribute>
        Public Property buttonID() As Integer
            Get
                Return _buttonID
            End Get
            Set(ByVal value As Integer)
                _buttonID = value
            End Set
        End Property

        <XmlAttribute>
        Public Property pageIdentifier() As String
            Get
                Return _pageIdentifier
            End Get
            Set(ByVal value As String)
                _pageIdentifier = value
            End Set
        End Property

        <XmlAttribute>
        Public Property destinationUserControl() As String
            Get
                Return _destinationUserControl
            End Get
            Set(ByVal value As String)
                _destinationUserControl = value
            End Set
        End Property
        ''' <summary>
        ''' Stored as given; nothing here checks that the named method exists or that sciptengine is
        ''' set alongside it.
        ''' </summary>
        <XmlAttribute>
        Public Property methodname() As String
            Get
                Return _methodname
            End Get
            Set(ByVal value As String)
                _methodname = value
            End Set
        End Property

        <XmlAttribute>
        Public Property sciptengine() As String
            Get
                Return _sciptengine
            End Get
            Set(ByVal value As String)
                _sciptengine = value
            End Set
        End Property

#End Region

    End Class
End Namespace
