' Holds one named integer entry with its EdgeBar items, shaped for XmlSerializer: name and value
' are written as attributes of the element, and each EdgeBar item as a repeated child element.
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization 'XmlElementAttribute, XmlAttributeAttribute


Namespace FenraTraAddinGUI
    <ComVisible(False)>
    Public Class DType

#Region "Field Definitions"

        Private _name As String
        Private _value As Integer
        Private _EdgeBars As List(Of EdgeBar)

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

        <XmlAttribute>
        Public Property value() As Integer
            Get
                Return _value
            End Get
            Set(ByVal val As Integer)
                _value = val
            End Set
        End Property


        ''' <summary>
        ''' With XmlElement on a list there is no wrapper element, so each item becomes a sibling
        ''' EdgeBar element, in list order.
        ''' </summary>
        <XmlElement("EdgeBar")>
        Public Property EdgeBars() As List(Of EdgeBar)
            Get
                Return _EdgeBars
            End Get
            Set(ByVal value As List(Of EdgeBar))
                _EdgeBars = value
            End Set
        End Property

#End Region

#Region "Constructor"
        ''' <summary>
        ''' The list is created here so it already exists, possibly empty, before any EdgeBar
        ''' element is read.
        ''' </summary>
        Public Sub New()
            EdgeBars = New List(Of EdgeBar)
        End Sub
#End Region

    End Class
End Namespace
