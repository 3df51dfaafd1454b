// Stand-in for the Solid Edge CAD system's interop (SolidEdgeFramework), not the real product:
// the constants, the add-in interface and the event interfaces that the add-in implements,
// and the interfaces of the AddIn object that the add-in casts to.
using System;
using System.Runtime.InteropServices;

namespace SolidEdgeFramework
{
    public enum DocumentTypeConstants
    {
        igUnknownDocument = 0,
        igPartDocument = 1,
        igDraftDocument = 2,
        igAssemblyDocument = 3,
        igSheetMetalDocument = 4
    }

    public enum SeConnectMode
    {
        seConnectAtStartup = 0,
        seConnectByUser = 1,
        seConnectExternally = 2
    }

    public enum SeDisconnectMode
    {
        seDisconnectAtShutdown = 0,
        seDisconnectByUser = 1,
        seDisconnectExternally = 2
    }

    public enum SeImageQualityType
    {
        seImageQualityLow = 0,
        seImageQualityMedium = 1,
        seImageQualityHigh = 2
    }

    public enum ShortCutMenuContextConstants
    {
        seShortCutForView = 0,
        seShortCutForFeaturePathFinder = 1,
        seShortCutForFeaturePathFinderDocument = 2,
        seShortCutForGraphicLocate = 3
    }

    /// <summary>Kind of the object an event names (same values as 008's SolidEdge.Framework.Interop.ObjectType).</summary>
    public enum ObjectType
    {
        igReference = -768828720,
        igOccurrence = 1610764741
    }

    /// <summary>Implemented by an add-in; Solid Edge calls it when it loads and unloads the add-in.</summary>
    [Guid("0bfb9287-8406-493a-b4e4-ee7f202361db")]
    public interface ISolidEdgeAddIn
    {
        void OnConnection(object Application, SeConnectMode ConnectMode, AddIn AddInInstance);
        void OnConnectToEnvironment(string EnvCatID, object pEnvironmentDispatch, bool bFirstTime);
        void OnDisconnection(SeDisconnectMode DisconnectMode);
    }

    /// <summary>Events of the Application.</summary>
    [Guid("3f9d5018-6510-4e23-b950-5fec74510e2c")]
    public interface ISEApplicationEvents
    {
        void AfterActiveDocumentChange(object theDocument);
        void AfterCommandRun(int theCommandID);
        void AfterDocumentOpen(object theDocument);
        void AfterDocumentPrint(object theDocument, int hDC, ref double ModelToDC, ref int Rect);
        void AfterDocumentSave(object theDocument);
        void AfterEnvironmentActivate(object theEnvironment);
        void AfterNewDocumentOpen(object theDocument);
        void AfterNewWindow(object theWindow);
        void AfterWindowActivate(object theWindow);
        void BeforeCommandRun(int theCommandID);
        void BeforeDocumentClose(object theDocument);
        void BeforeDocumentPrint(object theDocument, int hDC, ref double ModelToDC, ref int Rect);
        void BeforeDocumentSave(object theDocument);
        void BeforeEnvironmentDeactivate(object theEnvironment);
        void BeforeQuit();
        void BeforeWindowDeactivate(object theWindow);
    }

    /// <summary>File dialog events of the Application: a sink that throws NotImplementedException lets Solid Edge show its own dialog.</summary>
    [Guid("7eb36cc0-c51d-4d03-9625-17ed3ed33625")]
    public interface ISEFileUIEvents
    {
        void OnCreateInPlacePartUI(out string Filename, out string AppendToTitle, out string Template);
        void OnFileNewUI(out string Filename, out string AppendToTitle);
        void OnFileOpenUI(out string Filename, out string AppendToTitle);
        void OnFileSaveAsImageUI(out string Filename, out string AppendToTitle, ref int Width, ref int Height, ref SeImageQualityType ImageQuality);
        void OnFileSaveAsUI(out string Filename, out string AppendToTitle);
        void OnPlacePartUI(out string Filename, out string AppendToTitle);
    }

    /// <summary>Shortcut (context) menu event of the Application.</summary>
    [Guid("1d47e494-ac3b-4407-bdf4-0d8c9b0aa16e")]
    public interface ISEShortCutMenuEvents
    {
        void BuildMenu(string EnvCatID, ShortCutMenuContextConstants Context, object pGraphicDispatch, out Array MenuStrings, out Array CommandIDs);
    }

    /// <summary>Events of a document (SolidEdgeDocument.DocumentEvents).</summary>
    [Guid("023dbda8-b337-4aa3-b76c-1c37d442e0c4")]
    public interface ISEDocumentEvents
    {
        void BeforeClose();
        void BeforeSave();
        void AfterSave();
        void SelectSetChanged(object SelectSet);
    }

    /// <summary>Edge bar events of the AddIn object.</summary>
    [Guid("361dbba7-a53d-4742-852a-bcbc3d28fa0e")]
    public interface ISEAddInEdgeBarEventsEx
    {
        void AddPage(object theDocument);
        void RemovePage(object theDocument);
        void IsPageDisplayable(object theDocument, string EnvironmentCatID, out bool vbIsPageDisplayable);
    }

    /// <summary>Command event of the AddIn object: a command of the add-in was run (CommandID as the add-in gave it to AddCommand).</summary>
    [Guid("1f803bdc-9972-4ab6-9f4f-09e323e173c8")]
    public interface ISEAddInEvents
    {
        void OnCommand(int CommandID);
    }

    /// <summary>The AddIn object as the add-in sees it.</summary>
    public interface ISEAddInEx
    {
        string Description { get; set; }
    }

    public interface ISEAddInEx2 : ISEAddInEx
    {
        int GuiVersion { get; set; }

        /// <summary>Adds a command of the add-in to an environment; returns the application's command id.</summary>
        int AddCommand(string EnvCatID, string CmdName, int CommandID);
    }

    /// <summary>Edge bar pages of the add-in; AddPageEx returns the page's window handle.</summary>
    public interface ISolidEdgeBarEx
    {
        int AddPageEx(object theDocument, string ResourceFilename, int nBitmapID, string Tooltip, int Options);
        void RemovePage(object theDocument, int hWnd, int Options);
    }

    public interface ISolidEdgeBarEx2
    {
        int AddPageEx2(object theDocument, string ResourceFilename, int Index, int nBitmapID, string Tooltip, string Title, string Caption, int Options, object Reserved1, object Reserved2, object Reserved3);
    }
}
