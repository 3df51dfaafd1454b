' Holds the process-wide state shared by the script engine modules. This covers the COM service
' objects, the current vault, user and session, the PDM operation context, and the name of the
' transaction XML file. MEvent and MHistory read their parameter lists from that file. The enums
' name load modes, post-load actions, operation contexts and Solid Edge document type codes.
Imports System.Runtime.InteropServices
Imports XPlmComConnector
Imports XPlmComService
Imports WelriVik
Imports PDMPConnector
Imports XPlmComDataTypes
Imports XPlmSolidEdgeConnector


Module MGlobal

#Region " Constants "

    ''' <summary>
    ''' These service references start as Nothing and must be assigned before MHistory or MLoad call
    ''' through them.
    ''' </summary>
    Public factory As CXPlmClassFactory
    Public xplmApp As CXPlmComApplication
    Public xplmGlobalService As CGlobalService
    Public pUtilities As CXPlmUtilities
    Public pdmpConnector As IPDMPConnector
    Public xplmSolidEdge As CSolidEdge
    Public errorMessage As String = Nothing
    Public g_sErrorMsg As String
    Public g_EdgeBarPageIdentifier As XPlmComDataTypes.IFieldCollection = Nothing

    Public Const PDMP_MSGBOX_TITLE As String = "SOLIDWORKS PDM - CAD connector"
    Public Const SolidEdgeProcessName As String = "Edge"

    <ComVisible(False)>
    Public Enum LoadPostAction
        None = 0
        Checkout = 1
    End Enum

#End Region

#Region " Members "

    <ComVisible(False)>
    Public Enum g_ContextIdentifierEnum
        noContext
        changeStateContext
        checkoutContext
        checkinContext
        undoCheckoutContext
        showHistoryContext
        getVersionContext
        showFileCardContext
        getFileDetailContext
        getVariableContext
        getLocalVersionContext
        browseFolderContext
        addFilesContext
        updateReferenceContext
        connectContext
        disconnectContext
        getVaultViewsContext
    End Enum

    <ComVisible(False)>
    Public Enum LoadMode
        ''' <summary>
        ''' SimpleLoad makes loadIntoSolidEdge open a model writable, while Reload makes it open the
        ''' model read-only.
        ''' </summary>
        SimpleLoad = 0
        Reload
    End Enum

    Friend Enum SolidEdgeDocumentTypeConstants
        ''' <summary>
        ''' Numbering starts at 1 so that each member equals the Solid Edge document type constant
        ''' named in its comment, up to 12 for PartViewerDocument.
        ''' </summary>
        PartDocument = 1 'igPartDocument (&H1)  Part document.
        DraftDocument 'igDraftDocument (&H2)  Draft document.
        AssemblyDocument 'igAssemblyDocument (&H3)  Assembly document.
        SheetMetalDocument 'igSheetMetalDocument (&H4)  Sheet metal document.
        UnknownDocument 'igUnknownDocument (&H5)  Unknown document. TriBall, GeomLink, etc.
        WeldmentDocument 'igWeldmentDocument (&H6)  Weldment part document.
        WeldmentAssemblyDocument 'igWeldmentAssemblyDocument (&H7)  Weldment assembly document.
        SyncPartDocument 'igSyncPartDocument (&H8)  Synchronous part document.
        SyncSheetMetalDocument 'igSyncSheetMetalDocument (&H9)  Synchronous sheet metal document.
        SyncAssemblyDocument 'igSyncAssemblyDocument (&HA) Synchronous assembly document.
        AssemblyViewerDocument 'igAssemblyViewerDocument (&HB)  Assembly viewer document.
        PartViewerDocument 'igPartViewerDocument (&HC)  Part viewer document.
    End Enum

    Public pdmpLoggingTagName As String = "PDMPSolidEdgeScriptengine"
    Public comLog As WelriVik.LogManager = Nothing
    Public g_internalReload As Boolean = False
    ''' <summary>
    ''' When True, loadIntoSolidEdge starts a stopwatch around its Open2 call.
    ''' </summary>
    Public doPerformanceMeasurement As Boolean = False
    Public LocalVaultDir As String = String.Empty
    Public CurrentVaultName As String = String.Empty
    Public CurrentUser As String = String.Empty
    Public CurrentUserFullName As String = String.Empty
    Public CurrentSessionName As String = String.Empty
    Public CurrentSessionNameWithFullName As String = String.Empty
    ''' <summary>
    ''' Starts at noContext. MHistory passes showHistoryContext and getVersionContext directly to
    ''' pdmpConnectorInvoke rather than storing them here.
    ''' </summary>
    Public g_ContextIdentifier As g_ContextIdentifierEnum = g_ContextIdentifierEnum.noContext
    ''' <summary>
    ''' A bare file name resolved by GetXmlParameterList. MEvent copies this value into its own
    ''' field when that module is first initialized, so reassigning it afterwards changes what
    ''' MHistory reads but not what HandleEvent reads.
    ''' </summary>
    Public transactionFile As String = "PDMPSolidEdgeTransaction.xml"

#End Region

#Region " Error Handler "
    Public errorHandlerType As Long = 0
    Public CheckoutAgain As Boolean = True
#End Region
End Module
