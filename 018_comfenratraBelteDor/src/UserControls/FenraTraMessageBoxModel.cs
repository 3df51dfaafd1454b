/*
 * Turns a named transaction's parameter list into a message-box description: a title, text and
 * image path, plus lists of buttons, combo or radio groups and check boxes, and reads the user's
 * picks back afterwards. GetModelFromTransaction fetches the parameter list and then fills each
 * list from its own table, with combo and radio groups loading their items from a second table
 * named in each row. Boolean flags are parsed leniently, so a missing or malformed value becomes
 * false. After the dialog has set selection state on the objects, CheckBoxSelection and
 * ComboBoxSelection collect the chosen entries.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using XPlmComConnector;
using XPlmComDataTypes;
using System.Windows.Controls;
using System.Windows;

namespace com.fenratra.BelteDor.UserControls
{
    /// <summary>
    /// Holds the message-box description and the user's choices; each list stays null until its
    /// table is found in the parameter list.
    /// </summary>
    public class FenraTraMessageBoxModel
    {
        public string Title { get; set; }
        public string Text { get; set; }
        public string ImagePath { get; set; }
        public List<MessageBoxButton> ButtonList { get; set; }
        public List<ComboRadioBox> ComboRadioBoxList { get; set; }
        public List<MessageBoxCheckBox> CheckBoxesList { get; set; }
        public MessageBoxButton SelectedButton { get; set; }

        /// <summary>
        /// Returns only the check boxes whose IsSelected is true, or null when no CheckBoxes table
        /// was loaded, so callers must tell "no table" apart from "nothing ticked".
        /// </summary>
        public List<MessageBoxCheckBox> CheckBoxSelection
        {
            get
            {
                if (CheckBoxesList != null)
                {
                    return CheckBoxesList.Where(x => x.IsSelected).ToList();
                }
                else
                    return null;
            }
        }

        /// <summary>
        /// Builds one flat list of chosen items. Radio groups add their checked items directly, and
        /// combo boxes add a new item built from the WPF ComboBoxItem in SelectedComboBoxItem, with
        /// Tag as ID and Content as Text. Radio picks always come before combo picks, whatever the
        /// group order: groups [combo A picks "x", radio B checks "y"] give ["y", "x"].
        /// </summary>
        public List<ComboRadioBoxItem> ComboBoxSelection
        {
            get
            {
                // Combo picks are gathered here first and converted only after the loop, which is
                // why they end up after the radio picks.
                List<ComboBoxItem> selectedComboBoxItemss = new List<ComboBoxItem>();

                List<ComboRadioBoxItem> temp = new List<ComboRadioBoxItem>();

                if (ComboRadioBoxList == null)
                {
                    return null;
                }
                else
                {
                    foreach (ComboRadioBox c in ComboRadioBoxList)
                    {
                        if (c.Type == FenraTraMessageBox.comboRadioType.ComboBox)
                        {
                            selectedComboBoxItemss.Add(c.SelectedComboBoxItem);
                        }
                        else if (c.Type == FenraTraMessageBox.comboRadioType.RadioButtons)
                        {
                            foreach (ComboRadioBoxItem l in c.ComboRadioBoxItemLists)
                            {
                                if (l.IsRadioButtonChecked == true)
                                {
                                    temp.Add(l);
                                }
                            }
                        }
                    }

                    // The Tag and Content of each selected ComboBoxItem are cast to string, so
                    // they must have been filled with strings when the item was built.
                    foreach (ComboBoxItem cbox in selectedComboBoxItemss)
                    {
                        var tag = (string)cbox.Tag;
                        var content = (string)cbox.Content;

                        ComboRadioBoxItem nc = new ComboRadioBoxItem(tag, content, true, true);
                        temp.Add(nc);
                    }
                    return temp;
                }
            }
        }

        /// <summary>
        /// Loads the model from the named transaction file and alias through the PLM utility. If no
        /// parameter list comes back, the method returns and every property keeps its earlier
        /// value.
        /// </summary>
        public void GetModelFromTransaction(string transactionFileName, string aliasName, object pDisp)
        {
            try
            {
                IXPlmUtilities PlmUtility = new CXPlmUtilitiesClass();

                IParameterList para = PlmUtility.GetXmlParameterList(transactionFileName, aliasName, pDisp);

                if (para == null)
                    return;

                this.Title = para.FieldCollection.getItemByName2("Title");
                this.Text = para.FieldCollection.getItemByName2("Text");
                this.ImagePath = para.FieldCollection.getItemByName2("ImagePath");

                // Each of these reads its own table and does nothing if that table is absent, so
                // any mix of buttons, groups and check boxes can be described.
                getButtons(para);
                getComboRadioBoxes(para);
                getCheckBoxes(para);
            }
            catch (Exception)
            {
                throw;
            }
        } 

        /// <summary>
        /// Builds ButtonList from the "Buttons" table, one button per row.
        /// </summary>
        private void getButtons(IParameterList para)
        {
            ITable buttons = para.getTable("Buttons");

            if (buttons == null)
                return;

            ButtonList = new List<MessageBoxButton>();
            foreach (IFieldCollection fc in buttons.FieldCollectionTable)
            {
                var id = fc.getItemByName2("ID");
                var text = fc.getItemByName2("Text");
                var style = fc.getItemByName2("Style");
                // Only the exact style "primary" yields the primary colour. Any other value,
                // including "tertiary", an unknown one or a missing one, falls to secondary.
                FenraTraMessageBox.buttonColorStyle s_color = FenraTraMessageBox.buttonColorStyle.primary;
                switch (style)
                {
                    case "primary":
                        s_color = FenraTraMessageBox.buttonColorStyle.primary;
                        break;
                    case "secondary":
                        s_color = FenraTraMessageBox.buttonColorStyle.secondary;
                        break;
                    case "tertiary":
                        s_color = FenraTraMessageBox.buttonColorStyle.secondary;
                        break;
                    default:
                        s_color = FenraTraMessageBox.buttonColorStyle.secondary;
                        break;
                }

                // These flags start false, unlike the constructor defaults of visible and enabled.
                // A row whose IsVisible is missing or reads "yes" gives a hidden button, while
                // "True" or "true" parse as true.
                bool isVisible = false, isEnabled = false, isDefault = false;
                if (bool.TryParse(fc.getItemByName2("IsVisible"), out bool isVisibleTemp))
                {
                    isVisible = isVisibleTemp;
                }

                if (bool.TryParse(fc.getItemByName2("IsEnabled"), out bool isEnabledTemp))
                {
                    isEnabled = isEnabledTemp;
                }

                if (bool.TryParse(fc.getItemByName2("IsDefault"), out bool isDefaultTemp))
                {
                    isDefault = isDefaultTemp;
                }

                ButtonList.Add(new MessageBoxButton(id, text, s_color, isVisible, isEnabled, isDefault));
            }
        }

        /// <summary>
        /// Builds ComboRadioBoxList from the "ComboRadioBoxes" table. Each row names, in
        /// TableReference, another table holding its items.
        /// </summary>
        private void getComboRadioBoxes(IParameterList para)
        {
            ITable comboRadioBoxes = para.getTable("ComboRadioBoxes");

            if (comboRadioBoxes == null)
                return;

            ComboRadioBoxList = new List<ComboRadioBox>();

            foreach (IFieldCollection fc in comboRadioBoxes.FieldCollectionTable)
            {
                var id = fc.getItemByName2("ID");
                var text = fc.getItemByName2("Text");
                var type = fc.getItemByName2("Type");
                // A Type other than "ComboBox" or "RadioButtons" leaves the group as a combo box.
                FenraTraMessageBox.comboRadioType s_type = FenraTraMessageBox.comboRadioType.ComboBox;
                var tableReference = fc.getItemByName2("TableReference");
                var comboRadioBoxItemLists = getComboRadioBoxItems(para, tableReference);
                ComboRadioBoxItem selectedItem = null;
                bool isEnabled = false;
                bool isVisible = false;

                switch (type)
                {
                    case "ComboBox":
                        s_type = FenraTraMessageBox.comboRadioType.ComboBox;
                        break;
                    case "RadioButtons":
                        s_type = FenraTraMessageBox.comboRadioType.RadioButtons;
                        break;
                }

                if (bool.TryParse(fc.getItemByName2("IsEnabled"), out bool isEnabledTemp))
                {
                    isEnabled = isEnabledTemp;
                }

                if (bool.TryParse(fc.getItemByName2("IsVisible"), out bool isVisibleTemp))
                {
                    isVisible = isVisibleTemp;
                }

                // Every item whose ID equals the row's SelectedItemID is taken, so with duplicate
                // IDs the last one wins. With no match the group has no preselected item.
                foreach (var item in comboRadioBoxItemLists)
                {
                    if (item.ID == fc.getItemByName2("SelectedItemID"))
                    {
                        selectedItem = item;
                    }

                }
                ComboRadioBoxList.Add(new ComboRadioBox(id, text, s_type, comboRadioBoxItemLists, selectedItem, isVisible, isEnabled));
            }
        }

        /// <summary>
        /// Builds CheckBoxesList from the "CheckBoxes" table. Missing or unparseable IsVisible,
        /// IsEnabled and IsSelected values become false.
        /// </summary>
        private void getCheckBoxes(IParameterList para)
        {
            ITable checkBoxes = para.getTable("CheckBoxes");

            if (checkBoxes == null)
                return;

            CheckBoxesList = new List<MessageBoxCheckBox>();
            foreach (IFieldCollection fc in checkBoxes.FieldCollectionTable)
            {
                var id = fc.getItemByName2("ID");
                var text = fc.getItemByName2("Text");

                bool isVisible = false;
                bool isEnabled = false;
                bool isSelected = false;

                if (bool.TryParse(fc.getItemByName2("IsVisible"), out bool isVisibleTemp))
                {
                    isVisible = isVisibleTemp;
                }

                if (bool.TryParse(fc.getItemByName2("IsEnabled"), out bool isEnabledTemp))
                {
                    isEnabled = isEnabledTemp;
                }

                if (bool.TryParse(fc.getItemByName2("IsSelected"), out bool isSelectedTemp))
                {
                    isSelected = isSelectedTemp;
                }

                CheckBoxesList.Add(new MessageBoxCheckBox(id, text, isVisible, isEnabled, isSelected));
            }
        }

        /// <summary>
        /// Reads the item table named by tableReference into ComboRadioBoxItem objects. Visibility
        /// and enabled flags follow the same false-by-default parsing as above.
        /// </summary>
        private List<ComboRadioBoxItem> getComboRadioBoxItems(IParameterList para, string tableReference)
        {
            List<ComboRadioBoxItem> comboRadioItems = new List<ComboRadioBoxItem>();
            ITable comboRadioBoxItemLists = para.getTable(tableReference);

            // When the referenced table is missing, the group still gets one visible, enabled
            // placeholder item with ID "0" and text "null" rather than an empty list.
            if (comboRadioBoxItemLists == null)
            {
                List<ComboRadioBoxItem> notFoundComboRadioItem = new List<ComboRadioBoxItem>();
                ComboRadioBoxItem nc = new ComboRadioBoxItem("0", "null", true, true);
                notFoundComboRadioItem.Add(nc);
                return notFoundComboRadioItem;
            }

            comboRadioItems = new List<ComboRadioBoxItem>();
            foreach (IFieldCollection fc in comboRadioBoxItemLists.FieldCollectionTable)
            {
                var id = fc.getItemByName2("ID");
                var text = fc.getItemByName2("Text");

                bool isVisible = false;
                bool isEnabled = false;

                if (bool.TryParse(fc.getItemByName2("IsVisible"), out bool isVisibleTemp))
                {
                    isVisible = isVisibleTemp;
                }

                if (bool.TryParse(fc.getItemByName2("IsEnabled"), out bool isEnabledTemp))
                {
                    isEnabled = isEnabledTemp;
                }

                comboRadioItems.Add(new ComboRadioBoxItem(id, text, isVisible, isEnabled));
            }
            return comboRadioItems;
        }
    }

    /// <summary>
    /// One button of the message box. The constructor makes a button visible and enabled by
    /// default, but the parser passes explicit values.
    /// </summary>
    public class MessageBoxButton
    {
        public MessageBoxButton(string id, string text, FenraTraMessageBox.buttonColorStyle style = FenraTraMessageBox.buttonColorStyle.primary, bool isVisible = true, bool isEnabled = true, bool isDefault = false)
        {
            this.ID = id;
            this.Text = text;
            this.Style = style;
            this.IsVisible = isVisible;
            this.IsEnabled = isEnabled;
            this.IsDefault = isDefault;
        }
        public string ID { get; set; }
        public string Text { get; set; }
        public com.fenratra.BelteDor.UserControls.FenraTraMessageBox.buttonColorStyle Style { get; set; }
        public bool IsVisible { get; set; }
        public bool IsEnabled { get; set; }
        public bool IsDefault { get; set; }
    }

    /// <summary>
    /// One combo-box or radio-button group. SelectedItem is the preselection taken from the data,
    /// while SelectedComboBoxItem is the WPF item whose Tag and Content ComboBoxSelection reads.
    /// Nothing in this class assigns SelectedComboBoxItem.
    /// </summary>
    public class ComboRadioBox
    {
        public ComboRadioBox(string id, string text, FenraTraMessageBox.comboRadioType type, List<ComboRadioBoxItem> comboRadioBoxItemLists, ComboRadioBoxItem selectedItem, bool isVisible = true, bool isEnabled = true)
        {
            this.ID = id;
            this.Text = text;
            this.Type = type;
            this.ComboRadioBoxItemLists = comboRadioBoxItemLists;
            this.SelectedItem = selectedItem;
            this.IsVisible = isVisible;
            this.IsEnabled = isEnabled;
        }
        public string ID { get; set; }
        public string Text { get; set; }
        public FenraTraMessageBox.comboRadioType Type { get; set; }
        public List<ComboRadioBoxItem> ComboRadioBoxItemLists { get; set; }
        public ComboRadioBoxItem SelectedItem { get; set; }
        public ComboBoxItem SelectedComboBoxItem { get; set; }
        public bool IsEnabled { get; set; }
        public bool IsVisible { get; set; }
    }

    public class MessageBoxCheckBox
    {
        public MessageBoxCheckBox(string id, string text, bool isVisible = true, bool isEnabled = true, bool isSelected = false)
        {
            this.ID = id;
            this.Text = text;
            this.IsVisible = isVisible;
            this.IsEnabled = isEnabled;
            this.IsSelected = isSelected;
        }
        public string ID { get; set; }
        public string Text { get; set; }
        public bool IsVisible { get; set; }
        public bool IsEnabled { get; set; }
        public bool IsSelected { get; set; }
    }

    /// <summary>
    /// One entry of a combo or radio group. IsRadioButtonChecked is not set by the constructor and
    /// starts false; ComboBoxSelection reads it for radio groups.
    /// </summary>
    public class ComboRadioBoxItem
    {
        public ComboRadioBoxItem(string id, string text, bool isVisible = true, bool isEnabled = true)
        {
            this.ID = id;
            this.Text = text;
            this.IsVisible = isVisible;
            this.IsEnabled = isEnabled;
        }
        public string ID { get; set; }
        public string Text { get; set; }
        public bool IsVisible { get; set; }
        public bool IsEnabled { get; set; }
        public bool IsRadioButtonChecked { get; set; }
    }
}
