' Holds shared add-in state that is not marked up for XML: a map from a string key to a
' FenraTraAddinGUIModel, and a list of log text, both created empty by the constructor.
Imports System.Runtime.InteropServices

Namespace FenraTraAddinGUI
    <ComVisible(False)>
    Public Class FenraTraGlobalCommands

#Region "Field Definitions"
        Private _FenraTraGUIDescriptions As Dictionary(Of String, FenraTraAddinGUIModel)
        Private _LogMessages As List(Of String)

#End Region

#Region "Property Definitions"

        ''' <summary>
        ''' Dictionary keys use the default case-sensitive string comparison; Add throws on a
        ''' duplicate key, while the indexer replaces the earlier model.
        ''' </summary>
        Public Property FenraTraGUIDescriptions() As Dictionary(Of String, FenraTraAddinGUIModel)
            Get
                Return _FenraTraGUIDescriptions
            End Get
            Set(val As Dictionary(Of String, FenraTraAddinGUIModel))
                _FenraTraGUIDescriptions = val
            End Set
        End Property
        Public Property LogMessages() As List(Of String)
            Get
                Return _LogMessages
            End Get
            Set(val As List(Of String))
                _LogMessages = val
            End Set
        End Property
#End Region

#Region "Contructor"
        Public Sub New()
            FenraTraGUIDescriptions = New Dictionary(Of String, FenraTraAddinGUIModel)
            LogMessages = New List(Of String)
        End Sub
#End Region
    End Class
End Namespace
