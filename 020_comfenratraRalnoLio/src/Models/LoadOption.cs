/*
 * Holds one load option offered for a tab, with its visibility, enabled state and current value.
 * Its Type selects check box or combo box handling.
 */
namespace com.fenratra.RalnoLio.Models
{
    using System.Collections.Generic;

    public class LoadOption
    {
        public string Id { get; set; }

        public string Text { get; set; }

        public string ToolTip { get; set; }

        public bool IsVisible { get; set; }

        public bool IsEnabled { get; set; }

        public string Type { get; set; }

        public string Subtype { get; set; }

        public string StructureName { get; set; }

        public string Attribut { get; set; }

        public string Value { get; set; }

        /// <summary>
        /// Turns the current state into the value passed on. "CheckBox" gives "1" when checked and
        /// "0" otherwise, and "ComboBox" gives Value. Any other Type, including a different casing
        /// of these two, gives an empty string.
        /// </summary>
        public string OutputValue
        {
            get
            {
                var outputValue = string.Empty;

                if (this.Type == "CheckBox")
                {
                    outputValue = this.IsChecked ? "1" : "0";
                }
                else if (this.Type == "ComboBox")
                {
                    outputValue = this.Value;
                }

                return outputValue;
            }
        }

        public ComboBoxItem DefaultItem { get; set; }

        public IEnumerable<ComboBoxItem> Items { get; set; }

        public bool IsChecked { get; set; }
    }
}
