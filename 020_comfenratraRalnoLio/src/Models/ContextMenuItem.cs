/*
 * Describes one context menu entry read from a field collection of the dialog configuration. The
 * constructor reads the plain text values first. Four helpers then fill the user exits, the
 * callback and the hotkey from fields whose attributes carry extra settings. Each helper leaves
 * its properties at their defaults when the field or its attributes are missing, and ChildItems
 * starts empty for nested entries.
 */
namespace com.fenratra.RalnoLio.Models
{
    using System;
    using System.Collections.Generic;
    using com.fenratra.RalnoLio.Utils;
    using XPlmComDataTypes;
    using System.Windows.Input;

    public class ContextMenuItem
    {
        public ContextMenuItem(IFieldCollection config, IParameterList dialogConfig)
        {
            this.Config = config;
            this.DialogConfig = dialogConfig;
            this.Text = this.Config.getItemByName2("Text");
            this.Icon = this.Config.getItemByName2("Icon");
            // Type is upper-cased so the separator test matches regardless of case, for example
            // "Separator" or "separator".
            this.Type = this.Config.getItemByName2("Type").ToUpper();
            this.IsSeperator = this.Type == "SEPARATOR";
            this.DisableWaitCurser = ConfigResolver.StrToBool(this.Config.getItemByName2("DisableWaitCurser"));
            this.SetPreActionUserExit();
            this.SetPostActionUserExit();
            this.SetCallback();
            this.SetHotKey();
        }

        public bool IsSeperator { get; set; }

        public string Text { get; set; }

        public string Icon { get; set; }

        public string Type { get; set; }

        public string Callback { get; set; }

        public string CallbackType { get; set; }

        public string CallbackDestination { get; set; }

        public IEnumerable<string> CallbackConditions { get; set; }

        public string PreActionUserExit { get; set; }

        public string PreActionUserExitDestination { get; set; }

        public string PostActionUserExit { get; set; }

        public string PostActionUserExitDestination { get; set; }

        public Key Hotkey { get; set; }

        public IEnumerable<ModifierKeys> HotkeyModifiers { get; set; }

        public IFieldCollection Config { get; set; }

        public IParameterList DialogConfig { get; set; }

        public bool DisableWaitCurser { get; set; }

        public List<ContextMenuItem> ChildItems { get; set; } = new List<ContextMenuItem>();

        /// <summary>
        /// Parses the Hotkey value case-insensitively into a Key. If the field is absent or not a
        /// key name, Hotkey stays at its default and HotkeyModifiers stays null. Modifiers come
        /// from every attribute whose name contains "modifierkey" in any case, and a set collapses
        /// repeats. Example: value "f5" with attributes ModifierKey1 "Control" and ModifierKey2
        /// "control" gives Key.F5 with the single modifier Control, and an unparseable modifier is
        /// skipped.
        /// </summary>
        private void SetHotKey()
        {
            var hotkey = this.Config.getItemByName("Hotkey");

            if (hotkey == null)
            {
                return;
            }

            if (!Enum.TryParse(hotkey.StringValue, true, out Key key))
            {
                return;
            }

            this.Hotkey = key;

            if (hotkey.Attributes == null)
            {
                return;
            }

            var modifier = new HashSet<ModifierKeys>();
            foreach (IField attribute in hotkey.Attributes)
            {
                if (attribute.Name.ToLower().Contains("modifierkey"))
                {

                    if (Enum.TryParse(attribute.StringValue, true, out ModifierKeys modifierKey))
                    {
                        modifier.Add(modifierKey);
                    }
                }
            }

            this.HotkeyModifiers = modifier;
        }

        /// <summary>
        /// CallbackType is read even when no Callback field exists. Destination comes from the
        /// callback's attributes. Every attribute whose name starts with "Condition"
        /// (case-sensitive) adds its value to CallbackConditions in attribute order. Without
        /// attributes, CallbackConditions stays null.
        /// </summary>
        private void SetCallback()
        {
            this.CallbackType = this.Config.getItemByName2("CallbackType");
            var callbackField = this.Config.getItemByName("Callback");

            if (callbackField == null)
            {
                return;
            }

            this.Callback = callbackField.StringValue;

            if (callbackField.Attributes == null)
            {
                return;
            }

            this.CallbackDestination = callbackField.Attributes.getItemByName2("Destination");
            var conditions = new List<string>();
            foreach (IField condition in callbackField.Attributes)
            {
                string conditionValue = condition.StringValue;
                if (condition.Name.StartsWith("Condition"))
                {
                    conditions.Add(conditionValue);
                }
            }

            this.CallbackConditions = conditions;
        }

        /// <summary>
        /// Takes the post-action exit from the field value and its destination from the Destination
        /// attribute, and both stay null when the matching part is missing. SetPreActionUserExit
        /// follows the same pattern for the pre-action exit.
        /// </summary>
        private void SetPostActionUserExit()
        {
            var loUserExit = this.Config.getItemByName("PostActionUserExit");

            if (loUserExit == null)
            {
                return;
            }
            this.PostActionUserExit = loUserExit.StringValue;

            if (loUserExit.Attributes == null)
            {
                return;
            }

            this.PostActionUserExitDestination = loUserExit.Attributes.getItemByName2("Destination");
        }

        private void SetPreActionUserExit()
        {
            var loUserExit = this.Config.getItemByName("PreActionUserExit");

            if (loUserExit == null)
            {
                return;
            }

            this.PreActionUserExit = loUserExit.StringValue;

            if (loUserExit.Attributes == null)
            {
                return;
            }

            this.PreActionUserExitDestination = loUserExit.Attributes.getItemByName2("Destination");
        }
    }
}
