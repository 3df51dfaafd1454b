/*
 * Builds a combo box entry from a field collection, reading its ID, tooltip and caption.
 */
namespace com.fenratra.RalnoLio.Models
{
    using XPlmComDataTypes;

    public class ComboBoxItem
    {
        public ComboBoxItem(IFieldCollection config)
        {
            this.Id = config.getItemByName2("ID");
            // Falls back to the lower-case "id" key when "ID" gives an empty or whitespace value.
            if (string.IsNullOrWhiteSpace(this.Id))
            {
                this.Id = config.getItemByName2("id");
            }

            this.ToolTip = config.getItemByName2("ToolTip");
            this.Caption = config.getItemByName2("Caption");
        }

        public string Caption { get; set; }

        public string ToolTip { get; set; }

        public string Id { get; set; }
    }
}
