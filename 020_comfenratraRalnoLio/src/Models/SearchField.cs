/*
 * Describes a searchable field: its ID, caption, queried property, value type, allowed operators,
 * config and combo box items.
 */
namespace com.fenratra.RalnoLio.Models
{
    using System.Collections.Generic;
    using XPlmComDataTypes;

    public class SearchField
    {
        public string Id { get; set; }

        public string Caption { get; set; }

        /// <summary>
        /// Starts empty. SearchCriteria uses the first entry as the default operator and as the
        /// fallback when a saved operator does not match.
        /// </summary>
        public List<SearchOperation> OperatorList { get; set; } = new List<SearchOperation>();

        public string Property { get; set; }

        public SearchFieldType Type { get; set; }

        public string ToolTip { get; set; }

        public IFieldCollection Config { get; set; }

        public IEnumerable<ComboBoxItem> ComboBoxItems { get; set; }
    }

    public enum SearchFieldType
    {
        String,
        ComboBox,
        DateTime
    }
}
