using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Xml;
using com.fenratra.BelteDor;
using com.fenratra.BelteDor.TreeListView;
using XPlmComConnector;
using XPlmComDataTypes;

namespace XPlmEdgeBarActiveXControl
{
    /// <summary>
    /// The control of an edge bar page of the Solid Edge add-in: it holds the tree list view (com.fenratra.BelteDor) that the
    /// page's user controls describe, takes the data the script engines set through the add-in's dispatcher,
    /// and tells the add-in when the user selects in the tree.
    /// </summary>
    [ComVisible(true)]
    [Guid("9B3E2F61-6C1D-4E7A-8F0B-2D54A7C3E915")]
    [ProgId("FenraTraEdgeBarActiveXControl.FenraTraActiveXCtrl")]
    [ComSourceInterfaces(typeof(IXPlmActiveXCtrlEvents))]
    public class FenraTraActiveXCtrl : System.Windows.Forms.UserControl, IXPlmActiveXCtrl
    {
        public delegate void SelectionChanged_StructureName_EventHandler(object sender, ITable e);
        public delegate void SelectionChanged_Document_EventHandler(object sender, IXPlmDocument e);
        public delegate void MenuCall_Document_EventHandler(object sender, IXPlmDocument e);

        public event SelectionChanged_StructureName_EventHandler SelectionChanged_StructureName_Notify;
        public event SelectionChanged_Document_EventHandler SelectionChanged_Document_Notify;
        public event MenuCall_Document_EventHandler MenuCall_Document_Notify;

        private readonly IXPlmUtilities _utils = new CXPlmUtilitiesClass();
        private IParameterList _treeDefinition;
        private ITable _propertyGridDefinition;
        private IXPlmDocument _treeData;
        private IXPlmDocument _propertyGridData;
        private IFieldCollectionTable _selection;
        private IXPlmGenericPlmInterface _genericPlmInterface;
        private IFieldCollection _logParameter;
        // The tree list view (a WPF control) is held as object, so that this class loads where WPF does not run.
        private object _treeListView;
        private readonly Dictionary<string, object> _customObjects = new Dictionary<string, object>();

        public string ActiveXCtrlIdentifier { get; set; }
        public string AddinIdentifier { get; set; }
        public string ScriptEngine { get; set; }

        /// <summary>The enabled user controls of the page (name → transaction), as InitializeActivXControl read them.</summary>
        public Dictionary<string, string> UserControls { get; } = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// Reads the page's user controls from its serialised EdgeBar definition and, for the tree list view,
        /// its definition (the user control's transaction in the add-in file); then creates the tree.
        /// </summary>
        public void InitializeActivXControl(string addinXMLFile, string xmlStringUserControls)
        {
            UserControls.Clear();
            var doc = new XmlDocument();
            doc.LoadXml(xmlStringUserControls);
            foreach (XmlElement userControl in doc.GetElementsByTagName("UserControl"))
            {
                if (!string.Equals(userControl.GetAttribute("enabled"), "true", StringComparison.OrdinalIgnoreCase)) continue;
                UserControls[userControl.GetAttribute("name")] = userControl.GetAttribute("transaction");
            }
            if (UserControls.TryGetValue("TreeListView", out string transaction) && !string.IsNullOrWhiteSpace(transaction))
                _treeDefinition = _utils.GetXmlParameterList(addinXMLFile, transaction, null);
            if (UserControls.ContainsKey("TreeListView"))
            {
                try
                {
                    CreateTreeListView();
                }
                catch (Exception ex)
                {
                    // WPF does not run here: the page keeps its data without the tree
                    System.Diagnostics.Trace.WriteLine("FenraTraActiveXCtrl " + ActiveXCtrlIdentifier + ": no tree list view: " + ex.Message);
                    _treeListView = null;
                }
            }
        }

        private void CreateTreeListView()
        {
            var tree = new FenraTraUITreeListView(false);
            tree.ActiveXSelectionChanged += TreeListView_ActiveXSelectionChanged;
            tree.ActiveXSelectionChanged2 += TreeListView_ActiveXSelectionChanged2;
            tree.ActiveXMenuCallNotify += TreeListView_ActiveXMenuCallNotify;
            var host = new System.Windows.Forms.Integration.ElementHost { Dock = System.Windows.Forms.DockStyle.Fill, Child = tree };
            Controls.Add(host);
            _treeListView = tree;
        }

        private void FillTreeListView()
        {
            var tree = (FenraTraUITreeListView)_treeListView;
            var core = new Core();
            core.SetProperties(_treeDefinition);
            if (_genericPlmInterface != null) core.PLMConnector.Add(_genericPlmInterface);
            tree.InitTreeListView(core, _treeDefinition, _treeData);
        }

        /// <summary>The tree's selection (rows as the structure path of file names): handed on to the add-in.</summary>
        public void TreeListView_ActiveXSelectionChanged(object sender, IFieldCollectionTable e)
        {
            _selection = e;
            SelectionChanged_StructureName_Notify?.Invoke(this, new CTableClass { Name = ActiveXCtrlIdentifier, FieldCollectionTable = e });
        }

        /// <summary>The tree's selected documents: handed on with the page's identifier (field PageIdentifier).</summary>
        public void TreeListView_ActiveXSelectionChanged2(object sender, IXPlmDocument e)
        {
            SelectionChanged_Document_Notify?.Invoke(this, WithPageIdentifier(e));
        }

        /// <summary>A menu call on the tree's selected documents: handed on with the page's identifier.</summary>
        public void TreeListView_ActiveXMenuCallNotify(object sender, IXPlmDocument e)
        {
            MenuCall_Document_Notify?.Invoke(this, WithPageIdentifier(e));
        }

        private IXPlmDocument WithPageIdentifier(IXPlmDocument e)
        {
            if (e == null) return null;
            if (e.ParameterList == null) e.ParameterList = new CParameterListClass();
            e.ParameterList.FieldCollection.Update2(new CFieldClass { Name = "PageIdentifier", Value = ActiveXCtrlIdentifier });
            return e;
        }

        public void SetDataTreeListView(IXPlmDocument pInput)
        {
            _treeData = pInput;
            if (_treeListView != null) FillTreeListView();
        }

        public IXPlmDocument GetDataTreeListView() => _treeData;

        public void SetDataPropertyGrid(IXPlmDocument pInput) => _propertyGridData = pInput;

        public void SetDefinitionPropertyGrid(ITable propDefTable) => _propertyGridDefinition = propDefTable;

        public ITable GetDefinitionPropertyGrid() => _propertyGridDefinition;

        public void SetDefinitionTreeListView(IParameterList pDefTreeListView) => _treeDefinition = pDefTreeListView;

        public IParameterList GetDefinitionTreeListView() => _treeDefinition;

        /// <summary>Selection from the CAD system: rows of file names along the structure path.</summary>
        public void SetSelection(IFieldCollectionTable SelectedItems) => _selection = SelectedItems;

        /// <summary>The selection last set from the CAD system or made in the tree.</summary>
        public IFieldCollectionTable GetSelection() => _selection;

        public void SetCustomObject(object customObject) => _customObjects[""] = customObject;

        public void SetCustomObject_Docking(string paneHeaderName, object customObject) => _customObjects[paneHeaderName ?? ""] = customObject;

        public void SetGenericPLMConnector(IXPlmGenericPlmInterface iInterface) => _genericPlmInterface = iInterface;

        public IXPlmGenericPlmInterface GetGenericPLMConnector() => _genericPlmInterface;

        public FenraTraUITreeListView GetTreeListView() => (FenraTraUITreeListView)_treeListView;

        /// <summary>The documents selected in the tree (a document whose children they are), null without a tree.</summary>
        public IXPlmDocument GetSelectedDocuments(string objectIdentifier) =>
            _treeListView == null ? null : SelectedDocumentsOfTree();

        private IXPlmDocument SelectedDocumentsOfTree() => ((FenraTraUITreeListView)_treeListView).GetSelectedDocuments();

        public void SetWelriVik(IFieldCollection comLogParameter) => _logParameter = comLogParameter;

        public void RefreshContent()
        {
            if (_treeListView != null) FillTreeListView();
        }
    }
}
