/*
 * Describes one result grid column from configuration. It holds which attribute the column shows,
 * its caption and width, and its edit and visibility flags. It also holds the extras some column
 * types need, such as combo box items, filter images or file extension images.
 */
namespace com.fenratra.RalnoLio.Models
{
    using System.Collections.Generic;

    public class ColumnDefinition
    {
        public string RowID { get; set; }

        public string Caption { get; set; }

        public string Tooltip { get; set; }

        public double Width { get; set; }

        public string Attribute { get; set; }

        public ColumnType Type { get; set; }

        public ColumnSubType SubType { get; set; }

        public string StructureName { get; set; }

        public bool Edit { get; set; }

        public string FilterType { get; set; }

        public IEnumerable<ComboBoxItem> ComboBoxItems { get; set; }

        public IEnumerable<FilterImage> FilterImages { get; set; }

        public string Interpreter { get; set; }

        public bool Visible { get; set; }

        public bool PropertyGrid { get; set; }

        public Dictionary<string, string> FileExtensionImagePaths { get; set; }
    }

    /// <summary>
    /// Selects how a column's value is presented, from plain text and decimals to images, check
    /// boxes and combo boxes.
    /// </summary>
    public enum ColumnType
    {
        Text,
        Decimal,
        FilterImages,
        CheckTextImage,
        Image,
        Combobox,
        Checkbox,
        CheckText
    }

    public enum ColumnSubType
    {
        FieldCollection,
        StructureCollection
    }
}
