/*
 * Serves one object's property values to a property grid by integer index, reading and writing
 * either a tree list row or a document's parameter list. When a row is set it takes precedence in
 * both directions. Otherwise each index selects a UIPropertyDefinition that says whether the value
 * sits in the top-level field collection or in a named structure. Changing either source, or
 * writing to the document, raises PropertyChanged with "Item[]" so WPF bindings on the indexer
 * reread their values.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media.Imaging;
using static com.fenratra.BelteDor.TreeListView.RowData;
using XPlmComDataTypes;

namespace com.fenratra.BelteDor.PropertyGrid {
    public class PropertyData : INotifyPropertyChanged {

        private FenraTraUIPropertyGrid propertyGrid;

        private IXPlmDocument sourceFenraTraDocument;
        private TreeListView.RowData sourceTreeListRow;
        /// <summary>
        /// Indexed by the same integers as the indexers; it must cover every index read or written
        /// while a document is the source and no row is set.
        /// </summary>
        private List<UIPropertyDefinition> uiPropertyDefinitions;

        public event PropertyChangedEventHandler PropertyChanged;

        public PropertyData(FenraTraUIPropertyGrid pGrid) {
            this.propertyGrid = pGrid;
            // With neither source set, the string indexer returns an empty string and writes are
            // ignored.
            this.sourceTreeListRow = null;
        }

        #region Public Properties

        //Attribute 
        public List<UIPropertyDefinition> UIPropertyDefinitions {
            get {
                return this.uiPropertyDefinitions;
            }
            set {
                this.uiPropertyDefinitions = value;
                this.OnPropertyChanged("UIPropertyDefinitions");
            }
        }

        /// <summary>
        /// Forwards to the row's two-argument indexer with true, or returns null when no row is
        /// set.
        /// </summary>
        public BitmapImage this[int index, string dmy] {
            get {
                if (this.SourceTreeListRow != null) {
                    return this.SourceTreeListRow[index, true];
                }

                return null;
            }
        }

        // Properties
        public string this[int index] {
            get {

                // if data is hold in a TreeListRow return the properties value from there
                if (this.sourceTreeListRow != null) {
                    // A set row answers directly, without consulting the definitions list.
                    return this.sourceTreeListRow[index];
                }

                // otherwise get data from xml
                string xValue = "";
                if (this.sourceFenraTraDocument != null) {

                    UIPropertyDefinition pDef = this.uiPropertyDefinitions[index];
                    // Only the exact SubType "FieldCollection" reads top-level fields; any other
                    // SubType, null included, looks up the structure named by StructureName.
                    if (pDef.SubType == "FieldCollection") {
                        IField xField = this.sourceFenraTraDocument.ParameterList.FieldCollection.getItemByName(pDef.Attribute);
                        if (xField != null) {
                            xValue = (string)xField.Value;
                        }
                    }
                    else {
                        IStructure lgStruc = this.sourceFenraTraDocument.ParameterList.StructureCollection.getItemByName(pDef.StructureName);
                        if (lgStruc != null) {
                            IField xField = lgStruc.FieldCollection.getItemByName(pDef.Attribute);
                            if (xField != null) {
                                xValue = (string)xField.Value;
                            }
                        }
                    }
                }
                return xValue;
            }

            set {
                if (this.SourceTreeListRow != null) {
                    // Null writes and rows flagged as not editable are dropped silently, and the
                    // row path raises no change notification.
                    if (value == null) {
                        return;
                    }
                    if (this.sourceTreeListRow.IsNoEditFlag) {
                        return;
                    }
                    this.SourceTreeListRow[index] = value;
                    return;
                }

                if (this.sourceFenraTraDocument != null) {
                    UIPropertyDefinition pDef = this.uiPropertyDefinitions[index];                    

                    // A new field named after the definition's Attribute is passed to Update2
                    // instead of editing the existing field object.
                    IField xField = new CField();
                    xField.Name = pDef.Attribute;
                    xField.Value = value;

                    if (pDef.SubType == "FieldCollection") {
                        this.sourceFenraTraDocument.ParameterList.FieldCollection.Update2(xField);

                    }
                    else {
                        IStructure structure = this.sourceFenraTraDocument.ParameterList.StructureCollection.getItemByName(pDef.StructureName);
                        if (structure != null) {
                            structure.FieldCollection.Update2(xField);
                        }
                        else {
                            // create structur
                            structure = new CStructure();
                            // A missing structure is created under StructureName with this field
                            // as its first entry, so the next read finds it.
                            structure.Name = pDef.StructureName;
                            structure.Add(xField);
                            this.sourceFenraTraDocument.ParameterList.StructureCollection.Add(structure);
                        }
                    }
                    // Raised after the write so bindings reread through the getter; the grid's
                    // event lets its listeners react to the edit.
                    this.OnPropertyChanged("Item[]");
                    this.propertyGrid.TriggerValueChangedEvent();
                }
            }
        }

        // Properties
        public IXPlmDocument SourceFenraTraDocument {
            get { return this.sourceFenraTraDocument; }
            set {
                // Assigning the same reference is ignored, avoiding a redundant refresh.
                if (value != this.sourceFenraTraDocument) {
                    this.sourceFenraTraDocument = value;
                    this.OnPropertyChanged("SourceFenraTraDocument");
                    this.OnPropertyChanged("Item[]");
                }
            }
        }

        public TreeListView.RowData SourceTreeListRow {
            get { return this.sourceTreeListRow; }
            set {
                if (value != this.sourceTreeListRow) {
                    this.sourceTreeListRow = value;
                    this.OnPropertyChanged("SourceTreeListRow");
                    // "Item[]" is the name WPF uses for indexer bindings; without it, cells bound
                    // to this[...] would keep the old source's values.
                    this.OnPropertyChanged("Item[]");
                }
            }
        }
        #endregion

        public void TriggerPropertyChangedEvent() {
            this.OnPropertyChanged("Item[]");
        }

        #region Private Properties

        private bool ThrowOnInvalidPropertyName { get; set; }

        protected virtual void OnPropertyChanged(string propertyName) {
            PropertyChangedEventHandler handler = this.PropertyChanged;
            if (handler != null) {
                var e = new PropertyChangedEventArgs(propertyName);
                handler(this, e);
            }
        }

        /// <summary>
        /// Calls are removed from non-DEBUG builds. Brackets are trimmed so "Item[]" matches the
        /// indexer, which reflection reports as "Item".
        /// </summary>
        [Conditional("DEBUG")]
        [DebuggerStepThrough]
        private void VerifyPropertyName(string propertyName) {
            // Verify that the property name matches a real, 
            // public, instance property on this object.
            propertyName = propertyName.TrimEnd(new char[] { '[', ']' });
            foreach (System.Reflection.PropertyInfo info in typeof(PropertyData).GetProperties()) {
                if (info.Name == propertyName) {
                    return;
                }
            }
            string msg = "Invalid property name: " + propertyName;
            // Throws when ThrowOnInvalidPropertyName is true, otherwise raises a debug assertion;
            // the property defaults to false.
            if (this.ThrowOnInvalidPropertyName)
                throw new System.Exception(msg);
            else
                Debug.Fail(msg);
        }
        #endregion

    }

    public class UIPropertyDefinition {
        public string Caption { get; set; }
        public string Description { get; set; }
        public string SubType { get; set; }
        public string StructureName { get; set; }
        public string Attribute { get; set; }
        public bool Editable { get; set; }
        public string PropertyType { get; set; }
        public string GroupName { get; set; }
    }
}
