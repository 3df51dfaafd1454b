/*
 * Holds the settings of one result tab. These cover its search limits and selection behaviour,
 * property grid use, user exit names, load options, columns, context menu, and the IDs of the
 * searches it offers.
 */
namespace com.fenratra.RalnoLio.Models
{
    using System.Collections.Generic;

    public class TabModel
    {
        public string Id { get; set; }

        public string Caption { get; set; }

        public TabType Type { get; set; }

        public string ItemType { get; set; }

        /// <summary>
        /// Initialised to an empty string, so readers get empty text instead of null when no value
        /// is configured.
        /// </summary>
        public string AutoLoad { get; set; } = string.Empty;

        public int SearchLimit { get; set; }

        public bool ShowPropertyGrid { get; set; }

        public int PropertyGridWidth { get; set; }

        public bool IsEnabled { get; set; }

        public bool IsVisible { get; set; }

        public bool AutoSearch { get; set; }

        public bool SingleSelect { get; set; }

        public bool AutoSelectFirstIfOneResult { get; set; }

        public string BeforeSearchUserExit { get; set; }

        public string AfterSearchUserExit { get; set; }

        public string BeforeLoadUserExit { get; set; }

        public IEnumerable<LoadOption> LoadOptions { get; set; }

        public IEnumerable<ColumnDefinition> ColumnDefinitions { get; set; }

        public IEnumerable<ContextMenuItem> ContextMenu { get; set; }

        public List<string> Searches { get; set; }

        public string RowIdPath { get; set;  }
    }
}
