' Models the event section of the XML as one Events object holding an ApplictionInput and a
' UserControlOutput. Each of these is only a list of EventItem entries, written as repeated
' EventItem child elements. The two inner classes have the same shape and differ only in the
' element name under which Events places them. Every constructor creates its child objects, so
' after construction a caller can walk from Events to either EventCollection without null checks,
' unless a setter has stored Nothing.
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization 'XmlElementAttribute
Namespace FenraTraAddinGUI
    <ComVisible(False)>
    Public Class UserControlOutput

#Region "Field Definitions"

        Private _EventCollection As List(Of EventItem)

#End Region

#Region "Properties Definitions"

        ''' <summary>
        ''' There is no wrapper element: each EventItem sits directly under UserControlOutput.
        ''' </summary>
        <XmlElement("EventItem")>
        Public Property EventCollection() As List(Of EventItem)
            Get
                Return _EventCollection
            End Get
            Set(ByVal value As List(Of EventItem))
                _EventCollection = value
            End Set
        End Property

#End Region

#Region "Constructor"
        Public Sub New()
            EventCollection = New List(Of EventItem)
        End Sub
#End Region
    End Class
    <ComVisible(False)>
    Public Class ApplictionInput

#Region "Field Definitions"

        Private _EventCollection As List(Of EventItem)

#End Region

#Region "Properties Definitions"

        <XmlElement("EventItem")>
        Public Property EventCollection() As List(Of EventItem)
            Get
                Return _EventCollection
            End Get
            Set(ByVal value As List(Of EventItem))
                _EventCollection = value
            End Set
        End Property

#End Region

#Region "Constructor"
        Public Sub New()
            EventCollection = New List(Of EventItem)
        End Sub
#End Region
    End Class

    <ComVisible(False)>
    Public Class Events

#Region "Field Definitions"

        Private _ApplictionInput As ApplictionInput
        Private _UserControlOutput As UserControlOutput

#End Region

#Region "Properties Definitions"

        ''' <summary>
        ''' The element name matches the type name, so the XML spells ApplictionInput exactly as it
        ''' is spelled here.
        ''' </summary>
        <XmlElement("ApplictionInput")>
        Public Property ApplictionInput() As ApplictionInput
            Get
                Return _ApplictionInput
            End Get
            Set(ByVal value As ApplictionInput)
                _ApplictionInput = value
            End Set
        End Property

        <XmlElement("UserControlOutput")>
        Public Property UserControlOutput() As UserControlOutput
            Get
                Return _UserControlOutput
            End Get
            Set(ByVal value As UserControlOutput)
                _UserControlOutput = value
            End Set
        End Property

#End Region

#Region "Constructor"

        Public Sub New()
            ' Qualified with the namespace so the name refers to the type, not to the property of
            ' the same name declared in this class.
            ApplictionInput = New BrileTia.FenraTraAddinGUI.ApplictionInput
            UserControlOutput = New BrileTia.FenraTraAddinGUI.UserControlOutput

        End Sub

#End Region

    End Class
End Namespace
