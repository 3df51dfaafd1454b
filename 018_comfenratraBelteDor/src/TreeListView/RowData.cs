/*
 * Wraps one XPlm document as a bindable row of a tree list view. The constructor sizes per-column
 * caches to the column count, and the indexers read cell text and images from the document's
 * field, structure or table collections on first access, then serve them from those caches.
 * Writing a cell pushes the value back into the document through the model, marks this row or its
 * parent as workspace-modified, and hands the change to a linked observable row. Check
 * instructions, dispatched by name, fill FailedCheckInstructions, which drives editability and the
 * summary text and is shared with twin rows. reloadRow re-applies edited cells, drops the caches
 * and reruns the checks, and INotifyPropertyChanged carries every change to the UI.
 */
using System;
using System.Linq;
using System.Linq.Expressions;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Media.Imaging;
using System.IO;
using System.Windows.Controls;
using System.Windows.Media;
using System.Diagnostics;
using XPlmComDataTypes;
using Telerik.Windows.Controls;
using com.fenratra.BelteDor;
using com.fenratra.BelteDor.Tools;
using com.fenratra.BelteDor.TreeFilter;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using Telerik.Windows.Controls.GridView;

namespace com.fenratra.BelteDor.TreeListView
{
  /// <summary>
  /// A class representing a row in a Rows collection.
  /// </summary>
  public class RowData : INotifyPropertyChanged
  {
    #region Fields

    /// <summary>
    /// Bool to transfer visibility information to filtering
    /// </summary>
    public bool HideByOneInstancePerParent { get; set; }

    /// <summary>
    /// The amount of columns
    /// </summary>
    public int Columncount { get; set; }

    private bool checkTextColumnEnabled;

    /// <summary>
    /// Core passed in by the caller. It supplies the configured field and structure names
    /// (CDTNames), the log, the current PLM user and the connectors that the checks use to refresh
    /// metadata.
    /// </summary>
    private Core dCore;

    public GridViewRowItem CurrentRow { get; set; }

    /// <summary>
    /// The collection of images used in filtering
    /// </summary>
    public ColumnFilterImages ColumnFilterImages { get; set; }

    /// <summary>
    /// XplmDocument corresponding to this RowData
    /// </summary>
    public XPlmComDataTypes.IXPlmDocument CurrentDocument { get; set; }

    /// <summary>
    /// Combobox choices for each DynamicCombobox column, keyed by the column's ComboboxOptions
    /// table name. They are filled once in the constructor from that table's id and caption fields
    /// and are not refreshed by reloadRow.
    /// </summary>
    public Dictionary<string,List<ComboboxItem>> DynamicComboxes { get; set; }

    /// <summary>
    /// Returns a bool depending on if the associated document has a collaboration structure
    /// </summary>
    public bool HasCollaboration 
    {
      get
      {
        // True when the document's parameter list holds the collaboration structure. The structure
        // name comes from the core's configured names and falls back to "XPlmCollaboration" when
        // the core or that name is null. A null document or parameter list gives false. The value
        // is recomputed on every read, so it follows later changes to the document.
        return this.CurrentDocument?.ParameterList?.getStructure(this.DCore?.CDTNames.StructureName_Collaboration ?? "XPlmCollaboration") != null;
      }
    }

    /// <summary>
    /// Set in the constructor when the document's override field reads "true" or "1" in any letter
    /// case. It makes CheckTextColumnEnabled return true unless IsNoEditFlag is set.
    /// </summary>
    public bool HasCollaborationOverrideFlag { get; set; }

    /// <summary>
    /// Read from the no-edit structure field at construction and rewritten by ExcecuteCommonCheck
    /// for DisableRow instructions. Twins copy it in TransferCheckInstructionResultToTwins. When it
    /// is true, CheckTextColumnEnabled returns false before any other rule is tested.
    /// </summary>
    public bool IsNoEditFlag { get; set; }

    private string failedCheckInstructionsSummary;

    /// <summary>
    /// Lazily filled cache for FileExtension. It is searched again on each read while it is still
    /// blank.
    /// </summary>
    private string fileExtension;

    /// <summary>
    /// Backing value for IsExpanded. Root rows (no parent) start true and child rows start false.
    /// </summary>
    private bool isExpanded;
    private bool lockstatus;

    /// <summary>
    /// Cache for ModelModified. It stays null until the first read and is then reused; nothing in
    /// this class sets it back to null.
    /// </summary>
    private Nullable<bool> modelModified;


    /// <summary>
    /// Carries a lock state. The constructor subscribes this row's own handler to it, so raising it
    /// also updates LockStatus on this row.
    /// </summary>
    public event EventHandler<bool> LockStatusNotify;

    /// <summary>
    /// Child rows. Items hands them out only in tree-list mode.
    /// </summary>
    private ObservableCollection<RowData> items;

    /// <summary>
    /// Lower-cased cache for ModelName. The document is read again while the cache is empty or
    /// whitespace.
    /// </summary>
    private string modelName;

    /// <summary>
    /// Cached versio of WorkspaceModified value
    /// </summary>
    private Nullable<bool> modelModifiedWorkspace;


    #endregion Fields

    #region Constructors

    /// <summary>
    /// Initializes a new instance of the RowData class.
    /// </summary>
    public RowData(ref Core core, ref XPlmComDataTypes.IXPlmDocument xplmDocument, FenraTraUITreeListView treeListView, ref RowData parentRow, int count, ref XPlmComDataTypes.IXPlmDocument modelModifiedDocuments)

    {
      // An exception anywhere in construction is logged and not rethrown, so the caller still gets
      // an instance even if later steps never ran.
      try
      {
        // The core is stored first because the catch block below logs through DCore.
        this.dCore = core;

        this.TLV = treeListView;
        this.CurrentRow = null;
        this.DisableCheckTextBoxThroughSetModifiedParent = false;
        this.IsNoEditFlag = false;
        this.modelModifiedWorkspace = null;


        // When the model asks for a pre-add notification, the core handles the
        // "PreActionAddLineNotify" event with the incoming document and an empty result document.
        // A false answer returns at once, before the document, caches and column lists are
        // assigned.
        if(this.TLV.Model.PreActionAddLineNotify)
        {
          XPlmComDataTypes.IXPlmDocument result = new XPlmComDataTypes.CXPlmDocument();
          result.ParameterList = new XPlmComDataTypes.CParameterList();
          if (!this.dCore.HandleEvent("PreActionAddLineNotify", ref xplmDocument, ref result, this.TLV))
            return; 
        }


        // Root rows start expanded. Child rows keep the default false.
        if (parentRow == null)
        {
          this.isExpanded = true;
        }

        this.CurrentDocument = xplmDocument;
        this.DynamicComboxes = new Dictionary<string, List<ComboboxItem>>();

        this.Items = new ObservableCollection<RowData>();
        this.ParentRowData = parentRow;
        this.Columncount = count;
        this.FailedCheckInstructions = new Dictionary<string, CheckInstruction>();
        // Each per-column list gets exactly Columncount slots, so slot i in the indexers matches
        // column i of the model's ColumnDataList. A null text or image slot means "not cached
        // yet", and a false modifier means the user has not edited that cell.
        this.TextBackups = new List<string>(this.Columncount);
        for (int i = 0; i < this.Columncount; i++)
        {
          this.TextBackups.Add(null);
        }
        this.CellModifiers = new List<bool>(this.Columncount);
        for (int i = 0; i < this.Columncount; i++)
        {
          this.CellModifiers.Add(false);
        }
        this.ImageBackups = new List<BitmapImage>(this.Columncount);
        for (int i = 0; i < this.Columncount; i++)
        {
          this.ImageBackups.Add(null);
        }

        // The filter-image collection gets a reference back to this row and one null backup slot
        // per column. reloadRow clears those slots so the images are computed again.
        this.ColumnFilterImages = new ColumnFilterImages(ref core, ref xplmDocument, ref treeListView);
        this.ColumnFilterImages.ThisRowData = this;
        this.ColumnFilterImages.BackUpFilterImages = new List<FilterImage>(this.Columncount);
        for (int i = 0; i < this.Columncount; i++)
        {
            this.ColumnFilterImages.BackUpFilterImages.Add(null);
        }
        // The filter images' lock notification and this row's own event feed the same handler.
        // That handler copies the reported state into LockStatus only when it differs.
        this.ColumnFilterImages.LockStatusNotify += ColumnFilterImages_LockStatusNotify;
        this.LockStatusNotify += ColumnFilterImages_LockStatusNotify;

        // The parameter list and field collection are dereferenced directly here, so a document
        // without them ends construction in the outer catch block.
        var parameterList = xplmDocument.ParameterList;
        var fieldCollection = parameterList.FieldCollection;
        var field = fieldCollection.getItemByName(dCore.CDTNames.FieldName_HasCollaborationOverrideFlag);
        if (field != null)
        {
          // Both "true" and "1" are accepted in any letter case. Any other text, or a missing
          // field, leaves the override flag false.
          if (field.StringValue.ToLower() == "true" || field.StringValue.ToLower() == "1")
          {
            HasCollaborationOverrideFlag = true;
          }
        }

        // The no-edit lookup has its own try block, so a failure here only clears IsNoEditFlag and
        // construction goes on.
        try
        {
          IField field1 = parameterList?.getFieldFromStructureCollection(dCore.CDTNames.FieldName_NoEdit, dCore.CDTNames.StructureName_NoEdit);
          // Only "true" in any case sets the flag. Unlike the override field, "1" is not accepted
          // here.
          if (field1 != null && field1.StringValue.ToLower() == "true")
          {
            IsNoEditFlag = true;
          }
        }
        catch(Exception)
        {
          IsNoEditFlag = false;
        }
       
        // Each DynamicCombobox column turns the table named by its ComboboxOptions into
        // ComboboxItems. The key comes from a field named id, Id or ID and the caption from
        // Caption or caption, tried in that order. A missing table stores an empty list. A table
        // row lacking either field, or a second column with the same options name (Dictionary.Add
        // rejects duplicate keys), throws. The error is logged and that column's list is not
        // added.
        foreach (var columnDataItem in TLV.Model.ColumnDataList)
        {
          if (columnDataItem.ColumnType == "DynamicCombobox")
          {
            try
            {
              var comboxItems = new List<ComboboxItem>();
              var table = xplmDocument.ParameterList.getTable(columnDataItem.ComboboxOptions);
              if (table != null)
              {
                foreach (IFieldCollection fieldCollection1 in table.FieldCollectionTable)
                {
                  var field1 = fieldCollection1.getItemByName("id");
                  if (field1 == null)
                    field1 = fieldCollection1.getItemByName("Id");
                  if (field1 == null)
                    field1 = fieldCollection1.getItemByName("ID");
                  string key = field1.StringValue;
                  var field2 = fieldCollection1.getItemByName("Caption");
                  if (field2 == null)
                    field2 = fieldCollection1.getItemByName("caption");
                  string value = field2.StringValue;
                  var item = new ComboboxItem(key, value);
                  comboxItems.Add(item);
                }
              }
              DynamicComboxes.Add(columnDataItem.ComboboxOptions, comboxItems);
            }
            catch (Exception e1)
            {
              DCore.Log?.WriteError(e1.ToString());
            }
          }
        }

        // When the caller passes a collecting document, this document is appended to its Children
        // only if its ModelModified field is exactly "1". A missing field is only logged as a
        // warning.
        if (modelModifiedDocuments != null)
        {
          var fieldModelModified = fieldCollection.getItemByName(dCore.CDTNames.FieldName_ModelModified);
          if (fieldModelModified != null)
          {
            if (fieldModelModified.StringValue == "1")
            {
              modelModifiedDocuments.Children.Add(xplmDocument);
            }
          }
          else
          {
            this.DCore.Log?.WriteWarning("Field ModelModified is not defined in documents FieldCollection. Collection ModelModifiedDocuments is not extended and transmission to ModelModifiedWorkspace is skipped.");
          }
        }

      }
      catch(Exception ex)
      {
        this.DCore.Log?.WriteError(ex.ToString());
      }
    }

    #endregion Constructors

    #region Properties

  
    /// <summary>
    /// Gets the item at the specified index.
    /// </summary>
    public string this[int index]
    {
      // Returns the cell text for column index. A cached TextBackups value is returned as is.
      // Otherwise the text is read from the document according to the column's SubType: a
      // top-level field, a field of the named structure, or a field in row column.Row of the named
      // table. A missing field, structure or table, or an error, gives an empty string.
      get
      {
        string value = "";
        if (this.TextBackups[index] == null)
        {
          this.DCore.Log?.WriteDebug("No BackUpData for RowDataProperty Column " + index.ToString() + " - " + this.CurrentDocument.ParameterList.FieldCollection.getItemByName2("ModelName"));
          try
          {
            if (this.CurrentDocument != null)
            {
              // index is used directly on ColumnDataList, so it has to be a valid column index
              // there as well as within Columncount.
              var column = this.TLV.Model.ColumnDataList[index];
              if (column.SubType == "FieldCollection")
              {
                var field = this.CurrentDocument.ParameterList.FieldCollection.getItemByName(column.Attribute);
                if (field != null)
                {
                  value = field.StringValue;
                }
              }
              if (column.SubType == "StructureCollection")
              {
                var structure = this.CurrentDocument.ParameterList.StructureCollection.getItemByName(column.StructureName);
                if (structure != null)
                {
                  var field = structure.FieldCollection.getItemByName(column.Attribute);
                  if (field != null)
                  {
                    value = field.StringValue;
                  }
                }
              }
              if (column.SubType == "TableCollection")
              {
                var table = this.CurrentDocument.ParameterList.getTable(column.TableName);
                if (table != null)
                {
                  // A negative column.Row skips the table lookup. A missing row or attribute
                  // throws; the error is logged and the value stays empty.
                  if (column.Row > -1)
                  {
                    value = table.FieldCollectionTable[column.Row].getItemByName(column.Attribute).StringValue;
                  }
                }
              }
            }
          }
          catch (Exception ex)
          {
            this.DCore.Log?.WriteError(ex.ToString());
          }
          // The result is cached even when it is empty. Because "" is not null, the document is
          // not read again until reloadRow clears the slot.
          this.TextBackups[index] = value;
        }
        else
        {
          value = this.TextBackups[index];
          this.DCore.Log?.WriteDebug("BackUpData Found : " + value);
        }

        return value;

      }
      // Writing a cell first marks workspace modification for non-checkbox columns.
      // Instance-property columns mark the parent row; other columns mark this row. The value is
      // then written into the document through the model, the cell is flagged as edited and
      // cached, and non-instance changes go to the observable row. Errors are logged, not
      // rethrown. Without a document only the debug line runs.
      set
      {
        try
        {
          if (this.CurrentDocument != null)
          {
            var column = this.TLV.Model.ColumnDataList[index];

            // Some column cannot be modified by the user therefore not overwrite ModelModified flag
            if (!(column.ColumnType.ToUpper() == "CHECKBOX"))
            {
              // Instance-property columns reach the parent row, so they need ParentRowData. On a
              // root row this throws, the error is logged, and the rest of the write is skipped.
              if (column.IsInstanceProperty)
              {
                // Receiving Update occured from Model
                ParentRowData.WorkspaceModified = true;
              }
              else
              {
                // Receiving Update occured from within row update
                WorkspaceModified = true;
              }
            }
            this.TLV.Model.UpdateFenraTraDocument(this.CurrentDocument, column, value);

            // The edited flag makes reloadRow write this cached text back into the document on
            // every later reload.
            this.CellModifiers[index] = true;
            this.TextBackups[index] = value;

            // Notify listeners where options if value changed
            if (Observable != null)
            {
              // Only non-instance columns are handed to Observable.ListenerUpdate, with this row
              // and the column index.
              if (!column.IsInstanceProperty)
              {
                Observable.ListenerUpdate(this, index);
              }
            }

            // Raising "Item[]" tells WPF bindings that every indexer value may have changed.
            this.OnPropertyChanged("Item[]");


          }
        }
        catch (Exception ex)
        {
          this.DCore.Log?.WriteError(ex.ToString());
        }
        this.DCore.Log?.WriteDebug("Set RowDataProperty: " + (value == null ? "" : value.ToString()));
      }
    }
    /// <summary>
    /// Gets the item at the specified index.
    /// </summary>
    public Style this[int index, CellHighlightStyleCondition description]
    {
      // Picks a cell style from a highlight condition. description.Styles must contain
      // DefaultStyle; IsTrueStyle and IsFalseStyle fall back to it when absent. With no
      // Interpreter, the cell text is tested against description.Value. The two xplm:: keywords
      // test for blank or non-blank text. Any other value is compared for equality when Operator
      // is "equal" and for inequality with any other operator.
      get
      {
        string cell = this[index];
        Style defaultStyle = description.Styles["DefaultStyle"];
        Style trueStyle;
        if (!description.Styles.TryGetValue("IsTrueStyle", out trueStyle))
          trueStyle = defaultStyle;
        Style style2;
        Style falseStyle = description.Styles.TryGetValue("IsFalseStyle", out style2) ? style2 : defaultStyle;
        if (string.IsNullOrWhiteSpace(description.Interpreter))
        {
          // Value is lower-cased only to match the keywords. The default branch compares the
          // original Value, so that comparison is case-sensitive. Example: Value "Released" with
          // operator "equal" gives the true style only for the cell text "Released"; "released"
          // gets the false style.
          switch (description.Value.ToLower())
          {
            case "xplm::isnullorwhitespace":
              if (string.IsNullOrWhiteSpace(cell))
                return trueStyle;
              break;
            case "xplm::isnotnullorwhitespace":
              if (!string.IsNullOrWhiteSpace(cell))
                return trueStyle;
              break;
            default:
              if (description.Operator == "equal")
              {
                if (cell == description.Value)
                  return trueStyle;
                break;
              }
              if (cell != description.Value)
                return trueStyle;
              break;
          }
          return falseStyle;
        }
        // The comparetoother interpreter compares the cell with another document value named by
        // the ComparePath parameter. "Name" reads a top-level field and "Struct@Name" a field of
        // that structure. More than one @, or no ComparePath, returns DefaultStyle. The equal and
        // not-equal rule then applies; a missing document, list or structure gives null through
        // the ?. chain.
        if (description.Interpreter.ToLower() == "comparetoother")
        {
          string s;
          if (!description.InterpreterParameters.TryGetValue("ComparePath", out s))
            return defaultStyle;
          string str;
          string[] strArray = s.Split('@');
          if (strArray.Length == 1)
          {
            str = CurrentDocument?.ParameterList?.FieldCollection?.getItemByName2(strArray[0]);
          }
          else
          {
            if (strArray.Length != 2)
              return defaultStyle;
            str = CurrentDocument?.ParameterList?.getStructure(strArray[0])?.FieldCollection?.getItemByName2(strArray[1]);
          }
          if (description.Operator == "equal")
          {
            if (cell == str)
              return trueStyle;
            return falseStyle;
          }
          if (cell != str)
            return trueStyle;
          return falseStyle;
        }
        // An Interpreter that is set but not recognised yields DefaultStyle.
        return defaultStyle;
      }
    }


    /// <summary>
    /// Checks whether the property at the given location matches the given value
    /// </summary>
    /// <returns>true if the property was found and matches the value</returns> 
    public bool this[string XPlmPropertyPath, string XPlmPropertyName, string value]
    {
      // XPlmPropertyPath is split on '|' into location, container name and an optional table row.
      // fieldcollection reads a top-level field. table or tablecollection reads from the named
      // table at the given row, or at row 1 when no row is given. structure or structurecollection
      // reads from the named structure and needs the name part. Example: "Table|Parts|3" with name
      // "Qty" reads Qty from row 3 of table Parts.
      get
      {

        // for easier processing we would like to have path as an string array with 0,1,2  or  0,1 index
        // array of string
        // [0] = locationId
        // [1] = structure/table name
        // [2] = row

        IField xplmdocumentvalue = null;
        string[] pp = XPlmPropertyPath.Split('|');
        switch (pp[0].ToLower())
        {
          case "fieldcollection":
            xplmdocumentvalue = CurrentDocument.ParameterList.FieldCollection.getItemByName(XPlmPropertyName);
            break;

          case "tablecollection":
          case "table":
            if (pp.Length == 3)
            {
              xplmdocumentvalue = CurrentDocument.ParameterList.getFieldFromTableCollection(XPlmPropertyName, pp[1], System.Convert.ToInt32(pp[2]));
            }
            else if (pp.Length == 2)
            {
              xplmdocumentvalue = CurrentDocument.ParameterList.getFieldFromTableCollection(XPlmPropertyName, pp[1], 1);
            }
            break;

          case "structurecollection":
          case "structure":
            xplmdocumentvalue = CurrentDocument.ParameterList.getFieldFromStructureCollection(XPlmPropertyName, pp[1]);
            break;

          default:
            break;
        }

        // An unknown location, or a table path with a part count other than two or three, finds
        // nothing. It then reaches the warning below and returns false.
        if (xplmdocumentvalue != null)
        {
          //retrieve the value

          switch (value)
           {
            case "XPLM::IsNullOrWhiteSpace":
              if (string.IsNullOrWhiteSpace(xplmdocumentvalue.StringValue))
              {
                return true;
              }
               break;
            case "XPLM::IsNotNullOrWhiteSpace":
              if (!string.IsNullOrWhiteSpace(xplmdocumentvalue.StringValue))
              {
                return true;
              }
              break;
              default:
              if (xplmdocumentvalue.StringValue == value)
              {
                return true;
              }
              break;
           }
          return false;
        }
        this.DCore.Log?.WriteWarning("Property: '" + XPlmPropertyName + "' in location '" + XPlmPropertyPath + "' not found.");
        return false;
      }
    }

    private FenraTraUITreeListView tlv;
    private RowData parentRow;
    private RowObservable RowObservable;
    private RowObserver RowObserver;
    private IDisposable unsubscriber;

    /// <summary>
    /// Cache for CadIdentifier. It holds "Unknown" when the document or the field is missing.
    /// </summary>
    private string cadIdentifier;
    private string modelFullName;

    /// <summary>
    /// Backing value for DisableCheckTextBoxThroughSetModifiedParent. The constructor sets it to
    /// false and setModifiedParent sets it to true.
    /// </summary>
    private bool disableCheckTextBoxThroughSetModifiedParent;

    /// <summary>
    /// The value if the row is expanded
    /// </summary>
    public bool IsExpanded
    {
      // Outside tree-list mode the row reports collapsed and ignores writes, so the stored state
      // is kept for when tree mode returns. A write raises IsExpanded only when the value actually
      // changes.
      get
      {
        if(!this.TLV.Model.IsTreeListMode)
        {
          return false;
        }
        return isExpanded;
      }
      set
      {
        if(!this.TLV.Model.IsTreeListMode)
          return;
        if (value != isExpanded)
        {
          isExpanded = value;
          this.OnPropertyChanged("IsExpanded");
        }
      }
    }

    public ObservableCollection<RowData> Items
    {
      // Outside tree-list mode each read returns a new empty collection. This hides children from
      // a flat grid without discarding them. The setter stores to the backing field in both modes.
      get
      {
        if (!TLV.Model.IsTreeListMode)
        {
          return new ObservableCollection<RowData>();
        }
        else
        {
          return this.items;
        }
      }
      set { this.items = value; }
    }

    public bool ThrowOnInvalidPropertyName { get; set; }

    /// <summary>
    /// Type of the File
    /// Path.GetExtension()

    /// </summary>
    public string FileExtension
    {
      // Resolved lazily in this order: the ModelExtension field as it is, then the extension of
      // the configured file-extension field, then the same field inside the configured structure.
      // Dots are removed only when ModelExtension was blank. Example: a field value "part.prt"
      // gives ".prt" from Path.GetExtension and "prt" after the dot is removed. While the result
      // stays blank, each read searches again.
      get
      {
        if (string.IsNullOrWhiteSpace(fileExtension))
        {
          fileExtension = this.CurrentDocument.ParameterList.FieldCollection.getItemByName2("ModelExtension");
          if (string.IsNullOrWhiteSpace(fileExtension))
          {
            fileExtension = Path.GetExtension(this.CurrentDocument?.ParameterList?.FieldCollection?.getItemByName2(this.DCore.CDTNames.FieldName_FileExtension));
            if (string.IsNullOrWhiteSpace(fileExtension))
            {
              fileExtension = Path.GetExtension(this.CurrentDocument?.ParameterList?.getStructure(this.DCore.CDTNames.StructureName_FileExtension)?.FieldCollection?.getItemByName2(this.DCore.CDTNames.FieldName_FileExtension));
            }
            if (!string.IsNullOrWhiteSpace(fileExtension))
              fileExtension = fileExtension.Replace(".", "");
          }

        }
        return fileExtension;
      }
    }

    /// <summary>
    /// The Rowdata status Manager wrapped in a Class to allow binding
    /// </summary>
    // This is a class that has only one purpose: To allow us to bind everything below
    // to the Grid Column.  It is a shame that we gotta do this, but there is no other
    // way for a restyleabl column to access the grid
    // see: https://www.telerik.com/forums/column-width-if-window-resized
    public class StatusManager : DependencyObject
    {
      /// <summary>
      /// The constructor is internal, so only code in this assembly can create a StatusManager.
      /// </summary>
      internal StatusManager()
      {
      }

      /// <summary>
      /// CLR wrapper over FilterDictionaryProperty. The property is registered without metadata, so
      /// its value starts as null.
      /// </summary>
      public Dictionary<string, bool> FilterDictionary
      {
        get { return (Dictionary<string, bool>)GetValue(FilterDictionaryProperty); }
        set { SetValue(FilterDictionaryProperty, value); }
      }
      public static readonly DependencyProperty FilterDictionaryProperty =
        DependencyProperty.Register("FilterDictionary", typeof(Dictionary<string, bool>), typeof(RowData.StatusManager));
    }

    /// <summary>
    /// The List containing the instructions where the row should not be editable
    /// </summary>
    public Dictionary<string, CheckInstruction> FailedCheckInstructions { get; set; }

    /// <summary>
    /// A Summary of the inner exceptions that lead to the check instruction being set to true
    /// </summary>
    public string FailedCheckInstructionsSummary
    {
      // Joins the Message of every failed check with "\n\r", in the dictionary's enumeration
      // order. No failures, or a null dictionary, give an empty string. Example: failures with
      // messages A and B give "A\n\rB".
      get
      {
        string exceptionString = string.Empty;
        int counter = 0;
        if (this.FailedCheckInstructions != null)
        {
          foreach (KeyValuePair<string, CheckInstruction> actualException in this.FailedCheckInstructions)
          {
            if (counter == 0)
            {
              exceptionString += actualException.Value.Message;
            }
            else
            {
              exceptionString = exceptionString + "\n\r" + actualException.Value.Message;
            }

            counter++;
          }
        }
        return exceptionString;
      }

      set
      {
        this.failedCheckInstructionsSummary = value;
      }
    }

    /// <summary>
    /// Returns the LockStatus
    /// </summary>
    public bool LockStatus
    {
      get
      {
        return lockstatus;
      }

      // LockStatus is raised on every write, even when the value does not change. The notify
      // handler avoids that by comparing first.
      set
      {
        lockstatus = value;
        this.OnPropertyChanged("LockStatus");
      }
    }

    /// <summary>
    /// Returns if the model is modified
    /// </summary>
    public Nullable<bool> ModelModified
    {
      // Reads the configured ModelModified field once. Exactly "1" means true; any other text, a
      // missing field or an error means false. The result is cached, so later reads skip the
      // document even after it changes.
      get
      {
        this.DCore.Log?.WriteDebug("");
        if (!modelModified.HasValue)
        {
          // This local has the same name as the field. The field is written only after the lookup
          // has finished.
          Nullable<bool> modelModified = false;
          try
          {
            var field = this.CurrentDocument.ParameterList.FieldCollection.getItemByName(this.dCore.CDTNames.FieldName_ModelModified);
            if (field != null)
            {
              if (field.StringValue == "1")
              {
                modelModified = true;
              }
            }
          }
          catch (Exception ex)
          {
            this.DCore.Log?.WriteError(ex.ToString());
          }
          this.modelModified = modelModified;
          return modelModified;
        }
        else
        {
          return this.modelModified;
        }
      }
    }

    /// <summary>
    /// Gets the full name of the actual model in lower case
    /// </summary>
    public string ModelName
    {
      // Lower-cased full model name from the configured ModelFullName field, cached once it is
      // non-blank. A missing field leaves null, and the next read tries again.
      get
      {
        if (string.IsNullOrWhiteSpace(this.modelName))
        {
          var field = this.CurrentDocument.ParameterList.FieldCollection.getItemByName(this.dCore.CDTNames.FieldName_ModelFullName);
          if (field != null)
            this.modelName = field.StringValue.ToLower();
        }
        return this.modelName;
      }
    }

    /// <summary>
    /// Gets the item at the specified position, specified also by the bool to return high resolution images or not
    /// </summary>
    public BitmapImage this[int index, bool isHighResolution]
    {
      // Returns the image for an Image column and null for any other column type. High-resolution
      // reads skip the cache and convert the field each time. A string value goes through
      // ImageLowResolutionConverter; a value whose direct base type is System.Drawing.Image goes
      // through ImageToBitmapImageConverter. Both are called with a null parameter. Low-resolution
      // reads go through ImageBackups and convert with parameter 1.
      get
      {

        this.DCore.Log?.WriteDebug("");

        BitmapImage dynamicValue = null;

        ColumnData column = this.TLV.Model.ColumnDataList[index];

        if (column.ColumnType != "Image")
        {
          return null;
        }
        else
        {
          if (isHighResolution)
          {
            if (this.CurrentDocument != null)
            {
              var field = (IField)null;
              if (column.SubType == "FieldCollection")
              {
                field = this.CurrentDocument.ParameterList.FieldCollection.getItemByName(column.Attribute);
              }
              if (column.SubType == "StructureCollection")
              {
                var structure = this.CurrentDocument.ParameterList.StructureCollection.getItemByName(column.StructureName);
                if (structure != null)
                {
                  field = structure.FieldCollection.getItemByName(column.Attribute);
                }
              }
              // Only the FieldCollection and StructureCollection subtypes are looked up. Any other
              // subtype leaves field null, and the method returns no image.
              if (field != null)
              {
                if ((field.Value != null) && (field.Value.GetType() == typeof(string)))
                {
                  var converter = new ImageLowResolutionConverter();
                  return (BitmapImage)converter.Convert(field.StringValue, null, null, null);
                }
                else if ((field.Value != null) && (field.Value.GetType().BaseType == typeof(System.Drawing.Image)))
                {
                  var converter = new ImageToBitmapImageConverter();
                  return (BitmapImage)converter.Convert(field.Value, null, null, null);
                }
              }
            }
          }
          else
          {
            if (this.ImageBackups[index] == null)
            {
              this.DCore.Log?.WriteDebug("No BackUpImage available");
              // Restore Data from DataSource
              try
              {
                if (this.CurrentDocument != null)
                {
                  var field = (IField)null;
                  if (column.SubType == "FieldCollection")
                  {
                    field = this.CurrentDocument.ParameterList.FieldCollection.getItemByName(column.Attribute);
                  }
                  if (column.SubType == "StructureCollection")
                  {
                    var structure = this.CurrentDocument.ParameterList.StructureCollection.getItemByName(column.StructureName);
                    if (structure != null)
                    {
                      field = structure.FieldCollection.getItemByName(column.Attribute);
                    }
                  }
                  if (field != null)
                  {
                    if ((field.Value != null) && (field.Value.GetType() == typeof(string)))
                    {
                      var converter = new ImageLowResolutionConverter();
                      dynamicValue = (BitmapImage)converter.Convert(field.StringValue, null, 1, null);
                    }
                    else if ((field.Value != null) && (field.Value.GetType().BaseType == typeof(System.Drawing.Image)))
                    {
                      var converter = new ImageToBitmapImageConverter();
                      dynamicValue = (BitmapImage)converter.Convert(field.Value, null, 1, null);
                    }
                  }
                }
              }
              catch (Exception ex)
              {
                this.DCore.Log?.WriteError(ex.ToString());
              }
              // A null result leaves the slot empty, so the document is converted again on the
              // next low-resolution read. A non-null image is reused until the slot is replaced.
              this.ImageBackups[index] = dynamicValue;

            }
            else
            {
              this.DCore.Log?.WriteDebug("BackUpImage available");
              dynamicValue = this.ImageBackups[index];
            }
            return dynamicValue;
          }
        }
        return dynamicValue;
      }
    }

    /// <summary>
    /// Returns the modify state of the model in the workspace
    /// </summary>
    public bool WorkspaceModified
    {
      // The value is cached in modelModifiedWorkspace. On first read, the configured
      // ModelModifiedWorkspace field is read: exactly "1" means true and anything else false. A
      // lookup error is rethrown wrapped in a new Exception. reloadRow clears the cache, so the
      // document is read again after a reload.
      get
      {
        if (modelModifiedWorkspace.HasValue)
        {
          return System.Convert.ToBoolean(this.modelModifiedWorkspace);
        }
        else
        {
          try
          {
            // The cache is set to false before the lookup. If the lookup throws, the next read
            // returns false from the cache.
            this.modelModifiedWorkspace = false;
            var field = this.CurrentDocument.ParameterList.FieldCollection.getItemByName(this.dCore.CDTNames.FieldName_ModelModifiedWorkspace);
            if (field != null)
            {
              if (field.StringValue == "1")
              {
                this.modelModifiedWorkspace = true;
              }
            }
          }
          catch (Exception ex)
          {
            throw new Exception("RowData:PropertyGET:WorkspaceModified - " + ex.ToString());
          }
          return System.Convert.ToBoolean(this.modelModifiedWorkspace);
        }
      }
      // The value is written only for rows with collaboration or the override flag; on other rows
      // the assignment has no effect. The field is set to "1" or "0" and created if missing, and
      // the cache is updated. Each twin from Observable.GetTwinDocuments whose row still differs
      // gets the same value. Then WorkspaceModified is raised, the model's status bar count is
      // refreshed, and SetSelectedChanged fires if the cached value changed. Failures are rethrown
      // wrapped.
      set
      {
        try
        {
          if (this.HasCollaboration || this.HasCollaborationOverrideFlag)
          {
            var oldStatus = modelModifiedWorkspace;
            var field = this.CurrentDocument.ParameterList.FieldCollection.getItemByName(this.dCore.CDTNames.FieldName_ModelModifiedWorkspace);
            if (field == null)
            {
              field = new CField();
              field.Name = this.DCore.CDTNames.FieldName_ModelModifiedWorkspace;
              this.CurrentDocument.ParameterList.FieldCollection.Add(field);
            }
            field.Value = value ? "1" : "0";
            modelModifiedWorkspace = value;

            // Update Row special crossdocumenttooglingworkspaces
            var twinCollection = this.Observable?.GetTwinDocuments();
            if (twinCollection != null)
            {
              foreach (CXPlmDocument twin in twinCollection)
              {
                // FlatContent must hold a row for each twin; a missing entry throws and is
                // rethrown wrapped. The twin's own setter runs next. It finds this row already
                // updated, because the cache was set above, so the mutual updates stop after one
                // round. Twins are compared with this document by reference.
                if ((twin != CurrentDocument) && (this.TLV.Model.FlatContent[twin].WorkspaceModified != value))
                {
                  var fieldTwinCollection = twin.ParameterList.FieldCollection;
                  var fieldModifiedSet = new CField();
                  fieldModifiedSet.Name = this.dCore.CDTNames.FieldName_ModelModifiedWorkspace;
                  fieldModifiedSet.Value = field.Value;
                  fieldTwinCollection.Update2(fieldModifiedSet);
                  this.TLV.Model.FlatContent[twin].WorkspaceModified = value;
                }
              }
            }

            this.OnPropertyChanged("WorkspaceModified");
            this.TLV.Model.SetStatusBarCount();
            // oldStatus is the cache before this write and is null if the value was never read. So
            // the first write after a reload or after construction always counts as a change.
            if (oldStatus != modelModifiedWorkspace)
            {
              if (this.SetSelectedChanged != null)
              {
                // The event gets this document and a new empty document as its arguments.
                FenraTraScriptEngineEventArgs e1 = new FenraTraScriptEngineEventArgs(this.CurrentDocument, new XPlmComDataTypes.CXPlmDocument());
                this.SetSelectedChanged(this, e1);
              }
            }
          }
        }
        catch (Exception ex)
        {
          throw new Exception("RowData:PropertySET:WorkspaceModified - " + ex.ToString());
        }
      }
    }

    /// <summary>
    /// Gets the cadIdentifier of the actual model
    /// </summary>
    public string CadIdentifier
    {
      // Cached once non-blank. "Unknown" is stored when the document or the field is missing. A
      // document with a null parameter list leaves the value null. Exceptions are swallowed, and
      // the cached value, possibly null, is returned.
      get
      {
        if (string.IsNullOrWhiteSpace(this.cadIdentifier))
        {
          try
          {
            if (this.CurrentDocument != null)
            {
              if (this.CurrentDocument.ParameterList != null)
              {
                var field = this.CurrentDocument.ParameterList.FieldCollection.getItemByName(this.dCore.CDTNames.FieldName_CadIdentifier);
                if (field != null)
                {
                  this.cadIdentifier = field.StringValue;
                }
                else
                {
                  this.cadIdentifier = "Unknown";
                }
              }
            }
            else
            {
              this.cadIdentifier = "Unknown";
            }
          }
          catch (Exception)
          {
          }
        }

        return this.cadIdentifier;
      }
    }

    /// <summary>
    /// Gets the modelFullName of the actual model
    /// </summary>
    public string ModelFullName
    {
      // Same lazy pattern as CadIdentifier, but the value is lower-cased. When the field exists it
      // equals ModelName, which reads the same field.
      get
      {
        if (string.IsNullOrWhiteSpace(this.modelFullName))
        {
          try
          {
            if (this.CurrentDocument != null)
            {
              if (this.CurrentDocument.ParameterList != null)
              {
                var field = this.CurrentDocument.ParameterList.FieldCollection.getItemByName(this.dCore.CDTNames.FieldName_ModelFullName);
                if (field != null)
                {
                  this.modelFullName = field.StringValue.ToLower();
                }
                else
                {
                  this.modelFullName = "Unknown";
                }
              }
            }
            else
            {
              this.modelFullName = "Unknown";
            }
          }
          catch (Exception)
          {
          }
        }

        return this.modelFullName;
      }
    }

    #endregion Properties

    #region Methods

    public bool CheckTextColumnEnabled
    {
      // Rules are tested in a fixed order. The no-edit flag disables the column, the override flag
      // enables it, a disable set through setModifiedParent disables it, and otherwise it is
      // enabled only with collaboration. Example: a collaboration row with both IsNoEditFlag and
      // the override flag set is disabled, because the no-edit test comes first.
      get
      {
        if(this.IsNoEditFlag)
        {
          return false;
        }
        if(HasCollaborationOverrideFlag)
        {
          return true;
        }
        if (this.DisableCheckTextBoxThroughSetModifiedParent)
        {
          return false;
        }
        if(this.HasCollaboration)
        {
          return true;
        }
        return false;
      }
      set
      {
        this.checkTextColumnEnabled = value;
      }
    }

    public bool DisableCheckTextBoxThroughSetModifiedParent
    {
      get
      {
        return this.disableCheckTextBoxThroughSetModifiedParent;
      }
      // CheckTextColumnEnabled is raised instead of this property's own name, because that
      // computed property reads this value.
      set
      {
        this.disableCheckTextBoxThroughSetModifiedParent = value;
        OnPropertyChanged("CheckTextColumnEnabled");
      }
    }

    /// <summary>
    /// TriggerPropertyChangedEvent
    /// </summary>
    public void TriggerPropertyChangedEvent()
    {
      // Refreshes bindings on cached row state without changing any value. It raises the same
      // names as reloadRow, but includes IsExpanded and leaves out CheckTextColumnEnabled.
      this.OnPropertyChanged("IsExpanded");
      this.OnPropertyChanged("Item[]");
      this.OnPropertyChanged("WorkspaceModified");
      this.OnPropertyChanged("ColumnFilterImages");
      this.OnPropertyChanged("FailedCheckInstructionsSummary");
    }

    /// <summary>
    /// Called when a property on the object has a value which is changing.
    /// </summary>
    /// <param name="propertyName">
    /// The name of the property that changed.
    /// </param>
    protected internal virtual void OnPropertyChanged(string propertyName)
    {
      // Copying the delegate to a local first means a handler removed on another thread between
      // the null check and the call cannot cause a null reference.
      PropertyChangedEventHandler handler = PropertyChanged;
      if (handler != null)
      {
        PropertyChangedEventArgs e = new PropertyChangedEventArgs(propertyName);
        handler(this, e);
      }
    }

    private void ColumnFilterImages_LockStatusNotify(object sender, bool e)
    {
      // LockStatus is updated only on a real change, so listeners are not notified again for
      // repeated equal states.
      if (this.LockStatus != e)
      {
        this.LockStatus = e;
      }
    }

    #region Specialreplacements


    /// <summary>
    /// Doubles every underscore; for example "a_b" becomes "a__b". WPF treats a single underscore
    /// in content as an access-key marker, and doubling shows it literally. Null input returns
    /// null.
    /// </summary>
    private string UnderScoreInCheckbox(string input)
    {
      string result = null;
      if (input != null)
      {
        result = input.Replace("_", "__");
      }
      return result;

    }

    #endregion
    /// <summary>
    /// Reloads the Rowdata. Normally after model is saved or after external modifications.
    /// </summary>
    public void reloadRow(List<string> refreshCallingMethods = null, List<string> resetCacheIndexes = null, bool skipCheckInstructions = false, XPlmComDataTypes.IXPlmDocument callbackOutput = null)
    {
      // callbackOutput may carry an XPlmIgnoreUserInput structure. Its boolean fields, named after
      // a column's Attribute@SubType, stop that column's edited value from being written back.
      // Example: a field "Weight@FieldCollection" with value "True" keeps Weight as the document
      // delivered it. Without the structure, every edited cell is written back.
      IStructure ignoreUserResponse = null;
      if (callbackOutput != null)
      {
        ignoreUserResponse = callbackOutput.ParameterList?.getStructure("XPlmIgnoreUserInput");
      }

      for (int actualColumn = 0; actualColumn < this.Columncount; actualColumn++)
      {
        var TLVcolumn= this.TLV.Model.ColumnDataList[actualColumn];

        // Edited cells are written back from TextBackups first, so a reload keeps values the user
        // entered. CellModifiers is not reset here, so those cells are written back again on every
        // later reload.
        if (this.CellModifiers[actualColumn])
        {
          bool ignoreUserResponseValue = false;
          if (ignoreUserResponse != null)
          {
            var responseItem = ignoreUserResponse.FieldCollection.getItemByName(TLVcolumn.Attribute + "@" + TLVcolumn.SubType);
            if (responseItem != null)
            {
              bool.TryParse(responseItem.StringValue, out ignoreUserResponseValue);
            }
          }
          if (!ignoreUserResponseValue)
          {
            this.TLV.Model.UpdateFenraTraDocument(this.CurrentDocument, TLVcolumn, this.TextBackups[actualColumn]);
          }
          
        }
        // A non-empty resetCacheIndexes clears cached text and filter images only for columns
        // whose RowID is in the list. A null or empty list clears every column.
        if (resetCacheIndexes != null && resetCacheIndexes.Count > 0)
        {
          if (resetCacheIndexes.Contains(TLVcolumn.RowID))
          {
            this.TextBackups[actualColumn] = null;
            this.ColumnFilterImages.BackUpFilterImages[actualColumn] = null;
          }
        }
        else
        {
          this.TextBackups[actualColumn] = null;
          this.ColumnFilterImages.BackUpFilterImages[actualColumn] = null;
        }
        //store the TextBacksups to this.text Backups fror performance reasons and to update the cached values
        if(this.TextBackups[actualColumn]==null)
        {
          // Reading through the indexer refills a cleared slot from the document at once, so the
          // bindings raised below see fresh values.
          this.TextBackups[actualColumn] = this[actualColumn];
        }

        // A column that shows the UnlockOnSave field resets that flag, without fetching metadata,
        // when the model is not locked by the current user.
        if (TLVcolumn.Attribute == this.dCore.CDTNames.FieldName_UnlockOnSave)
        {
          UnlockOnSaveCheckDisable(true);
        }
      }
      // The checks run with skipGetMetaData true, so they use the metadata already in the
      // document.
      if (!skipCheckInstructions)
      {
        // Update CheckInstructions (IsCurrent, OutOfDate ...)
        this.ExecuteAllCheckInstructions(true);
      }

      this.OnPropertyChanged("Item[]");
      this.OnPropertyChanged("ColumnFilterImages");
      this.OnPropertyChanged("FailedCheckInstructionsSummary");
      this.OnPropertyChanged("CheckTextColumnEnabled");

      // Reset Modified flag
      this.modelModifiedWorkspace = null;
      // The workspace cache was cleared just before this, so the binding reads the flag from the
      // document again.
      this.OnPropertyChanged("WorkspaceModified");

      if (refreshCallingMethods != null)
      {
        foreach (var refreshCallingMethod in refreshCallingMethods)
        {
          switch (refreshCallingMethod)
          {
            case "":
              //seems very confusing and should never happen
              break;
            case "CheckIn":
              //seems very confusing and should never happen
              break;
            case "GetMetaData":
              //seems very confusing and should never happen
              break;
            case "ModelModified":
              //seems very confusing and be careful, this option causes to run into an endless loop of updated dialog redrawing

              //so we update in the TreeListView.cs ModelModifedHandling specialUpdate method
              break;
            case "ReviseObject":
              break;
            default:
              break;
          }
        }

      }
    }

    /// <summary>
    /// Sets the modified flag to this row and parent rows in the hierarchy.
    /// </summary>
    /// <param name="counter">Number of parent levels that should be flagged as modified</param>
    /// <param name="isDirect">Is this trigger directly from setting a value in this row</param>
    public void setModifiedParent(int counter, int disabler, bool disableCheckText = true, bool isDirect = false)
    {
      // Marks this row as workspace-modified, then climbs up to counter ancestors. Rows without
      // collaboration or the override flag ignore the flag, but the climb goes on. disabler drops
      // by one at each level; with disableCheckText false, only levels where it is still zero or
      // more get their check-text column disabled. Example: counter 2 and disabler 0 mark this row
      // and two ancestors and disable only this row's column.
      this.WorkspaceModified = true;
      if (disabler > -1)
      {
        if (!disableCheckText)
        {
          this.DisableCheckTextBoxThroughSetModifiedParent = true;
        }
        
      }
      if (counter > 0)
      {
        if (this.ParentRowData != null)
        {
          // The assignments inside the argument list pass counter-1 and disabler-1 to the parent.
          // The climb ends at a root row or when counter reaches 0.
          this.ParentRowData.setModifiedParent(counter = counter - 1,disabler = disabler - 1, disableCheckText, isDirect: false);
        }
      }
      // HasCollaboration is raised so bindings that depend on it are evaluated again after the
      // change.
      OnPropertyChanged("HasCollaboration");
    }

    /// <summary>
    /// Set this RowDataProperty if this is coming from the Model (Observer pattern)
    /// </summary>
    /// <param name="index">Index</param>
    /// <param name="value">value</param>
    public void setItem(int index, string value)
    {
      // Works like the cell setter but sets no modification flags and does not call the
      // observable. A value arriving from a linked row is therefore not passed on again.
      this.DCore.Log?.WriteDebug("");
      if (this.CurrentDocument != null)
      {
        var column = this.TLV.Model.ColumnDataList[index];
        this.TLV.Model.UpdateFenraTraDocument(this.CurrentDocument, column, value);

        this.CellModifiers[index] = true;
        this.TextBackups[index] = value;
        this.OnPropertyChanged("Item[]");
      }
    }
    /// <summary>
    /// Sets the native value of the observable with the value from the Observer
    /// </summary>
    /// <param name="observable">Observable</param>
    /// <param name="index">index position</param>
    public void ListenerUpdate(RowData observable, int index)
    {
      // Reads column index from the source row through its indexer, which may use that row's
      // cache, and stores it here with setItem. A null source is ignored.
      this.DCore.Log?.WriteDebug("");
      if (observable != null)
      {
        this.setItem(index, observable[index]);
      }
    }
    /// <summary>
    /// Sets RowHightlightStyles for every RowData
    /// </summary>
    public void SetRowHightlightStyles()
    {
      // Tries the presenter's highlight definitions in order and stops at the first that matches,
      // so earlier definitions take priority. The tested value comes from a top-level field or
      // from a field of the named structure. Any other subtype, or a missing structure, tests an
      // empty string. If nothing matches, RowHighliteStyle keeps its previous value.
      foreach (var rowHighlightStyle in this.TLV.Presenter.RowHighlightStyles)
      {
        string attributeValue = string.Empty;



        if (rowHighlightStyle.Subtype.ToLower() == "fieldcollection")
        {
          // The option is an attribute of the model
          attributeValue = this.CurrentDocument.ParameterList.FieldCollection.getItemByName2(rowHighlightStyle.Attribute);
        }
        else if ((rowHighlightStyle.Subtype.ToLower() == "structurecollection") && (!string.IsNullOrWhiteSpace(rowHighlightStyle.StructureName)))
        {
          var structure = this.CurrentDocument.ParameterList.getStructure(rowHighlightStyle.StructureName);
          if (structure != null)
          {
            attributeValue = structure.FieldCollection.getItemByName2(rowHighlightStyle.Attribute);
          }
        }
        var matchingOptionValue = rowHighlightStyle.AttributeValue.ToLower();
        bool proceed = false;
        switch (matchingOptionValue)
        {
          // xplm::stylename treats the row's attribute value as a style name and takes the first
          // definition with that StyleName. Example: an attribute value "Warning" selects the
          // style of the first definition named Warning.
          case "xplm::stylename":
            var matchingStyles = TLV.Presenter.RowHighlightStyles.Where(x => x.StyleName == attributeValue).ToList();
            if (matchingStyles.Count > 0)
            {
              this.RowHighliteStyle = matchingStyles.First().Style;
              proceed = true;
            }
            break;
          case "xplm::isnullorwhitespace":
            if (string.IsNullOrWhiteSpace(attributeValue))
            {
              this.RowHighliteStyle = rowHighlightStyle.Style;
              proceed = true;
            }
            break;
          case "xplm::isnotnullorwhitespace":
            if (!string.IsNullOrWhiteSpace(attributeValue))
            {
              this.RowHighliteStyle = rowHighlightStyle.Style;
              proceed = true;
            }
            break;
          default:
            // The default branch compares with the original AttributeValue, so the comparison is
            // case-sensitive. Only the keyword switch uses the lower-cased copy.
            if (attributeValue == rowHighlightStyle.AttributeValue)
            {
              this.RowHighliteStyle = rowHighlightStyle.Style;
              proceed = true;
            }
            break;
        }

        if (proceed)
        {
          break;
        }
      }

    }

    /// <summary>
    /// Performs a UserLockCheck.
    /// </summary>
    private bool WorkspaceModifiedUserLockCheck(bool skipGetMetaData = false)
    {
      // Passes unless the MetaData structure names a LockedBy user that is non-empty and differs
      // from the current PLM user, so an unlocked model passes. First, unless skipped,
      // collaboration rows refresh metadata: a wrapper document holding the model config and this
      // document as its only child goes to GetMetaData. This happens only when exactly one
      // connector exists, and fetch errors are swallowed.
      bool userLockCheck = true;
      CheckInstruction workspaceModifiedUserLockCheckInstruction = this.TLV.Model.CheckInstructions["WorkspaceModifiedUserLockCheck"];
      if (!skipGetMetaData && this.HasCollaboration)
      {
        CXPlmDocumentClass xplmDocument = new CXPlmDocumentClass();
        xplmDocument.ParameterList = this.TLV.Model.Config;
        xplmDocument.Children = new CXPlmDocumentCollection();
        xplmDocument.Children.Add(this.CurrentDocument);
        try
        {
          if(this.dCore.PLMConnector.Count==1)
          this.dCore.PLMConnector.First().GetMetaData(xplmDocument);
        }
        catch (Exception)
        {
        }
      }
      var lockedByField = CurrentDocument.ParameterList.getFieldFromStructureCollection(dCore.CDTNames.FieldName_LockedBy, dCore.CDTNames.StructureName_MetaData);

      if ((lockedByField != null) && (lockedByField.StringValue != string.Empty) && (lockedByField.StringValue != this.dCore.PLMUser))
      {
        userLockCheck = false;
      }
      // A failure shows a warning built from the model name, the instruction's name and its
      // message, and records the instruction under its key. A pass removes that key, so the
      // dictionary holds the latest result of each check. The checks below keep the same
      // bookkeeping.
      if (!userLockCheck)
      {
        this.dCore.WMessage(this.ModelName + " - " + workspaceModifiedUserLockCheckInstruction.Name + " - " + workspaceModifiedUserLockCheckInstruction.Message, FenraTraMessageType.WARNING);
        if (!this.FailedCheckInstructions.ContainsKey("WorkspaceModifiedUserLockCheck"))
        {
          this.FailedCheckInstructions.Add("WorkspaceModifiedUserLockCheck", workspaceModifiedUserLockCheckInstruction);
        }

      }
      else
      {
        if (this.FailedCheckInstructions.ContainsKey("WorkspaceModifiedUserLockCheck"))
        {
          this.FailedCheckInstructions.Remove("WorkspaceModifiedUserLockCheck");
        }

      }
      return userLockCheck;
    }

    /// <summary>
    /// Performs a UserLockCheck.
    /// </summary>
    private bool WorkspaceModifiedStrictUserLockCheck(bool skipGetMetaData = false)
    {
      // Stricter than the lock check above: a collaboration row passes only when LockedBy equals
      // the current user, so an unlocked model fails. Rows without collaboration pass. The
      // metadata refresh and bookkeeping follow the non-strict check.
      bool userLockCheck = false;
      CheckInstruction workspaceModifiedStrictUserLockCheckInstruction = this.TLV.Model.CheckInstructions["WorkspaceModifiedStrictUserLockCheck"];
      if (!skipGetMetaData && this.HasCollaboration)
      {
        CXPlmDocumentClass xplmDocument = new CXPlmDocumentClass();
        xplmDocument.ParameterList = this.TLV.Model.Config;

        xplmDocument.Children = new CXPlmDocumentCollection();
        xplmDocument.Children.Add(this.CurrentDocument);
        try
        {
          if(this.dCore.PLMConnector.Count==1)
            this.dCore.PLMConnector.First().GetMetaData(xplmDocument);
        }
        catch (Exception)
        {
        }
      }
      if (HasCollaboration)
      {
        var lockedByField = CurrentDocument.ParameterList.getFieldFromStructureCollection(dCore.CDTNames.FieldName_LockedBy, dCore.CDTNames.StructureName_MetaData);

        if ((lockedByField != null) && (lockedByField.StringValue == this.dCore.PLMUser))
        {
          userLockCheck = true;
        }
      }
      else
      {
        userLockCheck = true;
      }
      if (!userLockCheck)
      {
        this.dCore.WMessage(this.ModelName + " - " + workspaceModifiedStrictUserLockCheckInstruction.Name + " - " + workspaceModifiedStrictUserLockCheckInstruction.Message, FenraTraMessageType.WARNING);
        if (!this.FailedCheckInstructions.ContainsKey("WorkspaceModifiedStrictUserLockCheck"))
        {
          this.FailedCheckInstructions.Add("WorkspaceModifiedStrictUserLockCheck", workspaceModifiedStrictUserLockCheckInstruction);
        }

      }
      else
      {
        if (this.FailedCheckInstructions.ContainsKey("WorkspaceModifiedStrictUserLockCheck"))
        {
          this.FailedCheckInstructions.Remove("WorkspaceModifiedStrictUserLockCheck");
        }

      }
      return userLockCheck;
    }

    /// <summary>
    /// Performs a DatabaseRecordExistenceCheck.
    /// </summary>
    private bool DatabaseRecordExistenceCheck(bool skipGetMetaData = false)
    {
      // Fails only for collaboration rows whose document still has no MetaData structure after the
      // optional refresh. Unlike the other checks, a fetch error is shown to the user in a message
      // box.
      bool databaseRecordExistenceCheck = true;
      CheckInstruction checkInstruction = this.TLV.Model.CheckInstructions["DatabaseRecordExistenceCheck"];
      if (!skipGetMetaData && this.HasCollaboration)
      {
        CXPlmDocumentClass xplmDocument = new CXPlmDocumentClass();
        xplmDocument.ParameterList = this.TLV.Model.Config;

        xplmDocument.Children = new CXPlmDocumentCollection();
        xplmDocument.Children.Add(this.CurrentDocument);
        try
        {
          if(this.dCore.PLMConnector.Count==1)
            this.dCore.PLMConnector.First().GetMetaData(xplmDocument);
        }
        catch (Exception ex)
        {
          System.Windows.MessageBox.Show(ex.ToString());
        }
      }

      if (this.CurrentDocument.ParameterList.getStructure(dCore.CDTNames.StructureName_MetaData) == null && HasCollaboration)
      {
        databaseRecordExistenceCheck = false;
      }
      if (!databaseRecordExistenceCheck)
      {
        this.dCore.WMessage(this.ModelName + " - " + checkInstruction.Name + " - " + checkInstruction.Message, FenraTraMessageType.WARNING);
        if (!this.FailedCheckInstructions.ContainsKey("DatabaseRecordeExistenceCheck"))
        {
          this.FailedCheckInstructions.Add("DatabaseRecordeExistenceCheck", checkInstruction);
        }

      }
      else
      {
        if (this.FailedCheckInstructions.ContainsKey("DatabaseRecordeExistenceCheck"))
        {
          this.FailedCheckInstructions.Remove("DatabaseRecordeExistenceCheck");
        }

      }
      return databaseRecordExistenceCheck;
    }

    /// <summary>
    /// Performs a GetAccessCheck.
    /// </summary>
    private bool GetAccessCheck(bool skipGetMetaData = false)
    {
      // When the instruction defines PropertyName, SuccessValue and a property path,
      // ExcecuteCommonCheck decides the result. Otherwise the check fails only when the configured
      // access field of the MetaData structure reads exactly "0". A missing structure or field
      // passes.
      bool getAccessCheck = true;
      CheckInstruction checkInstruction = this.TLV.Model.CheckInstructions["GetAccessCheck"];
      if (!skipGetMetaData && this.HasCollaboration)
      {
        CXPlmDocumentClass xplmDocument = new CXPlmDocumentClass();
        xplmDocument.ParameterList = this.TLV.Model.Config;

        xplmDocument.Children = new CXPlmDocumentCollection();
        xplmDocument.Children.Add(this.CurrentDocument);
        try
        {
          if(this.dCore.PLMConnector.Count==1)
            this.dCore.PLMConnector.First().GetMetaData(xplmDocument);
        }
        catch (Exception)
        {
        }
      }

      if ((!string.IsNullOrWhiteSpace(checkInstruction.PropertyName)) && (!string.IsNullOrWhiteSpace(checkInstruction.SuccessValue) && (!string.IsNullOrWhiteSpace(checkInstruction.FenraTraPropertyPath))))
      {
        getAccessCheck = this.ExcecuteCommonCheck(checkInstruction, this.CurrentDocument);
      }
      else
      {
        var structure = CurrentDocument.ParameterList.getStructure(dCore.CDTNames.StructureName_MetaData);
        if ((structure != null))
        {
          if (structure.FieldCollection.getItemByName2(dCore.CDTNames.FieldName_GetAccessCheckAttribute) == "0")
          {
            getAccessCheck = false;
          }
        }
      }

      if (!getAccessCheck)
      {
        this.dCore.WMessage(this.ModelName + " - " + checkInstruction.Name + " - " + checkInstruction.Message, FenraTraMessageType.WARNING);
        if (!this.FailedCheckInstructions.ContainsKey("GetAccessCheck"))
        {
          this.FailedCheckInstructions.Add("GetAccessCheck", checkInstruction);
        }

      }
      else
      {
        if (this.FailedCheckInstructions.ContainsKey("GetAccessCheck"))
        {
          this.FailedCheckInstructions.Remove("GetAccessCheck");
        }

      }
      return getAccessCheck;
    }

    /// <summary>
    /// Performs a IsCurrentCheck.
    /// </summary>
    private bool IsCurrentCheck(bool skipGetMetaData = false)
    {
      // Uses the same decision rule as GetAccessCheck, but the fallback reads the configured
      // is-current attribute of the MetaData structure.
      bool isCurrentCheck = true;
        CheckInstruction checkInstruction = this.TLV.Model.CheckInstructions["IsCurrentCheck"];
      if (!skipGetMetaData && this.HasCollaboration)
      {
        CXPlmDocumentClass xplmDocument = new CXPlmDocumentClass();
        xplmDocument.ParameterList = this.TLV.Model.Config;

        xplmDocument.Children = new CXPlmDocumentCollection();
        xplmDocument.Children.Add(this.CurrentDocument);
        try
        {
          if(this.dCore.PLMConnector.Count==1)
          this.dCore.PLMConnector.First().GetMetaData(xplmDocument);
        }
        catch (Exception)
        {
        }
      }

      if ((!string.IsNullOrWhiteSpace(checkInstruction.PropertyName)) && (!string.IsNullOrWhiteSpace(checkInstruction.SuccessValue) && (!string.IsNullOrWhiteSpace(checkInstruction.FenraTraPropertyPath))))
      {
        isCurrentCheck = this.ExcecuteCommonCheck(checkInstruction, this.CurrentDocument);
      }
      else
      {
        var structure = CurrentDocument.ParameterList.getStructure(dCore.CDTNames.StructureName_MetaData);
        if ((structure != null))
        {
          if (structure.FieldCollection.getItemByName2(dCore.CDTNames.FieldName_IsCurrentCheckAttribute) == "0")
          {

            isCurrentCheck = false;
          }
        }
      }


      if (!isCurrentCheck)
      {
        this.dCore.WMessage(this.ModelName + " - " + checkInstruction.Name + " - " + checkInstruction.Message, FenraTraMessageType.WARNING);
        if (!this.FailedCheckInstructions.ContainsKey("IsCurrentCheck"))
        {
          this.FailedCheckInstructions.Add("IsCurrentCheck", checkInstruction);
        }

      }
      else
      {
        if (this.FailedCheckInstructions.ContainsKey("IsCurrentCheck"))
        {
          this.FailedCheckInstructions.Remove("IsCurrentCheck");
        }

      }
      return isCurrentCheck;
    }

    /// <summary>
    /// Performs a ModelMustNotSaveCheck.
    /// </summary>
    private bool ModelMustNotSaveCheck(bool skipGetMetaData = false)
    {
      // Fails when the top-level ModelMustNotSave field reads exactly "1". It takes
      // skipGetMetaData only because ExecuteAllCheckInstructions calls each named check with one
      // boolean argument; it fetches no metadata.
      bool modelMustNotSaveCheck = true;
      CheckInstruction checkInstruction = this.TLV.Model.CheckInstructions["ModelMustNotSaveCheck"];

      if (this.CurrentDocument.ParameterList.FieldCollection.getItemByName2("ModelMustNotSave") == "1")
      {

        modelMustNotSaveCheck = false;
      }
      if (!modelMustNotSaveCheck)
      {
        this.dCore.WMessage(this.ModelName + " - " + checkInstruction.Name + " - " + checkInstruction.Message, FenraTraMessageType.WARNING);
        if (!this.FailedCheckInstructions.ContainsKey("ModelMustNotSaveCheck"))
        {
          this.FailedCheckInstructions.Add("ModelMustNotSaveCheck", checkInstruction);
        }

      }
      else
      {
        if (this.FailedCheckInstructions.ContainsKey("ModelMustNotSaveCheck"))
        {
          this.FailedCheckInstructions.Remove("ModelMustNotSaveCheck");
        }

      }
      return modelMustNotSaveCheck;
    }

    /// <summary>
    /// Checks In the UnlockOnSave Flag
    /// </summary>
    public void UnlockOnSaveCheck(bool skipGetMetaData = false)
    {
      // When the current user holds the lock and the row is workspace-modified, UnlockOnSave is
      // set to "1" on this document and on each twin in the TwinCollection field, and the field is
      // created where missing. When the user holds the lock but the row is unmodified, nothing is
      // written. In every other case the fields are set to "0".
      if (!skipGetMetaData && this.HasCollaboration)
      {
        CXPlmDocumentClass xplmDocument = new CXPlmDocumentClass();
        xplmDocument.ParameterList = this.TLV.Model.Config;

        xplmDocument.Children = new CXPlmDocumentCollection();
        xplmDocument.Children.Add(this.CurrentDocument);
        try
        {
          if(this.dCore.PLMConnector.Count==1)
          this.dCore.PLMConnector.First().GetMetaData(xplmDocument);
        }
        catch (Exception)
        {
        }
      }
      var unlockOnSaveField = this.CurrentDocument.ParameterList.FieldCollection.getItemByName(this.dCore.CDTNames.FieldName_UnlockOnSave);
      var twinField = this.CurrentDocument.ParameterList.FieldCollection.getItemByName(this.dCore.CDTNames.FieldName_TwinCollection);
      bool lockedByUserSet = false;
      var lockedByField = CurrentDocument.ParameterList.getFieldFromStructureCollection(dCore.CDTNames.FieldName_LockedBy, dCore.CDTNames.StructureName_MetaData);
      if ((lockedByField != null) && (lockedByField.StringValue != string.Empty) && (lockedByField.StringValue == this.dCore.PLMUser))
      {
        if (System.Convert.ToBoolean(WorkspaceModified))
        {
          lockedByUserSet = true;
          if (unlockOnSaveField != null)
          {
            unlockOnSaveField.Value = "1";
          }
          else
          {
            this.CurrentDocument.ParameterList.FieldCollection.AddField(this.dCore.CDTNames.FieldName_UnlockOnSave, "1");
          }
          if (twinField != null)
          {
            // The TwinCollection value is cast to a document collection, and a value of another
            // type throws. The current document may be in its own twin list, so it is skipped by
            // reference.
            foreach (CXPlmDocument twin in (IXPlmDocumentCollection)twinField.Value)
            {
              if (twin != this.CurrentDocument)
              {
                var twinUnlockOnSaveField = twin.ParameterList.FieldCollection.getItemByName(this.dCore.CDTNames.FieldName_UnlockOnSave);
                if (twinUnlockOnSaveField != null)
                {
                  twinUnlockOnSaveField.Value = "1";
                }
                else
                {
                  twin.ParameterList.FieldCollection.AddField(this.dCore.CDTNames.FieldName_UnlockOnSave, "1");
                }
              }
            }
          }
        }
        else
        {
          return;
        }
      }

      if (!lockedByUserSet)
      {
        if (unlockOnSaveField != null)
        {
          unlockOnSaveField.Value = "0";
        }
        else
        {
          this.CurrentDocument.ParameterList.FieldCollection.AddField(this.dCore.CDTNames.FieldName_UnlockOnSave, "0");
        }
        if (twinField != null)
        {
          foreach (CXPlmDocument twin in (IXPlmDocumentCollection)twinField.Value)
          {
            if (twin != this.CurrentDocument)
            {
              var twinUnlockOnSaveField = twin.ParameterList.FieldCollection.getItemByName(this.dCore.CDTNames.FieldName_UnlockOnSave);
              if (twinUnlockOnSaveField != null)
              {
                twinUnlockOnSaveField.Value = "0";
              }
              else
              {
                twin.ParameterList.FieldCollection.AddField(this.dCore.CDTNames.FieldName_UnlockOnSave, "0");
              }
            }
          }
        }
      }
    }

    /// <summary>
    /// Resets the UnlockOnSave flag of the model and its twins if the model is not locked by the current user
    /// </summary>
    public void UnlockOnSaveCheckDisable(bool skipGetMetaData = false)
    {
      // Performs only the reset half of UnlockOnSaveCheck. When the current user does not hold the
      // lock, UnlockOnSave is set to "0" here and on the twins. When the user does hold it,
      // nothing is written, whatever the modified state.
      if (!skipGetMetaData && this.HasCollaboration)
      {
        CXPlmDocumentClass xplmDocument = new CXPlmDocumentClass();
        xplmDocument.ParameterList = this.TLV.Model.Config;

        xplmDocument.Children = new CXPlmDocumentCollection();
        xplmDocument.Children.Add(this.CurrentDocument);
        try
        {
          if(this.dCore.PLMConnector.Count==1)
          this.dCore.PLMConnector.First().GetMetaData(xplmDocument);
        }
        catch (Exception)
        {
        }
      }
      var unlockOnSaveField = this.CurrentDocument.ParameterList.FieldCollection.getItemByName(this.dCore.CDTNames.FieldName_UnlockOnSave);
      var twinField = this.CurrentDocument.ParameterList.FieldCollection.getItemByName(this.dCore.CDTNames.FieldName_TwinCollection);
      bool lockedByUserSet = false;
      var lockedByField = CurrentDocument.ParameterList.getFieldFromStructureCollection(dCore.CDTNames.FieldName_LockedBy, dCore.CDTNames.StructureName_MetaData);
      if ((lockedByField != null) && (lockedByField.StringValue != string.Empty) && (lockedByField.StringValue == this.dCore.PLMUser))
      {
        lockedByUserSet = true;
      }

      if (!lockedByUserSet)
      {
        if (unlockOnSaveField != null)
        {
          unlockOnSaveField.Value = "0";
        }
        else
        {
          this.CurrentDocument.ParameterList.FieldCollection.AddField(this.dCore.CDTNames.FieldName_UnlockOnSave, "0");
        }
        if (twinField != null)
        {
          foreach (CXPlmDocument twin in (IXPlmDocumentCollection)twinField.Value)
          {
            if (twin != this.CurrentDocument)
            {
              var twinUnlockOnSaveField = twin.ParameterList.FieldCollection.getItemByName(this.dCore.CDTNames.FieldName_UnlockOnSave);
              if (twinUnlockOnSaveField != null)
              {
                twinUnlockOnSaveField.Value = "0";
              }
              else
              {
                twin.ParameterList.FieldCollection.AddField(this.dCore.CDTNames.FieldName_UnlockOnSave, "0");
              }
            }
          }
        }
      }
    }

    /// <summary>
    /// Performs a StatusCheck.
    /// </summary>
    private bool StatusCheck(bool skipGetMetaData = false)
    {
      // For collaboration rows, fails when any TimestampComparison column's filter image is named
      // "conflict" or "older", stopping at the first such column. Rows without collaboration pass.
      // It reads ColumnFilterImages rather than the document, so those images must already be
      // computed. skipGetMetaData is there only for the reflective call.
      bool statusCheck = true;
      CheckInstruction statusCheckInstruction = this.TLV.Model.CheckInstructions["StatusCheck"];

      if (HasCollaboration)
      {
        if (this.FailedCheckInstructions.ContainsKey("StatusCheck"))
        {
          this.FailedCheckInstructions.Remove("StatusCheck");
        }
        for (var i = 0; i < this.Columncount; i++)
        {
          if (this.TLV.Model.ColumnDataList[i].Interpreter == "TimestampComparison")
          {
            var modifiedState = this.ColumnFilterImages[i].Name;
            if (modifiedState == "conflict" || modifiedState == "older")
            {
              statusCheck = false;
            }
            // Fast break on first condition
            if (!statusCheck)
              break;
          }
        }
      }
      else
      {
        statusCheck = true;
      }

      if (!statusCheck)
      {
        this.dCore.WMessage(this.ModelName + " - " + statusCheckInstruction.Name + " - " + statusCheckInstruction.Message, FenraTraMessageType.WARNING);
        if (!this.FailedCheckInstructions.ContainsKey("StatusCheck"))
        {
          this.FailedCheckInstructions.Add("StatusCheck", statusCheckInstruction);
        }

      }
      else
      {
        if (this.FailedCheckInstructions.ContainsKey("StatusCheck"))
        {
          this.FailedCheckInstructions.Remove("StatusCheck");
        }
      }
      return statusCheck;
    }

    /// <summary>
    /// Performs a common check
    /// </summary>
    private bool CommonCheck(CheckInstruction commonCheck, bool skipGetMetaData = false)
    {
      // Handles any instruction key without a method of its own: an optional metadata refresh,
      // then ExcecuteCommonCheck. Failures are recorded under the instruction's Name, not its
      // dictionary key.
      bool commonCheckSucceeded = true;

      if (!skipGetMetaData && this.HasCollaboration)
      {
        CXPlmDocumentClass xplmDocument = new CXPlmDocumentClass();
        xplmDocument.ParameterList = this.TLV.Model.Config;

        xplmDocument.Children = new CXPlmDocumentCollection();
        xplmDocument.Children.Add(this.CurrentDocument);
        try
        {
          if(this.dCore.PLMConnector.Count==1)
          this.dCore.PLMConnector.First().GetMetaData(xplmDocument);
        }
        catch (Exception)
        {
        }
      }
      commonCheckSucceeded = this.ExcecuteCommonCheck(commonCheck, this.CurrentDocument);

      if (!commonCheckSucceeded)
      {
        this.dCore.WMessage(this.ModelName + " - " + commonCheck.Name + " - " + commonCheck.Message, FenraTraMessageType.WARNING);
        if (!this.FailedCheckInstructions.ContainsKey(commonCheck.Name))
        {
          this.FailedCheckInstructions.Add(commonCheck.Name, commonCheck);
        }

      }
      else
      {
        if (this.FailedCheckInstructions.ContainsKey(commonCheck.Name))
        {
          this.FailedCheckInstructions.Remove(commonCheck.Name);
        }

      }

      return commonCheckSucceeded;
    }

    private bool ExcecuteCommonCheck(CheckInstruction checkInstruction, XPlmComDataTypes.IXPlmDocument input)
    {
      // Resolves the value with the same '|' path rules as the boolean indexer, then tests it
      // against SuccessValue as blank, non-blank or exact text. A value that cannot be found
      // counts as a pass and logs a warning. For DisableRow instructions the result is inverted: a
      // match sets IsNoEditFlag and returns failure, and no match clears it and returns a pass.
      IField xplmDocumentvalue = null;
      string[] pp = checkInstruction.FenraTraPropertyPath.Split('|');
      switch (pp[0].ToLower())
      {
        case "fieldcollection":
          xplmDocumentvalue = input.ParameterList.FieldCollection.getItemByName(checkInstruction.PropertyName);
          break;

        case "tablecollection":
        case "table":
          if (pp.Length == 3)
          {
            xplmDocumentvalue = input.ParameterList.getFieldFromTableCollection(checkInstruction.PropertyName, pp[1], System.Convert.ToInt32(pp[2]));
          }
          else if (pp.Length == 2)
          {
            xplmDocumentvalue = input.ParameterList.getFieldFromTableCollection(checkInstruction.PropertyName, pp[1], 1);
          }
          break;

        case "structurecollection":
        case "structure":
          xplmDocumentvalue = input.ParameterList.getFieldFromStructureCollection(checkInstruction.PropertyName, pp[1]);
          break;

        default:
          break;
      }

      if (xplmDocumentvalue == null)
      {
        // no proper value returned
        this.DCore.Log?.WriteWarning("Property: '" + checkInstruction.PropertyName + "' in location '" + checkInstruction.FenraTraPropertyPath + "' not found.");
        return true;
      }
      else
      {
        bool checkSucceded = false;
        //retrieve the value
        switch (checkInstruction.SuccessValue)
        {
          case "XPLM::IsNullOrWhiteSpace":
            if (string.IsNullOrWhiteSpace(xplmDocumentvalue.StringValue))
            {
              checkSucceded = true;
            }
            break;
          case "XPLM::IsNotNullOrWhiteSpace":
            if (!string.IsNullOrWhiteSpace(xplmDocumentvalue.StringValue))
            {
              checkSucceded = true;
            }
            break;
          default:
            if (xplmDocumentvalue.StringValue == checkInstruction.SuccessValue)
            {
              checkSucceded = true;
            }
            break;
        }
        // Example: a DisableRow instruction with SuccessValue "1" and a field value of "1" makes
        // the row read-only, and the caller records a failure. A value of "0" makes the row
        // editable again.
        if(checkInstruction.DisableRow)
        {
          if (checkSucceded)
          {
            this.IsNoEditFlag = true;
            return false;
          }
          else
          {
            this.IsNoEditFlag = false;
            return true;
          }
        }
        else
        {
          return checkSucceded;
        }

      }
    }

    /// <summary>
    /// Performs all check.
    /// </summary>
    public bool ExecuteAllCheckInstructions(bool skipGetMetaData = false)
    {
      // Runs the checks in the enumeration order of the model's CheckInstructions. Known keys call
      // the method of the same name by reflection, with skipGetMetaData as the only argument, so
      // renaming such a method or changing its parameters breaks the call at run time.
      // UnlockOnSaveCheck is skipped here and run by
      // TransferModelModifiedByCheckInstructionResult. Any other key runs as a common check.
      foreach (var checkInstruction in TLV.Model.CheckInstructions)
      {
        switch (checkInstruction.Key)
        {
          case "WorkspaceModifiedUserLockCheck":
            GetType().GetMethod(checkInstruction.Key, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic).Invoke(this, new object[1] { skipGetMetaData });
            break;
          case "WorkspaceModifiedStrictUserLockCheck":
            GetType().GetMethod(checkInstruction.Key, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic).Invoke(this, new object[1]{skipGetMetaData});
            break;
          case "DatabaseRecordExistenceCheck":
            GetType().GetMethod(checkInstruction.Key, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic).Invoke(this, new object[1] { skipGetMetaData });
            break;
          case "GetAccessCheck":
            GetType().GetMethod(checkInstruction.Key, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic).Invoke(this, new object[1] { skipGetMetaData });
            break;
          case "IsCurrentCheck":
            GetType().GetMethod(checkInstruction.Key, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic).Invoke(this, new object[1] { skipGetMetaData });
            break;
          case "UnlockOnSaveCheck":
            break;
          case "ModelMustNotSaveCheck":
            GetType().GetMethod(checkInstruction.Key, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic).Invoke(this, new object[1] { skipGetMetaData });
            break;
          case "StatusCheck":
            GetType().GetMethod(checkInstruction.Key, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic).Invoke(this, new object[1] { skipGetMetaData });
            break;
          default:
            this.CommonCheck(checkInstruction.Value, skipGetMetaData);
            break;
        }

      }
      // Results go to the twins before the return, so each twin row shares this row's failure
      // dictionary and no-edit flag.
      this.TransferCheckInstructionResultToTwins();
      // Returns true only when FailedCheckInstructions is empty after the run.
      if (this.FailedCheckInstructions.Count > 0)
      {
        return false;
      }
      else
      {
        return true;
      }
    }

    private void TransferCheckInstructionResultToTwins()
    {
      // Each twin in TwinCollection that has a row in FlatContent gets the same dictionary
      // instance, not a copy. Later additions or removals on either row are therefore seen by
      // both. A TwinCollection value that is not a document collection is skipped.
      var twinField = this.CurrentDocument.ParameterList.FieldCollection.getItemByName(dCore.CDTNames.FieldName_TwinCollection);
      if (twinField != null)
      {

        var twinDocuments = twinField.Value as IXPlmDocumentCollection;
        if (twinDocuments!=null)
        {
          foreach (CXPlmDocument twin in twinDocuments)
          {
            if (this.TLV.Model.FlatContent.ContainsKey(twin))
            {
              var twinRowData = this.TLV.Model.FlatContent[twin];
              twinRowData.FailedCheckInstructions = this.FailedCheckInstructions;
              twinRowData.IsNoEditFlag = this.IsNoEditFlag;              
            }
          }
        }
      }
    }
    /// <summary>
    /// Transmits the ModelModified to the ModelModifiedWorkspace only if the model is checked in and sets the status of each collectionmembet, if no previous checkins are made.
    /// </summary>
    public bool TransferModelModifiedByCheckInstructionResult(string saveMode)
    {

      // Runs all checks without fetching metadata. The checks then count as passed when every
      // recorded failure is marked IgnoreTransferModelModified. saveMode decides whether
      // ModelModifiedWorkspace is set: "1" also needs ModelModified; "2" needs nothing more; "3"
      // needs a non-blank LockedBy when that field exists, and ModelModified otherwise. "0" and
      // any other value set nothing.
      bool setModelModifiedWorkspace = false;
      try
      {
        var allChecksPass = this.ExecuteAllCheckInstructions(true);

        // should treat some exceptions
        var allRelevantChecksPass = true;
        foreach (KeyValuePair<string,CheckInstruction> failedCheckinstruction in this.FailedCheckInstructions)
        {
          if (!failedCheckinstruction.Value.IgnoreTransferModelModified)
          {
            allRelevantChecksPass = false;
            break;
          }

        }
        allChecksPass = allRelevantChecksPass;



        switch (saveMode)
        {
          case "1":
            if (System.Convert.ToBoolean(ModelModified) && allChecksPass)
            {
              setModelModifiedWorkspace = true;
            }
            break;
          case "2":

            if (allChecksPass)
            {
              setModelModifiedWorkspace = true;
            }
            break;
          case "3":
            var lockedByField = CurrentDocument.ParameterList.getFieldFromStructureCollection(DCore.CDTNames.FieldName_LockedBy, DCore.CDTNames.StructureName_MetaData);
            if (lockedByField != null)
            {
              if (!string.IsNullOrWhiteSpace(lockedByField.StringValue) && allChecksPass)
              {
                setModelModifiedWorkspace = true;
              }
            }
            else
            {
              if (System.Convert.ToBoolean(ModelModified) && allChecksPass)
              {
                setModelModifiedWorkspace = true;
              }
            }
            break;
          case "0":
            break;
          default:
            break;
        }
        if (setModelModifiedWorkspace)
        {
          // Only an existing field is written, with the integer 1. The cached
          // modelModifiedWorkspace is left alone, so WorkspaceModified returns its earlier value
          // until reloadRow clears the cache.
          var ModelModifiedWorkspaceField = this.CurrentDocument.ParameterList.FieldCollection.getItemByName(DCore.CDTNames.FieldName_ModelModifiedWorkspace);
          if (ModelModifiedWorkspaceField != null)
          {
            ModelModifiedWorkspaceField.Value = 1;
          }
          else
          {
            DCore.Log?.WriteWarning("Field ModelModifiedWorkSpace is not defined in documents FieldCollection. Transmission to ModelModifiedWorkspace is skipped.");
          }
        }

        // The unlock flags are updated only when an UnlockOnSaveCheck instruction is configured.
        // This happens after the workspace field and without fetching metadata.
        if (this.TLV.Model.CheckInstructions.ContainsKey("UnlockOnSaveCheck"))
          this.UnlockOnSaveCheck(true);
      }
      catch (Exception ex)
      {
        this.DCore.Log?.WriteError(ex.ToString());
      }
      // An error anywhere above is logged, and the flag is returned as decided up to that point.
      return setModelModifiedWorkspace;
    }


    /// <summary>
    /// Conditional("DEBUG") drops calls to this method from builds without DEBUG defined, and
    /// DebuggerStepThrough makes the debugger step over it.
    /// </summary>
    [Conditional("DEBUG")]
    [DebuggerStepThrough]
    public void DebugOutputDocumentPath()
    {

    }

    /// <summary>
    /// Puts "/" and the row's component name in front of path. Calling it for a row and then for
    /// each parent in turn builds a path such as "/Root/Sub/Part". Calls exist only in DEBUG
    /// builds.
    /// </summary>
    [Conditional("DEBUG")]
    [DebuggerStepThrough]
    public void DebugAddDocumentPathToString(RowData rowdata, ref string path)
    {
      // add this componentname to the path
      path = "/" + rowdata.CurrentDocument.ParameterList.FieldCollection.getItemByName2(dCore.CDTNames.FieldName_ComponentName) + path;
    }


    [Conditional("DEBUG")]
    [DebuggerStepThrough]
    private void VerifyPropertyName(string propertyName)
    {
      // Verify that the property name matches a real, public, instance property on this object.
      char[] trimChars = {']', '[' };
      // Trimming the brackets lets "Item[]" match the indexer, which reflection lists as a
      // property named Item. An unknown name throws only when ThrowOnInvalidPropertyName is set,
      // and only in DEBUG builds.
      propertyName = propertyName.TrimEnd(trimChars);
      foreach (var item in typeof(RowData).GetProperties())
      {
        if (item.Name == propertyName)
        {
          return;
        }
      }
      string msg = "Invalid property name: " + propertyName;

      if (this.ThrowOnInvalidPropertyName)
      {
        throw new Exception(msg);
      }
      else
      {
        return;
      }
    }

    #endregion Methods

    #region INotifyPropertyChanged Members

    /// <summary>
    /// The owning tree list view. Its Model supplies the columns, check instructions, config and
    /// FlatContent, and its Presenter supplies the highlight styles. The constructor sets it before
    /// anything reads it.
    /// </summary>
    public FenraTraUITreeListView TLV { get => tlv; set => tlv = value; }

    public RowData ThisRowdata { get; set; }

    /// <summary>
    /// Null for root rows. Instance-property writes and setModifiedParent use it to reach the
    /// parent row.
    /// </summary>
    public RowData ParentRowData { get => parentRow; set => parentRow = value; }

    public RowObserver Obst { get => RowObserver; set => RowObserver = value; }

    /// <summary>
    /// Optional link that receives this row's cell changes through ListenerUpdate and supplies the
    /// twin documents for the WorkspaceModified setter. When it is null, neither happens.
    /// </summary>
    public RowObservable Observable { get => RowObservable; set => RowObservable = value; }

    public IDisposable Unsubscriber { get => unsubscriber; set => unsubscriber = value; }

    /// <summary>
    /// Set by SetRowHightlightStyles. It keeps its previous value when no definition matches.
    /// </summary>
    public Style RowHighliteStyle { get; set; }

    #region Backups
    /// <summary>
    /// Field to store backup of images used to improve loading performance
    /// equal amount of columns as data
    /// </summary>
    public List<BitmapImage> ImageBackups { get; set; }

    /// <summary>
    /// Field to store backup of cell texts used to improve loading performance
    /// equal amount of columns as data
    /// </summary>
    public List<string> TextBackups { get; set; }

    /// <summary>
    /// To Store the infromation, if the attribute/cell has been touched
    /// </summary>
    public List<bool> CellModifiers { get; set; }
    #endregion

    /// <summary>
    /// Public access to the same core held in dCore. Replacing it changes the configured names, the
    /// log and the user that all later lookups use.
    /// </summary>
    public Core DCore
    {
      get
      {
        return this.dCore;
      }

      set
      {
        this.dCore = value;
      }
    }

    /// <summary>
    /// Event properties.
    /// </summary>
    public event PropertyChangedEventHandler PropertyChanged;

    /// <summary>
    /// Raised by the WorkspaceModified setter when the cached flag changes.
    /// </summary>
    public event EventHandler SetSelectedChanged;

    #endregion
  }
}
