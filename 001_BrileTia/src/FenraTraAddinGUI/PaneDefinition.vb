' Top of the pane layout: one attribute naming a custom object pane group, and a list of PaneGroup
' entries, each written as a repeated PaneGroup child element without a wrapper.
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization 'XmlElementAttribute, XmlAttributeAttribute
Namespace FenraTraAddinGUI
    <ComVisible(False)>
    Public Class PaneDefinition
        Private _customObjectPaneGroup As String
        Private _PaneGroupCollection As List(Of PaneGroup)

        <XmlAttribute>
        Public Property customObjectPaneGroup() As String
            Get
                Return _customObjectPaneGroup
            End Get
            Set(ByVal value As String)
                _customObjectPaneGroup = value
            End Set
        End Property

        <XmlElement("PaneGroup")>
        Public Property PaneGroupCollection() As List(Of PaneGroup)
            Get
                Return _PaneGroupCollection
            End Get
            Set(ByVal value As List(Of PaneGroup))
                _PaneGroupCollection = value
            End Set
        End Property

#Region "Constructor"
        ''' <summary>
        ''' The list is created here so it exists, possibly empty, before the serializer adds any
        ''' PaneGroup elements it reads.
        ''' </summary>
        Public Sub New()
            PaneGroupCollection = New List(Of PaneGroup)
        End Sub
#End Region

    End Class
End Namespace
