Imports System.Runtime.InteropServices
Imports SolidEdgeFramework

''' <summary>
''' Plays the suite's Solid Edge add-in (024, ProgId CyleRel.FenraTraAddIn) for the engine's calls into it: its
''' automation object records what the engine hands to the edge bar's tree and property grid.
''' </summary>
<ProgId("CyleRel.FenraTraAddIn")>
Public Class RecordingAddIn
    Implements ISolidEdgeAddIn

    ''' <summary>One entry per call: "Tree|Grid", the page and the document handed over.</summary>
    Public Shared ReadOnly Calls As New List(Of Tuple(Of String, String, IXPlmDocument))

    Public Sub OnConnection(Application As Object, ConnectMode As SeConnectMode, AddInInstance As AddIn) Implements ISolidEdgeAddIn.OnConnection
        AddInInstance.Object = Me
    End Sub

    Public Sub OnConnectToEnvironment(EnvCatID As String, pEnvironmentDispatch As Object, bFirstTime As Boolean) Implements ISolidEdgeAddIn.OnConnectToEnvironment
    End Sub

    Public Sub OnDisconnection(DisconnectMode As SeDisconnectMode) Implements ISolidEdgeAddIn.OnDisconnection
    End Sub

    Public Sub SetDataTreeListView(document As Object, edgeBarPageIdentifier As String, pInput As IXPlmDocument)
        Calls.Add(Tuple.Create("Tree", edgeBarPageIdentifier, pInput))
    End Sub

    Public Sub SetDataPropertyGrid(document As Object, edgeBarPageIdentifier As String, pInput As IXPlmDocument)
        Calls.Add(Tuple.Create("Grid", edgeBarPageIdentifier, pInput))
    End Sub
End Class
