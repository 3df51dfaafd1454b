/*
 * Builds the status icon shown in a tree-list filter-image column and caches it, so each column
 * index is worked out only on its first request. The indexer looks in a cache list. On a miss it
 * starts from the "blank" image and stores that object in the cache at once. It then fills the
 * object in from the column's ColumnData. That is either a direct value match against the
 * configured FilterImages, or one of four interpreters that draw or pick images from failed
 * checks, the lock holder, stamps or copy flags. The image dictionary is shared with the tree-list
 * model, ThisRowData must be set before row-based columns are read, and lock results are reported
 * through LockStatusNotify.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Drawing;
using System.Windows;
using com.fenratra.BelteDor.TreeFilter;
using System.Reflection;

namespace com.fenratra.BelteDor.TreeListView
{
    /// <summary>
    /// The cache and ThisRowData are instance state, so one instance answers for one row's columns
    /// at a time; nothing in this class clears the cache, so a computed icon stays until the slot
    /// is reset elsewhere or the instance is replaced.
    /// </summary>
    public class ColumnFilterImages
    {
        /// <summary>
        /// Raised only from the LockedByComparison interpreter: false when the lock field is empty,
        /// true when anyone holds the lock. Because results are cached, it fires only when that
        /// column's icon is first computed for an index.
        /// </summary>
        public event EventHandler<bool> LockStatusNotify;
        Core DCore { get; set; }
        XPlmComDataTypes.IXPlmDocument ThisDocument { get; set; }
        /// <summary>
        /// Its Model supplies ColumnDataList, read with the same index the indexer receives, so
        /// column order and cache order must line up.
        /// </summary>
        FenraTraUITreeListView TLV { get; set; }
        /// <summary>
        /// Same dictionary object as the model's ColumnFilterImageCollection, keyed by image name;
        /// lookups with the [] indexer throw KeyNotFoundException when a chosen name has no entry,
        /// so configured names must exist as keys.
        /// </summary>
        internal Dictionary<string, ImageSource> FilterImageSources { get; set; }
        /// <summary>
        /// Cache with one slot per column index, where a null slot means not yet computed; the list
        /// starts empty, so slots must be added before the indexer is read or List indexing throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        internal List<FilterImage> BackUpFilterImages { get; set; }
        /// <summary>
        /// Row read by reflection in the RowData subtype and the CheckInstructions interpreter,
        /// whose FailedCheckInstructions drive the combined icon and whose TLV supplies images for
        /// CopyAction; the constructor does not set it.
        /// </summary>
        internal RowData ThisRowData { get; set; }
        /// <summary>
        /// The ref parameters are only read and copied into properties; nothing is written back to
        /// the caller's variables. FilterImageSources takes the model's dictionary itself, so both
        /// names refer to one dictionary.
        /// </summary>
        public ColumnFilterImages(ref Core dcore, ref XPlmComDataTypes.IXPlmDocument doc, ref FenraTraUITreeListView tLV)
        {
            BackUpFilterImages = new List<FilterImage>();
            FilterImageSources = tLV.Model.ColumnFilterImageCollection;
            DCore = dcore;
            ThisDocument = doc;
            TLV = tLV;
        }
        /// <summary>
        /// Returns the icon for a column index, computing it on the first request and returning the
        /// cached object on later ones.
        /// </summary>
        public FilterImage this[int index]
        {
            get
            {
                // A null slot is the only trigger for computing; any non-null slot is returned
                // unchanged.
                if (BackUpFilterImages[index] == null)
                {
                    DCore.Log?.WriteDebug("No BackUpFilterImage");
                    // Default result is the "blank" entry, which therefore must exist in the
                    // dictionary.
                    FilterImage filterImage = new FilterImage()
                    {
                        Image = FilterImageSources["blank"],
                        Name = "blank"
                    };
                    // Stored before any lookup so that every early return below still leaves the
                    // column cached; later steps change this same object, so the cached slot sees
                    // their changes.
                    BackUpFilterImages[index] = filterImage;
                    // Without a document nothing more is computed and the blank icon is returned.
                    if (ThisDocument != null)
                    {
                        bool attributeMissing = false;
                        XPlmComDataTypes.IField fieldByAttribute = null;
                        string fieldValue = string.Empty;
                        // An empty or whitespace Interpreter selects the direct value match below;
                        // any other value names an interpreter in the else branch.
                        ColumnData thisColumn = TLV.Model.ColumnDataList[index];
                        if (string.IsNullOrWhiteSpace(thisColumn.Interpreter))
                        {
                            // Each subtype only finds fieldByAttribute and fieldValue; an unknown
                            // subtype leaves both unset, so the icon stays blank.
                            switch (thisColumn.SubType)
                            {
                                case "FieldCollection":
                                    // Top-level document field named by the column's Attribute.
                                    fieldByAttribute = ThisDocument.ParameterList.FieldCollection.getItemByName(thisColumn.Attribute);
                                    if (fieldByAttribute != null)
                                    {
                                        fieldValue = fieldByAttribute.StringValue;
                                    }
                                    else
                                    {
                                        // A missing top-level field ends the computation with the
                                        // blank icon.
                                        attributeMissing = true;
                                    }
                                    break;
                                case "StructureCollection":
                                    // Two-step lookup: the structure by StructureName, then the
                                    // field inside it.
                                    XPlmComDataTypes.IStructure structureByName = ThisDocument.ParameterList.StructureCollection.getItemByName(thisColumn.StructureName);
                                    if (structureByName != null)
                                    {
                                        // A structure without the field leaves fieldByAttribute
                                        // null but attributeMissing false, so matching is skipped
                                        // and the icon also stays blank.
                                        fieldByAttribute = structureByName.FieldCollection.getItemByName(thisColumn.Attribute);
                                        if (fieldByAttribute != null)
                                        {
                                            fieldValue = fieldByAttribute.StringValue;
                                        }
                                    }
                                    else
                                    {
                                        attributeMissing = true;
                                    }
                                    break;
                                case "RowData":
                                    PropertyInfo propertyInfo = null;
                                    // Reflection on the runtime type of ThisRowData by exact
                                    // property name; if ThisRowData is null, GetType throws
                                    // NullReferenceException.
                                    propertyInfo = ThisRowData.GetType().GetProperty(thisColumn.Attribute);
                                    if (propertyInfo != null)
                                    {
                                        // An empty field object is created only so the non-null
                                        // check below lets matching run; its own value is never
                                        // read.
                                        fieldByAttribute = new XPlmComDataTypes.CFieldClass();
                                        // The as cast yields null for a property that is not a
                                        // string, and null then counts as null or whitespace in
                                        // the matching.
                                        fieldValue = propertyInfo.GetValue(ThisRowData) as string;
                                    }
                                    else
                                    {
                                        attributeMissing = true;
                                    }
                                    break;
                                default:
                                    break;
                            }
                            if (attributeMissing)
                            {
                                // jump out of "fieldByAttribute != null"
                                // because it would continue and return the first filter icon, which is not correct...
                                return filterImage;
                            }
                            // FilterImages entries are checked in order and the first one whose
                            // AttributeValue attribute fits wins; its StringValue is the image
                            // name. Entries without that attribute are skipped.
                            if (fieldByAttribute != null)
                            {
                                // Set once and never reset, which works because the loop breaks
                                // right after a match.
                                bool useFirst = false;
                                foreach (XPlmComDataTypes.IField imageField in thisColumn.FilterImages)
                                {
                                    if (imageField.Attributes.getItemByName("AttributeValue") != null)
                                    {
                                        string attributeValue = imageField.Attributes.getItemByName2("AttributeValue");
                                        // Two special tokens test emptiness; any other value must
                                        // equal fieldValue exactly, case included. Example:
                                        // entries "FENRATRA::IsNotNullOrWhiteSpace" then "X", with
                                        // fieldValue "X", pick the first entry, because order
                                        // decides.
                                        switch (attributeValue)
                                        {
                                            case "FENRATRA::IsNullOrWhiteSpace":
                                                if (string.IsNullOrWhiteSpace(fieldValue))
                                                {
                                                    useFirst = true;
                                                }
                                                break;
                                            case "FENRATRA::IsNotNullOrWhiteSpace":
                                                if (!string.IsNullOrWhiteSpace(fieldValue))
                                                {
                                                    useFirst = true;
                                                }
                                                break;
                                            default:
                                                if (attributeValue == fieldValue)
                                                {
                                                    useFirst = true;
                                                }
                                                break;
                                        }
                                        if (useFirst)
                                        {
                                            // Image and name both come from the matching entry's
                                            // StringValue, which must be a dictionary key.
                                            filterImage.Image = FilterImageSources[imageField.StringValue];
                                            filterImage.Name = imageField.StringValue;
                                            BackUpFilterImages[index] = filterImage;
                                            break;
                                        }
                                    }
                                }
                            }
                        }
                        else
                        {
                            // An interpreter name not listed falls to default and caches the blank
                            // icon.
                            switch (thisColumn.Interpreter)
                            {
                                case "CheckInstructions":
                                    PropertyInfo propertyInfo = null;
                                    // Same reflection lookup as the RowData subtype, but a missing
                                    // property does not stop matching: fieldValue stays the empty
                                    // string, so an IsNullOrWhiteSpace entry can still match.
                                    propertyInfo = ThisRowData.GetType().GetProperty(thisColumn.Attribute);
                                    if (propertyInfo != null)
                                    {
                                        fieldValue = propertyInfo.GetValue(ThisRowData) as string;
                                    }
                                    bool useFirst = false;
                                    // Matching works as in the direct path; on a match, the image
                                    // may be replaced by a picture built from the row's failed
                                    // checks.
                                    foreach (XPlmComDataTypes.IField imageField in thisColumn.FilterImages)
                                    {
                                        if (imageField.Attributes.getItemByName("AttributeValue") != null)
                                        {
                                            string attributeValue = imageField.Attributes.getItemByName2("AttributeValue");
                                            switch (attributeValue)
                                            {
                                                case "FENRATRA::IsNullOrWhiteSpace":
                                                    if (string.IsNullOrWhiteSpace(fieldValue))
                                                    {
                                                        useFirst = true;
                                                    }
                                                    break;
                                                case "FENRATRA::IsNotNullOrWhiteSpace":
                                                    if (!string.IsNullOrWhiteSpace(fieldValue))
                                                    {
                                                        useFirst = true;
                                                    }
                                                    break;
                                                default:
                                                    if (attributeValue == fieldValue)
                                                    {
                                                        useFirst = true;
                                                    }
                                                    break;
                                            }
                                            if (useFirst)
                                            {
                                                // width and height collect the size of the combined
                                                // bitmap; gap is the pixel space between two icons.
                                                int width = 0;
                                                int height = 0;
                                                int gap = 3;
                                                Bitmap outImage = null;
                                                // No failed check asks for an icon, so the
                                                // configured image of the matched entry is used.
                                                if (ThisRowData.FailedCheckInstructions.Where(x => x.Value.ShowIcon).ToList().Count == 0)
                                                {
                                                    filterImage.Image = FilterImageSources[imageField.StringValue];
                                                }
                                                else
                                                {
                                                    // More than one shown icon: they are drawn side by
                                                    // side into a new bitmap.
                                                    if (ThisRowData.FailedCheckInstructions.Where(x => x.Value.ShowIcon).ToList().Count > 1)
                                                    {
                                                        foreach (KeyValuePair<string, CheckInstruction> item in ThisRowData.FailedCheckInstructions)
                                                        {
                                                            if (item.Value.ShowIcon)
                                                            {
                                                                // Width is the sum of the shown icons' widths;
                                                                // height is the tallest shown icon.
                                                                width += item.Value.Icon.Width;
                                                                height = (item.Value.Icon.Height > height) ? item.Value.Icon.Height : height;
                                                            }
                                                        }
                                                        // Gaps are added for FailedCheckInstructions.Count -
                                                        // 1, counted over all failed checks. Example: three
                                                        // failed checks, all shown, each 16x16, give 48 +
                                                        // 2*3 = 54 by 16 pixels.
                                                        width = width + ((ThisRowData.FailedCheckInstructions.Count - 1) * gap);
                                                        outImage = new Bitmap(width, height);
                                                        // Combine images into one icon with gaps.
                                                        using (System.Drawing.Graphics g = System.Drawing.Graphics.FromImage(outImage))
                                                        {
                                                            // A transparent background keeps the gaps, and the
                                                            // area below shorter icons, see-through.
                                                            g.Clear(System.Drawing.Color.Transparent);
                                                            g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.Bicubic;
                                                            // offset is the x position of the next icon; each
                                                            // icon is drawn at its own size along the top edge,
                                                            // then the offset moves on by its width plus the
                                                            // gap.
                                                            int offset = 0;
                                                            foreach (KeyValuePair<string, CheckInstruction> item in ThisRowData.FailedCheckInstructions)
                                                            {
                                                                if (item.Value.ShowIcon)
                                                                {
                                                                    g.DrawImage(item.Value.Icon, new System.Drawing.Rectangle(offset, 0, item.Value.Icon.Width, item.Value.Icon.Height));
                                                                    offset = offset + item.Value.Icon.Width + gap;
                                                                }
                                                            }
                                                        }
                                                    }
                                                    else
                                                    {
                                                        // Exactly one shown icon: that icon's Bitmap object
                                                        // is used directly, with no drawing.
                                                        var listItem = ThisRowData.FailedCheckInstructions.Where(x => x.Value.ShowIcon).ToList();
                                                        if (listItem.Count == 1)
                                                        {
                                                            var item = listItem.First();
                                                            outImage = item.Value.Icon;
                                                        }
                                                    }
                                                    // The pixels are locked read-only and passed to
                                                    // BitmapSource.Create, which copies the buffer, so
                                                    // unlocking afterwards is fine. The order matters
                                                    // because Scan0 is valid only while the bits are
                                                    // locked. The source is declared Bgra32 whatever the
                                                    // bitmap's PixelFormat is, so each pixel is read as
                                                    // four bytes in that order.
                                                    var bitmapData = outImage.LockBits(new System.Drawing.Rectangle(0, 0, outImage.Width, outImage.Height), System.Drawing.Imaging.ImageLockMode.ReadOnly, outImage.PixelFormat);
                                                    var bitmapSource = BitmapSource.Create(bitmapData.Width, bitmapData.Height, outImage.HorizontalResolution, outImage.VerticalResolution, System.Windows.Media.PixelFormats.Bgra32, null, bitmapData.Scan0, bitmapData.Stride * bitmapData.Height, bitmapData.Stride);
                                                    outImage.UnlockBits(bitmapData);
                                                    filterImage.Image = bitmapSource;
                                                }
                                                // The name stays the matched entry's image name even
                                                // when the image shown is the combined one.
                                                filterImage.Name = imageField.StringValue;
                                                BackUpFilterImages[index] = filterImage;
                                                break;
                                            }
                                        }
                                    }
                                    break;
                                case "LockedByComparison":
                                    // Image names are found by an exact lowercase match on each
                                    // entry's StringValue and kept in lowercase, so the dictionary
                                    // needs the keys "lock", "unlock" and "lockother".
                                    string lckName = string.Empty;
                                    string unlockName = string.Empty;
                                    string lckOtherName = string.Empty;
                                    foreach (XPlmComDataTypes.IField imageField in thisColumn.FilterImages)
                                    {
                                        string lowerStrVal = imageField.StringValue.ToLower();
                                        if (lowerStrVal.Equals("lock"))
                                        {
                                            lckName = lowerStrVal;
                                        }
                                        if (lowerStrVal.Equals("unlock"))
                                        {
                                            unlockName = lowerStrVal;
                                        }
                                        if (lowerStrVal.Equals("lockother"))
                                        {
                                            lckOtherName = lowerStrVal;
                                        }
                                    }
                                    // Only FieldCollection and StructureCollection are read here;
                                    // any other subtype leaves fieldByAttribute null and the icon
                                    // blank.
                                    switch (thisColumn.SubType)
                                    {
                                        case "FieldCollection":
                                            fieldByAttribute = ThisDocument.ParameterList.FieldCollection.getItemByName(thisColumn.Attribute);
                                            // A missing top-level field only leaves
                                            // fieldByAttribute null; the result is still the blank
                                            // icon.
                                            if (fieldByAttribute == null)
                                            {
                                                break;
                                            }
                                            fieldValue = fieldByAttribute.StringValue;
                                            break;
                                        case "StructureCollection":
                                            XPlmComDataTypes.IStructure structureByName = ThisDocument.ParameterList.StructureCollection.getItemByName(thisColumn.StructureName);
                                            if (structureByName != null)
                                            {
                                                fieldByAttribute = structureByName.FieldCollection.getItemByName(thisColumn.Attribute);
                                                if (fieldByAttribute != null)
                                                {
                                                    fieldValue = fieldByAttribute.StringValue;
                                                }
                                            }
                                            else
                                            {
                                                attributeMissing = true;
                                            }
                                            break;
                                    }
                                    if (attributeMissing)
                                    {
                                        // jump out of "fieldByAttribute != null"
                                        // because it would continue and return the first filter icon, which is not correct...
                                        return filterImage;
                                    }
                                    // The icon is set only when the column's Attribute is the
                                    // configured LockedBy field name; any other attribute keeps
                                    // the blank icon and raises no event.
                                    if (fieldByAttribute != null && thisColumn.Attribute == DCore.CDTNames.FieldName_LockedBy)
                                    {
                                        // An empty value means nobody holds the lock, and
                                        // listeners receive false.
                                        if (string.IsNullOrEmpty(fieldValue))
                                        {
                                            filterImage.Image = FilterImageSources[unlockName];
                                            filterImage.Name = unlockName;
                                            LockStatusNotify?.Invoke(this, false);
                                        }
                                        else
                                        {
                                            // Compared with the current PLM user by exact string
                                            // equality: a match shows the own-lock image, anything
                                            // else the other-user image. Both raise the event with
                                            // true.
                                            if (DCore.PLMUser == fieldValue)
                                            {
                                                filterImage.Image = FilterImageSources[lckName];
                                                filterImage.Name = lckName;
                                            }
                                            else
                                            {
                                                filterImage.Image = FilterImageSources[lckOtherName];
                                                filterImage.Name = lckOtherName;
                                            }
                                            LockStatusNotify?.Invoke(this, true);
                                        }
                                    }
                                    break;
                                case "TimestampComparison":
                                    // Stamps default to 0, which also stands for a value that was
                                    // missing or failed to parse.
                                    long uploadedLongITS = 0L;
                                    long uploadedLongTS = 0L;
                                    long currentLongITS = 0L;
                                    long currentLongTS = 0L;
                                    try
                                    {
                                        string imageNameIdent = string.Empty;
                                        string imageNameUpload = string.Empty;
                                        string imageNameOlder = string.Empty;
                                        string imageNameConflict = string.Empty;
                                        // Entries are sorted by substring of the lowercased name,
                                        // so one name can fill several slots, and a later entry
                                        // overwrites an earlier one. The original casing is kept
                                        // for the dictionary lookup.
                                        foreach (XPlmComDataTypes.IField imageField in thisColumn.FilterImages)
                                        {
                                            string lowVal = imageField.StringValue.ToLower();
                                            if (lowVal.Contains("ident"))
                                            {
                                                imageNameIdent = imageField.StringValue;
                                            }
                                            if (lowVal.Contains("upload"))
                                            {
                                                imageNameUpload = imageField.StringValue;
                                            }
                                            if (lowVal.Contains("older"))
                                            {
                                                imageNameOlder = imageField.StringValue;
                                            }
                                            if (lowVal.Contains("conflict"))
                                            {
                                                imageNameConflict = imageField.StringValue;
                                            }
                                        }
                                        // All four images are required; otherwise an error is
                                        // logged and break leaves the switch, so the blank icon is
                                        // cached and returned below.
                                        if (string.IsNullOrEmpty(imageNameIdent) || string.IsNullOrEmpty(imageNameUpload) || string.IsNullOrEmpty(imageNameOlder) || string.IsNullOrEmpty(imageNameConflict))
                                        {
                                            DCore.Log.WriteError("TimestampComparison - In Dialogs.XML -> ColumnType: FilterImages with Interpreter 'TimestampComparison' : Each FilterImage Value must contain one of these strings: ident, upload, older and conflict.");
                                            break;
                                        }
                                        // Without the collaboration structure, the upload icon is
                                        // chosen, cached and returned at once, and no stamps are
                                        // read.
                                        if (ThisDocument.ParameterList.getStructure(DCore.CDTNames.StructureName_Collaboration) == null)
                                        {
                                            filterImage.Image = FilterImageSources[imageNameUpload];
                                            filterImage.Name = imageNameUpload;
                                            BackUpFilterImages[index] = filterImage;
                                            return filterImage;
                                        }
                                        // Uploaded stamps come from the collaboration structure;
                                        // current stamps come from a top-level field and the
                                        // metadata structure. TryParse leaves 0 on failure.
                                        XPlmComDataTypes.IField uploadedModelStampField = ThisDocument.ParameterList.getFieldFromStructureCollection(DCore.CDTNames.FieldName_CLB_ModelStamp, DCore.CDTNames.StructureName_Collaboration);
                                        if (uploadedModelStampField != null)
                                        {
                                            long.TryParse(uploadedModelStampField.StringValue, out uploadedLongITS);
                                        }
                                        XPlmComDataTypes.IField Timestamp = ThisDocument.ParameterList.getFieldFromStructureCollection(DCore.CDTNames.FieldName_CLB_TimeStamp, DCore.CDTNames.StructureName_Collaboration);
                                        if (Timestamp != null)
                                        {
                                            long.TryParse(Timestamp.StringValue, out uploadedLongTS);
                                        }
                                        XPlmComDataTypes.IField intermediateField  = ThisDocument.ParameterList.FieldCollection.getItemByName(DCore.CDTNames.FieldName_FILE_ModelStamp);
                                        if (intermediateField != null)
                                        {
                                            long.TryParse(intermediateField.StringValue, out currentLongITS);
                                        }
                                        XPlmComDataTypes.IField ModelTimestamp = ThisDocument.ParameterList.getFieldFromStructureCollection(DCore.CDTNames.FieldName_PLM_TimeStamp, DCore.CDTNames.StructureName_MetaData);
                                        if (ModelTimestamp != null)
                                        {
                                            long.TryParse(ModelTimestamp.StringValue, out currentLongTS);
                                        }
                                        // The comparison runs only when all four stamps are
                                        // non-zero; otherwise the icon stays blank.
                                        if (currentLongITS != 0L && currentLongTS != 0L && uploadedLongITS != 0L && uploadedLongTS != 0L)
                                        {
                                            // Decision table: both deltas 0 gives ident, only the
                                            // model stamp changed gives upload, only the timestamp
                                            // changed gives older, both changed gives conflict.
                                            // Example: current and uploaded timestamps 500 and
                                            // 500, model stamps 12 and 10, give deltas 0 and 2, so
                                            // the upload icon.
                                            long timeStampDelta = currentLongTS - uploadedLongTS;
                                            long modelStampDelta = currentLongITS - uploadedLongITS;
                                            if (timeStampDelta == 0L)
                                            {
                                                if (modelStampDelta == 0L)
                                                {
                                                    filterImage.Image = FilterImageSources[imageNameIdent];
                                                    filterImage.Name = imageNameIdent;
                                                }
                                                else
                                                {
                                                    filterImage.Image = FilterImageSources[imageNameUpload];
                                                    filterImage.Name = imageNameUpload;
                                                }
                                            }
                                            else
                                            {
                                                if (modelStampDelta == 0L)
                                                {
                                                    filterImage.Image = FilterImageSources[imageNameOlder];
                                                    filterImage.Name = imageNameOlder;
                                                }
                                                else
                                                {
                                                    filterImage.Image = FilterImageSources[imageNameConflict];
                                                    filterImage.Name = imageNameConflict;
                                                }
                                            }
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        // Any exception is logged, and the icon keeps whatever was
                                        // assigned before the failure.
                                        DCore.Log?.WriteError(ex.ToString());
                                    }
                                    break;
                                case "CopyAction":
                                    // The null-conditional chain yields null when the parameter
                                    // list, the CopyAction structure or its fields are absent;
                                    // then nothing is drawn and the blank icon is kept.
                                    XPlmComDataTypes.IFieldCollection copyActioncollection = ThisDocument?.ParameterList?.getStructure("CopyAction")?.FieldCollection;
                                    if (copyActioncollection != null)
                                    {
                                        // Images are read through the row's own tree-list model
                                        // here, not through FilterImageSources.
                                        Dictionary<string, ImageSource> ThisCachedImagesDictionary = ThisRowData.TLV.Model.ColumnFilterImageCollection;
                                        Dictionary<string, ImageSource> tempCachedImagesDictionary = new Dictionary<string, ImageSource>();
                                        // The blank image fills slots whose copy action is not
                                        // active; without it nothing is drawn and the default
                                        // stays.
                                        if (ThisCachedImagesDictionary.TryGetValue("blank", out ImageSource blankImage))
                                        {
                                            // Name and tooltip start empty and are built up by
                                            // appending.
                                            filterImage.Name = string.Empty;
                                            filterImage.ToolTip = string.Empty;
                                            foreach (XPlmComDataTypes.IField copyfield in copyActioncollection)
                                            {
                                                // A copy field counts as active when its trimmed
                                                // value is "true" in any case, or "1"; active fields
                                                // whose Name has a cached image are collected under
                                                // that name.
                                                string copyActionValue = copyfield?.StringValue?.Trim()?.ToLower();
                                                if (copyActionValue == "true" || copyActionValue == "1")
                                                {
                                                    if (ThisCachedImagesDictionary.TryGetValue(copyfield.Name, out ImageSource cachedImageSource))
                                                    {
                                                        tempCachedImagesDictionary[copyfield.Name] = cachedImageSource;
                                                    }
                                                }
                                            }
                                            List<ImageSource> transformedFilterImages = new List<ImageSource>();
                                            // One slot per configured filter image, in
                                            // configuration order, so positions stay fixed: an
                                            // inactive action leaves a blank slot instead of
                                            // shifting the others.
                                            foreach (XPlmComDataTypes.IField imageField in thisColumn.FilterImages)
                                            {
                                                string copyActionName = imageField.StringValue;
                                                if (!tempCachedImagesDictionary.TryGetValue(copyActionName, out ImageSource itemImage))
                                                {
                                                    transformedFilterImages.Add(blankImage);
                                                }
                                                else
                                                {
                                                    transformedFilterImages.Add(itemImage);
                                                    // Names are appended with no separator; for example,
                                                    // active actions "A" and "B" give the name "AB".
                                                    filterImage.Name += copyActionName;
                                                    // The CellToolTip attribute holds a message key that
                                                    // GetMessage turns into text; the tooltips of active
                                                    // actions are joined by new lines.
                                                    string toolTipKey = imageField?.Attributes?.getItemByName2("CellToolTip");
                                                    if (!string.IsNullOrWhiteSpace(toolTipKey))
                                                    {
                                                        string transformedToolTip = DCore.FenraTraUtils.GetMessage(toolTipKey);
                                                        if (!string.IsNullOrWhiteSpace(transformedToolTip))
                                                        {
                                                            filterImage.ToolTip += string.IsNullOrWhiteSpace(filterImage.ToolTip) ? string.Empty : System.Environment.NewLine;
                                                            filterImage.ToolTip += transformedToolTip;
                                                        }
                                                    }
                                                }
                                            }
                                            // When no action is active the name becomes "blank",
                                            // the same as the default.
                                            if (string.IsNullOrEmpty(filterImage.Name))
                                            {
                                                filterImage.Name = "blank";
                                            }
                                            // Set cell spacing
                                            double spacing = 4.0;
                                            // Figure size of resulting image - width will be 16*count of imags + (count-1)*spacing; height will be 16
                                            int countOfImages = thisColumn.FilterImages.Count;
                                            // Example: three configured images give 3*16 + 2*4 =
                                            // 56 by 16 pixels at 96 dpi; the count is taken from
                                            // the configuration, which also sets how many slots
                                            // are drawn.
                                            var renderTargetBitmap = new RenderTargetBitmap((int)((countOfImages * 16) + ((countOfImages - 1) * spacing)), 16, 96d, 96d, System.Windows.Media.PixelFormats.Pbgra32);
                                            var drawingVisual = new DrawingVisual();
                                            using (DrawingContext drawingContext = drawingVisual.RenderOpen())
                                            {
                                                double drawingContextStart = 0.0;
                                                foreach (ImageSource img in transformedFilterImages)
                                                {
                                                    // Each slot starts 16 + spacing further to the
                                                    // right, whatever the image's own size.
                                                    drawingContext.DrawImage(img, new Rect(drawingContextStart, 0, img.Height, img.Width));
                                                    drawingContextStart += 16.0 + spacing;
                                                }
                                            }
                                            // Rendering comes after the using block because a
                                            // DrawingVisual's content is committed only when its
                                            // DrawingContext is closed.
                                            renderTargetBitmap.Render(drawingVisual);
                                            filterImage.Image = renderTargetBitmap;
                                        }
                                    }
                                    break;
                                default:
                                    break;
                            }
                            // Every interpreter path that reaches here stores the same object in
                            // the cache again and returns it.
                            BackUpFilterImages[index] = filterImage;
                            return filterImage;
                        }
                    }
                    // Reached after the direct match path and when there is no document; the
                    // object is already in the cache.
                    return filterImage;
                }
                else
                {
                    // Cached path: the stored object itself is returned, so all callers share one
                    // instance per index.
                    DCore.Log?.WriteDebug("BackUpFilterImage Found");
                    return BackUpFilterImages[index];
                }
            }
        }
    }
}
