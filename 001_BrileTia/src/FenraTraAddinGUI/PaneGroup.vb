' Describes one group of panes: four attributes for its id, initial position, host flag and
' height, and a list of Pane entries written as repeated Pane child elements. PaneDefinition holds
' a list of these, so the XML nests PaneDefinition, then PaneGroup, then Pane.
Imports BrileTia.FenraTraAddinGUI
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization 'XmlElementAttribute, XmlAttributeAttribute

Namespace FenraTraAddinGUI
    <ComVisible(False)>
    Public Class PaneGroup

#Region "Field Definitions"

        Private _id As String
        Private _initialPosition As String
        Private _isHost As Boolean
        Private _height As Double
        Private _PaneCollection As List(Of Pane)


#End Region


#Region "Property Definitions"
        <XmlAttribute>
        Public Property id() As String
            Get
                Return _id
            End Get
            Set(ByVal value As String)
                _id = value
            End Set
        End Property
        ''' <summary>
        ''' Kept as free text; no set of allowed positions is checked here.
        ''' </summary>
        <XmlAttribute>
        Public Property initialPosition() As String
            Get
                Return _initialPosition
            End Get
            Set(ByVal value As String)
                _initialPosition = value
            End Set
        End Property
        <XmlAttribute()>
        Public Property isHost() As Boolean
            Get
                Return _isHost
            End Get
            Set(ByVal value As Boolean)
                _isHost = value
            End Set
        End Property
        ''' <summary>
        ''' Parsed in the invariant XML number format, so 120.5 must be written with a dot; an
        ''' absent attribute leaves 0.
        ''' </summary>
        <XmlAttribute()>
        Public Property height() As Double
            Get
                Return _height
            End Get
            Set(ByVal value As Double)
                _height = value
            End Set
        End Property

        <XmlElement("Pane")>
        Public Property PaneCollection() As List(Of Pane)
            Get
                Return _PaneCollection
            End Get
            Set(ByVal value As List(Of Pane))
                _PaneCollection = value
            End Set
        End Property
#End Region

#Region "Constructor"
        ''' <summary>
        ''' Only the list needs creating; the other fields keep their defaults: Nothing, False and
        ''' 0.
        ''' </summary>
        Public Sub New()

            PaneCollection = New List(Of Pane)
        End Sub
#End Region

    End Class
End Namespace
