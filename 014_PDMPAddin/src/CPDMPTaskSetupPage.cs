/*
 * Shows one entry of a supplied menu collection in a user control: a drop-down of the entries'
 * menu strings, the chosen entry's script engine and callback in read-only boxes, and an editable
 * target format. A host calls fillData with the collection, the menu string to preselect and a
 * format. After that, each change of the drop-down refills the boxes through the selection
 * handler, which uses the collection kept in m_MenuColl. The get methods hand the current values
 * back to the host.
 */
using System;
using XPlmComConnector;
using System.Windows.Forms;

namespace PDMPAddin
{
    /// <summary>
    /// Summary description for CPDMPTaskSetupPage.
    /// </summary>
    public class CPDMPTaskSetupPage : System.Windows.Forms.UserControl
    {
        /// <summary>
        /// Kept so the selection handler can look up the entry for a newly chosen index; it is null
        /// until a fillData call stores it.
        /// </summary>
        private CPDMPMenuCollection m_MenuColl = null;

        #region class member
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.ComboBox comboBoxMenuitems;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.Label labelMethod;
        private System.Windows.Forms.TextBox textBoxMethod;
        private System.Windows.Forms.TextBox textBoxScriptengine;
        private System.Windows.Forms.Label labelScriptengine;
        private System.Windows.Forms.Label labelMenuitems;
        private System.Windows.Forms.ToolTip toolTip1;
        private System.Windows.Forms.TextBox textBoxTargetformat;
        private System.Windows.Forms.Label labelTargetFormat;
        #endregion

        public CPDMPTaskSetupPage()
        {
            // This call is required by the Windows.Forms Designer.
            InitializeComponent();
        }

        public CPDMPTaskSetupPage(object aUtil)
        {
            // This call is required by the Windows.Forms Designer.
            InitializeComponent();

            // aUtil must implement IXPlmUtilities, since the as-cast yields null otherwise and the
            // first GetMessage call would then throw; the designer captions only remain with the
            // parameterless constructor.
            XPlmComConnector.IXPlmUtilities mUtil = aUtil as XPlmComConnector.IXPlmUtilities;
            this.groupBox1.Text = mUtil.GetMessage("PDMP0076");  // group-label
            this.labelMenuitems.Text = mUtil.GetMessage("PDMP0077"); // 'menuitems'
            this.labelMethod.Text = mUtil.GetMessage("PDMP0080"); // 'method'
            this.labelScriptengine.Text = mUtil.GetMessage("PDMP0079"); // 'scriptengine'
            this.labelTargetFormat.Text = mUtil.GetMessage("PDMP0078"); // 'targetformat'

        }

        public void fillData(CPDMPMenuCollection aMenuCollection, string aActualMenuitem, string aTargetFormat)
        {
            try
            {
                // save menucollection
                m_MenuColl = aMenuCollection;

                // The collection is stored above before the drop-down is filled, because selecting
                // an item there can raise SelectedIndexChanged, whose handler reads m_MenuColl and
                // blanks the target format; that is why the target format is written last.
                // Example: entries A, B, C with aActualMenuitem "B" select index 1 and show B's
                // script engine and callback.
                fillComboBox(comboBoxMenuitems, m_MenuColl, aActualMenuitem);

                // fill textboxes
                int tIndex = this.comboBoxMenuitems.SelectedIndex;
                this.textBoxScriptengine.Text = aMenuCollection.List[tIndex].ScriptEngine;
                this.textBoxMethod.Text = aMenuCollection.List[tIndex].Callback;
                this.textBoxTargetformat.Text = aTargetFormat;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// fill wizard pages corresponding to selected index of menucollection
        /// </summary>
        /// <param name="aMenuCollection">collection of menucommands</param>
        /// <param name="aIndex">current setupindex</param>
        public void fillData(CPDMPMenuCollection aMenuCollection, int aIndex)
        {
            try
            {
                // save menucollection
                m_MenuColl = aMenuCollection;

                // fill textboxes
                this.textBoxScriptengine.Text = aMenuCollection.List[aIndex].ScriptEngine;
                this.textBoxMethod.Text = aMenuCollection.List[aIndex].Callback;
                // A change of the drop-down comes through this overload, so any target format
                // typed earlier is discarded on every selection change.
                this.textBoxTargetformat.Text = "";
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// fill combobox with menue item strings regarding menucollection
        /// </summary>
        /// <param name="aCombobox">combobox to fill</param>
        /// <param name="aMenuCollection">menucollection</param>
        private void fillComboBox(System.Windows.Forms.ComboBox aCombobox, CPDMPMenuCollection aMenuCollection, string aActualValue)
        {
            try
            {
                // first clear combobox items
                aCombobox.Items.Clear();

                // Falls back to the first entry when no menu string equals aActualValue; with
                // duplicates the last match wins because each match overwrites this value. An
                // empty list has nothing at index 0, so the selection assignment below throws.
                int tSelIndex = 0;

                // fill combobox with list of menuitems
                foreach (CPDMPMenu tMethod in aMenuCollection.List)
                {
                    aCombobox.Items.Add(tMethod.MenuString);
                    if (tMethod.MenuString == aActualValue)
                        tSelIndex = aCombobox.Items.Count - 1;

                }

                aCombobox.Update();

                // select actual item
                aCombobox.SelectedIndex = tSelIndex;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// MenuItemTooltip goes to the drop-down, ScriptengineToolTip to the script engine box and
        /// MethodListTooltip to the method box; the target format box gets no tooltip.
        /// </summary>
        public void fillTooltips(string MethodListTooltip, string ScriptengineToolTip, string MenuItemTooltip)
        {
            this.toolTip1.SetToolTip(this.comboBoxMenuitems, MenuItemTooltip);
            this.toolTip1.SetToolTip(this.textBoxScriptengine, ScriptengineToolTip);
            this.toolTip1.SetToolTip(this.textBoxMethod, MethodListTooltip);
        }

        public string getMethod()
        {
            return this.textBoxMethod.Text;
        }

        public string getScriptengine()
        {
            return this.textBoxScriptengine.Text;
        }

        public string getMenuItem()
        {
            // SelectedItem is null until fillData has selected an entry, so calling this earlier
            // throws.
            return this.comboBoxMenuitems.SelectedItem.ToString();
        }

        public string getTargetFormat()
        {
            return this.textBoxTargetformat.Text;
        }
        private void comboBoxMethods_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            // Wired to the drop-down's SelectedIndexChanged; it depends on m_MenuColl having been
            // stored by fillData first.
            fillData(m_MenuColl, comboBoxMenuitems.SelectedIndex);
        }


        #region Component Designer generated code
        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null) 
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            this.comboBoxMenuitems = new System.Windows.Forms.ComboBox();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.labelMethod = new System.Windows.Forms.Label();
            this.textBoxMethod = new System.Windows.Forms.TextBox();
            this.textBoxScriptengine = new System.Windows.Forms.TextBox();
            this.labelScriptengine = new System.Windows.Forms.Label();
            this.labelMenuitems = new System.Windows.Forms.Label();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.labelTargetFormat = new System.Windows.Forms.Label();
            this.textBoxTargetformat = new System.Windows.Forms.TextBox();
            this.groupBox1.SuspendLayout();
            this.SuspendLayout();
            // 
            // comboBoxMenuitems
            // 
            this.comboBoxMenuitems.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxMenuitems.FormattingEnabled = true;
            this.comboBoxMenuitems.Location = new System.Drawing.Point(132, 45);
            this.comboBoxMenuitems.Name = "comboBoxMenuitems";
            this.comboBoxMenuitems.Size = new System.Drawing.Size(297, 21);
            this.comboBoxMenuitems.TabIndex = 1;
            this.comboBoxMenuitems.SelectedIndexChanged += new System.EventHandler(this.comboBoxMethods_SelectedIndexChanged);
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.textBoxTargetformat);
            this.groupBox1.Controls.Add(this.labelTargetFormat);
            this.groupBox1.Controls.Add(this.labelMethod);
            this.groupBox1.Controls.Add(this.textBoxMethod);
            this.groupBox1.Controls.Add(this.textBoxScriptengine);
            this.groupBox1.Controls.Add(this.labelScriptengine);
            this.groupBox1.Controls.Add(this.labelMenuitems);
            this.groupBox1.Controls.Add(this.comboBoxMenuitems);
            this.groupBox1.Location = new System.Drawing.Point(32, 30);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(455, 178);
            this.groupBox1.TabIndex = 2;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "Converter Configuration";
            // 
            // labelMethod
            // 
            this.labelMethod.AutoSize = true;
            this.labelMethod.Location = new System.Drawing.Point(18, 145);
            this.labelMethod.Name = "labelMethod";
            this.labelMethod.Size = new System.Drawing.Size(43, 13);
            this.labelMethod.TabIndex = 6;
            this.labelMethod.Text = "Method";
            // 
            // textBoxMethod
            // 
            this.textBoxMethod.Location = new System.Drawing.Point(132, 142);
            this.textBoxMethod.Name = "textBoxMethod";
            this.textBoxMethod.ReadOnly = true;
            this.textBoxMethod.Size = new System.Drawing.Size(295, 20);
            this.textBoxMethod.TabIndex = 5;
            // 
            // textBoxScriptengine
            // 
            this.textBoxScriptengine.Location = new System.Drawing.Point(132, 111);
            this.textBoxScriptengine.Name = "textBoxScriptengine";
            this.textBoxScriptengine.ReadOnly = true;
            this.textBoxScriptengine.Size = new System.Drawing.Size(296, 20);
            this.textBoxScriptengine.TabIndex = 4;
            // 
            // labelScriptengine
            // 
            this.labelScriptengine.AutoSize = true;
            this.labelScriptengine.Location = new System.Drawing.Point(18, 114);
            this.labelScriptengine.Name = "labelScriptengine";
            this.labelScriptengine.Size = new System.Drawing.Size(66, 13);
            this.labelScriptengine.TabIndex = 3;
            this.labelScriptengine.Text = "Scriptengine";
            // 
            // labelMenuitems
            // 
            this.labelMenuitems.AutoSize = true;
            this.labelMenuitems.Location = new System.Drawing.Point(18, 48);
            this.labelMenuitems.Name = "labelMenuitems";
            this.labelMenuitems.Size = new System.Drawing.Size(58, 13);
            this.labelMenuitems.TabIndex = 2;
            this.labelMenuitems.Text = "Menuitems";
            // 
            // labelTargetFormat
            // 
            this.labelTargetFormat.AutoSize = true;
            this.labelTargetFormat.Location = new System.Drawing.Point(18, 83);
            this.labelTargetFormat.Name = "labelTargetFormat";
            this.labelTargetFormat.Size = new System.Drawing.Size(67, 13);
            this.labelTargetFormat.TabIndex = 7;
            this.labelTargetFormat.Text = "Targetformat";
            // 
            // textBoxTargetformat
            // 
            this.textBoxTargetformat.Location = new System.Drawing.Point(132, 80);
            this.textBoxTargetformat.Name = "textBoxTargetformat";
            this.textBoxTargetformat.Size = new System.Drawing.Size(295, 20);
            this.textBoxTargetformat.TabIndex = 8;
            // 
            // CPDMPTaskSetupPage
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.groupBox1);
            this.Name = "CPDMPTaskSetupPage";
            this.Size = new System.Drawing.Size(519, 359);
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion
    }
}
