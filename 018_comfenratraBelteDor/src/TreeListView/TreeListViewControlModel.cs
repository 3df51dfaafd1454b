/*
 * Plain data holders for cell highlighting: a condition with its name, value, operator and
 * interpreter settings, and a named highlight style whose colours and font weight are kept as
 * text.
 */
using Telerik.Windows.Controls;
using System.Collections.Generic;

namespace com.fenratra.BelteDor.TreeListView
{
    public class CellHighlightStyleCondition
    {
        public string Name { get; set; }

        public string Value { get; set; }

        public string Operator { get; set; }

        public string Interpreter { get; set; }

        /// <summary>
        /// Both dictionaries are created once and have no setter, so callers fill them in place
        /// rather than replace them.
        /// </summary>
        public Dictionary<string, string> InterpreterParameters { get; } = new Dictionary<string, string>();

        public Dictionary<string, System.Windows.Style> Styles { get; } = new Dictionary<string, System.Windows.Style>();
    }

    public class HighlightStyle
    {
        public string Name { get; set; }

        public string Foreground { get; set; }

        public string Background { get; set; }

        public string FontWeight { get; set; }
    }
}
