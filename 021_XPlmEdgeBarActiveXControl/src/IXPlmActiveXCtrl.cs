/*
 * Declares the COM contract for an edge bar ActiveX control, and a separate dispatch-only
 * interface for its outgoing events. The first interface pairs setters and getters for tree list
 * view data and definitions, property grid definitions and the generic PLM connector. It also
 * exposes three notification events whose delegate types are declared on FenraTraActiveXCtrl.
 */
using System;
using System.Runtime.InteropServices;
using com.fenratra.BelteDor.TreeListView;

namespace XPlmEdgeBarActiveXControl
{
    /// <summary>
    /// The fixed Guid gives COM clients a stable interface identifier, and changing it breaks
    /// clients already bound to it.
    /// </summary>
    [Guid("81C1E681-0E24-4D26-A9FB-552EDF151A49")]
    public interface IXPlmActiveXCtrl
    {
        string ActiveXCtrlIdentifier { get; set; }
        string AddinIdentifier { get; set; }
        string ScriptEngine { get; set; }

        void SetDataTreeListView(XPlmComDataTypes.IXPlmDocument pInput);
        void SetDataPropertyGrid(XPlmComDataTypes.IXPlmDocument pInput);
        void SetDefinitionPropertyGrid(XPlmComDataTypes.ITable propDefTable);
        void SetDefinitionTreeListView(XPlmComDataTypes.IParameterList pDefTreeListView);
        void SetSelection(XPlmComDataTypes.IFieldCollectionTable SelectedItems);
        void SetCustomObject(object customObject);
        void SetGenericPLMConnector(XPlmComConnector.IXPlmGenericPlmInterface iInterface);
        XPlmComDataTypes.ITable GetDefinitionPropertyGrid();
        XPlmComDataTypes.IParameterList GetDefinitionTreeListView();
        FenraTraUITreeListView GetTreeListView();
        XPlmComDataTypes.IXPlmDocument GetSelectedDocuments(string objectIdentifier);
        XPlmComConnector.IXPlmGenericPlmInterface GetGenericPLMConnector();
        XPlmComDataTypes.IXPlmDocument GetDataTreeListView();
        void SetCustomObject_Docking(string paneHeaderName, object customObject);
        void SetWelriVik(XPlmComDataTypes.IFieldCollection comLogParameter);
        void RefreshContent();
        void InitializeActivXControl(string addinXMLFile, string xmlStringUserControls);

        // events
        event FenraTraActiveXCtrl.SelectionChanged_StructureName_EventHandler SelectionChanged_StructureName_Notify;
        event FenraTraActiveXCtrl.SelectionChanged_Document_EventHandler SelectionChanged_Document_Notify;
        event FenraTraActiveXCtrl.MenuCall_Document_EventHandler MenuCall_Document_Notify;
    }

    /// <summary>
    /// InterfaceIsIDispatch makes this a late-bound dispatch interface, so clients reach its
    /// members by DispId rather than by vtable order.
    /// </summary>
    [Guid("16E75D88-1379-4AA1-8003-37AA2720F31D"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IXPlmActiveXCtrlEvents
    {
        /// <summary>
        /// DispId 1 is the number clients use to invoke Click, so renumbering it breaks existing
        /// event sinks.
        /// </summary>
        [DispId(1)]
        void Click();
    }
}
