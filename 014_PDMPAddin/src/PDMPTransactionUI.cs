/*
 * Maintains transaction definitions kept in vault dictionaries through a dialog. A global
 * dictionary named by m_GlobalDicName holds one entry per imported transaction file, keyed by its
 * file name. Each file also gets its own vault dictionary of that name, mapping every
 * transaction's alias to the transaction's reindented XML. The combo box lists the global entries;
 * picking one makes fillListbox load its aliases and set m_TransDic, and picking an alias shows
 * its XML colored by CPDMPXmlColorFormatter. Edits are checked for well-formed XML before being
 * written back, and whole files can be added from disk or removed.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using EPDM.Interop.epdm;
using System.Xml;
using System.IO;
using System.Reflection;
using XPlmComConnector;

namespace PDMPAddin
{
    /// <summary>
    /// Summary description for CPDMPTransactionUI.
    /// </summary>
    public class CPDMPTransactionUI : System.Windows.Forms.Form
    {
        #region class variables
        private CPDMPLogging m_Log = null;
        /// <summary>
        /// Vault handed in by the caller; when it is null, init skips all dictionary work and the
        /// dialog stays empty.
        /// </summary>
        private IEdmVault5 m_Vault = null;
        private IEdmDictionary5 m_GlobalDic = null;
        private string m_GlobalDicName = "Dictionaries";
        /// <summary>
        /// Dictionary of the file currently chosen in the combo box; fillListbox sets or clears it,
        /// and the list box and update handlers read and write through it.
        /// </summary>
        private IEdmDictionary5 m_TransDic = null;
        #endregion

        #region dialog controls
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.GroupBox groupBox2;
        private System.Windows.Forms.Button buttonClearTextbox;
        private System.Windows.Forms.Button buttonUpdateTransaction;
        private System.Windows.Forms.Label labelKey;
        private System.Windows.Forms.RichTextBox richTextBoxValues;
        private System.Windows.Forms.ListBox listBoxKeys;
        private System.Windows.Forms.Button buttonAdd;
        private System.Windows.Forms.ComboBox comboBoxDics;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.Button buttonRemoveDic;
        private System.Windows.Forms.ToolTip toolTip1;
        private System.Windows.Forms.Label labelReportTransactions;
        private System.Windows.Forms.Label labelReportDics;
        #endregion

        public CPDMPTransactionUI(CPDMPLogging pLog, IEdmVault5 pVault)
        {
            // This call is required by the Windows.Forms Designer.
            InitializeComponent();

            // Both fields are set before init runs, because init logs through m_Log and opens
            // dictionaries through m_Vault.
            m_Log = pLog;
            m_Vault = pVault;

            // init...
            init();

        }

        private void init()
        {
            MethodBase m = null;
            try
            {
                m = MethodBase.GetCurrentMethod();
                m_Log.logStart(m, 3);

                // The true argument to GetDictionary asks the vault to create the global
                // dictionary when it is missing. An empty one then gets an entry with empty key
                // and value, which appears as a blank combo item and is left out of the file
                // count.
                if (m_Vault != null)
                {
                    // get global pdmp-dictionary
                    m_GlobalDic = m_Vault.GetDictionary(m_GlobalDicName, true);

                    // at least there must be one entry
                    if (m_GlobalDic.StringGetFirstPosition().IsNull)
                        m_GlobalDic.StringSetAt("", "");

                    m_Log.log(3, "fill combobox");
                    fillCombobox();
                }
            }
            catch (Exception ex)
            {
                m_Log.log(3, ex);
                // The exception is logged and rethrown to the constructor's caller, while the
                // finally block still writes the end entry.
                throw;
            }
            finally
            {
                m_Log.logEnd(3);
            }
        }

        /// <summary>
        /// fill combobox with dictionary names 
        /// </summary>
        private void fillCombobox()
        {
            try
            {
                string text = "";
                comboBoxDics.Items.Clear();

                // fill combobox with dicnames
                if (m_GlobalDic != null)
                {
                    // iterate throug the dictionary
                    string tKey = "";
                    string tValue = "";
                    // StringGetNextAssoc reads the entry at tPos and moves tPos on; the loop stops
                    // once the position turns null.
                    IEdmPos5 tPos = m_GlobalDic.StringGetFirstPosition();
                    while (!tPos.IsNull)
                    {
                        m_GlobalDic.StringGetNextAssoc(tPos, out tKey, out tValue);
                        comboBoxDics.Items.Add(tKey);
                    }

                    // select null if nonempty
                    if (comboBoxDics.Items.Count > 0)
                        comboBoxDics.SelectedIndex = -1;
                    // Dropping the selection just above raises SelectedIndexChanged when an item
                    // had been selected, which clears the list box and m_TransDic; the edit text
                    // is then blanked as well.
                    comboBoxDics.Text = "";

                    // set label
                    if ((comboBoxDics.Items.Count - 1) == 1)
                        text = string.Format("{0} file exist", Convert.ToString(comboBoxDics.Items.Count - 1));
                    else
                        text = string.Format("{0} files exist", Convert.ToString(comboBoxDics.Items.Count - 1));

                    // The count leaves out one item for the placeholder entry added by init. A
                    // placeholder plus two files gives 3 items and "2 files exist", and exactly
                    // one file gets the singular wording.
                    labelReportDics.Text = text;
                }

            }
            catch (Exception)
            {
                throw;
            }

        }

        /// <summary>
        /// handles click-event on clearbutton
        /// clear textbox
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void buttonClear_Click(object sender, System.EventArgs e)
        {
            try
            {
                labelKey.Text = "";
                richTextBoxValues.Clear();
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// handles clicked-event on addbutton
        /// opens a file dialog and adds transaction to the dictionary
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void buttonAdd_Click(object sender, System.EventArgs e)
        {
            try
            {
                // The XPlmRootDir environment variable must be set; the file dialog starts in its
                // xml subfolder, and without the variable only a message is shown.
                string tXmlpath = System.Environment.GetEnvironmentVariable("XPlmRootDir");
                if (!string.IsNullOrEmpty(tXmlpath))
                {
                    // open file dialog with xml-files
                    string tFullname = browse("select a transactionfile", string.Format("{0}\\xml", tXmlpath));
                    // A dialog closed without OK returns null and ends the handler with nothing
                    // changed.
                    if (string.IsNullOrEmpty(tFullname))
                        return;
                    // Only the file name, not its folder, becomes the key, so two files with the
                    // same name in different folders count as the same transaction file.
                    string tName = Path.GetFileName(tFullname);

                    // if already exists do nothing
                    string tValue;
                    // StringGetAt returns true when the key is present, and in that case nothing
                    // is imported.
                    if (m_GlobalDic.StringGetAt(tName, out tValue))
                        MessageBox.Show("Transaction file exists in global dictionary already.");
                    else
                    {
                        // first store transaction file-name to 
                        // global dictionary
                        m_GlobalDic.StringSetAt(tName, tName);

                        // create a dictionary for file
                        m_TransDic = m_Vault.GetDictionary(tName, true);

                        // load file to xml-doc and fill dictionary
                        try
                        {
                            // m_TransDic must point at the new dictionary before this call,
                            // because fillTransactionDic writes every transaction into it.
                            fillTransactionDic(tFullname);
                        }
                        catch
                        {
                            // Undoes both steps taken above, removing the new dictionary and the
                            // global entry, so a file that fails to load leaves no partial record.
                            // The rethrow reaches the outer catch, which shows the message.
                            m_TransDic.RemoveDictionary();
                            m_TransDic = null;
                            m_GlobalDic.StringRemoveAt(tName);
                            throw;
                        }

                        // fill combobox with dics
                        fillCombobox();

                        // select new combobox-item
                        this.comboBoxDics.SelectedItem = tName;

                        // fill listbox
                        fillListbox(tName);
                    }
                }
                else
                    MessageBox.Show("Integration does not exist.");
            }
            catch (Exception ex)
            {
                // Every failure of the import, including a rolled-back one, ends here as a message
                // box instead of leaving the handler.
                MessageBox.Show(ex.Message);
            }
        }

        /// <summary>
        /// browse to specified directory and get filename
        /// </summary>
        /// <param name="strDescription"></param>
        /// <param name="strDirectory"></param>
        /// <returns></returns>
        private string browse(string strDescription, string strDirectory)
        {
            try
            {
                // Stays null when the dialog is not confirmed with OK; only a single .xml file can
                // be picked.
                string fullFileName = null;
                System.Windows.Forms.OpenFileDialog ofd = new System.Windows.Forms.OpenFileDialog();
                ofd.Title = strDescription;
                ofd.InitialDirectory = strDirectory;
                ofd.Multiselect = false;
                ofd.Filter = "xml files (*.xml)|*.xml";
                if (ofd.ShowDialog() == DialogResult.OK)
                    fullFileName = ofd.FileName;

                return fullFileName;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// combobox selectionchanged, fill listbox with the keys
        /// of the selected dictionary
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void comboBoxDics_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            try
            {
                int tIndex = comboBoxDics.SelectedIndex;
                string tDicName = "";
                // An empty name, from the placeholder entry or from no selection, keeps remove
                // disabled and makes fillListbox clear the list and m_TransDic.
                bool tRemoveEnable = false;
                if (tIndex > -1)
                {
                    tDicName = comboBoxDics.Items[tIndex].ToString();
                    if (!string.IsNullOrEmpty(tDicName))
                        tRemoveEnable = true;
                }

                buttonRemoveDic.Enabled = tRemoveEnable;
                fillListbox(tDicName);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// handles changes of listbox and fill textboxes 
        /// with the selected key and its value
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void listBoxKeys_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            try
            {
                // A negative index means nothing is selected, for example after fillListbox
                // cleared the items, and the text area is emptied instead.
                if (this.listBoxKeys.SelectedIndex >= 0)
                {
                    string tAlias = this.listBoxKeys.SelectedItem.ToString();
                    string tValue;
                    // Relies on m_TransDic being the dictionary whose keys fill the list box,
                    // which fillListbox ensures by setting both together.
                    if (m_TransDic.StringGetAt(tAlias, out tValue))
                    {
                        // fill labels and textboxes
                        this.labelKey.Text = tAlias;
                        // Assigning the text raises TextChanged, which enables the update and
                        // clear buttons before the coloring pass runs over the same text.
                        this.richTextBoxValues.Text = tValue;

                        // fill textbox with xml-'coloring'
                        CPDMPXmlColorFormatter tFormatter = new CPDMPXmlColorFormatter(richTextBoxValues);
                        tFormatter.formatText();
                    }
                }
                else
                {
                    labelKey.Text = "";
                    richTextBoxValues.Clear();
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// handles changes of richtextbox
        /// enable/disable some buttons
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void richTextBoxValues_TextChanged(object sender, System.EventArgs e)
        {
            try
            {
                bool tEnabled = false;
                RichTextBox textbox = sender as RichTextBox;
                // Both buttons are enabled only while the text area holds text; clearing it or
                // loading an empty value disables them.
                if (textbox != null
                    && !string.IsNullOrEmpty(textbox.Text))
                    tEnabled = true;

                // enable/disable buttons
                buttonClearTextbox.Enabled = tEnabled;
                buttonUpdateTransaction.Enabled = tEnabled;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// save changes to transactiondictionary
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void buttonUpdateTransaction_Click(object sender, System.EventArgs e)
        {
            try
            {
                if (m_TransDic != null)
                {
                    // get key from label
                    string tKeyName = labelKey.Text;
                    // The key is the alias shown in labelKey, which is the last alias picked in
                    // the list box; after clear the label is empty and nothing is written.
                    if (!string.IsNullOrEmpty(tKeyName))
                    {
                        string tValue = richTextBoxValues.Text;

                        // check if xml is valid
                        XmlDocument tProbXML = new XmlDocument();
                        // LoadXml throws on text that is not well-formed. Since that happens
                        // before StringSetAt, the stored value stays unchanged and the catch below
                        // shows the error.
                        tProbXML.LoadXml(tValue);

                        m_TransDic.StringSetAt(tKeyName, tValue);
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        /// <summary>
        /// Clears the key label and text area, then loads the keys of the named dictionary, opened
        /// without the create flag, into the list box; an empty name sets m_TransDic to null. The
        /// count label uses the singular only for exactly one key: no keys read "0 Transactions
        /// exist", one key "1 Transaction exist".
        /// </summary>
        private void fillListbox(string strDicName)
        {
            try
            {
                string text = "";
                listBoxKeys.Items.Clear();
                labelKey.Text = "";
                richTextBoxValues.Clear();

                if (!string.IsNullOrEmpty(strDicName))
                {
                    // get user/task dictionary
                    m_TransDic = m_Vault.GetDictionary(strDicName, false);

                    // and refill listbox with keys from pdmp-user/task-dictionary
                    if (m_TransDic != null)
                    {
                        // iterate throug the dictionary
                        string tKey = "";
                        string tValue = "";
                        // Same traversal as in fillCombobox: each StringGetNextAssoc call moves
                        // tPos to the next entry until it turns null.
                        IEdmPos5 tPos = m_TransDic.StringGetFirstPosition();
                        while (!tPos.IsNull)
                        {
                            m_TransDic.StringGetNextAssoc(tPos, out tKey, out tValue);
                            listBoxKeys.Items.Add(tKey);
                        }
                    }
                }
                else
                    m_TransDic = null;

                // set label
                if ((listBoxKeys.Items.Count) == 1)
                    text = string.Format("{0} Transaction exist", Convert.ToString(listBoxKeys.Items.Count));
                else
                    text = string.Format("{0} Transactions exist", Convert.ToString(listBoxKeys.Items.Count));

                labelReportTransactions.Text = text;

            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Parses the file and writes one entry per transaction into m_TransDic, which the caller
        /// must have set. Among the top-level nodes, the declaration named "xml" is passed over and
        /// only an element named XPlm is read; any other top-level node is ignored.
        /// </summary>
        private void fillTransactionDic(string strTransactionFileFullName)
        {
            MethodBase m = null;
            try
            {
                m = MethodBase.GetCurrentMethod();
                m_Log.logStart(m, 3);

                // load xml-doc
                XmlDocument tXmlDocument = new XmlDocument();
                tXmlDocument.PreserveWhitespace = false;
                tXmlDocument.Load(strTransactionFileFullName);
                m_Log.log(3, "transaction file was loaded");

                foreach (XmlNode tRootNode in tXmlDocument.ChildNodes)
                {
                    m_Log.log(3, string.Format("'{0}' was detected", tRootNode.Name));
                    switch (tRootNode.Name)
                    {
                        case "xml": break;
                        case "XPlm":
                            if (tRootNode.HasChildNodes)
                            {
                                // iterate through transaction nodes
                                // and add from outerxml to dictionary
                                foreach (XmlNode tTransactionNode in tRootNode.ChildNodes)
                                {
                                    // get value for key
                                    string tAliasvalue = getInnerText(tTransactionNode, "Aliasname");
                                    m_Log.log(3, string.Format("Aliasname = '{0}'", tAliasvalue));
                                    // A child without an Aliasname child, or with an empty one, is
                                    // skipped, so comments and other non-transaction nodes under
                                    // XPlm are not stored.
                                    if (string.IsNullOrEmpty(tAliasvalue))
                                        continue;

                                    // bring transactionnode a little beautified to dic
                                    // 1. reset outer doctag - new beginning in first row
                                    string tDocString = "<XPlm>" + Environment.NewLine + tTransactionNode.OuterXml + "</XPlm>";

                                    // prepare transaction
                                    XmlDocument tDoc = new XmlDocument();
                                    // Wrapping the transaction's outer XML in a fresh XPlm element
                                    // makes each stored value a complete document holding a single
                                    // transaction, and reparsing it here checks that before
                                    // anything is stored.
                                    tDoc.LoadXml(tDocString);
                                    m_Log.log(3, "transaction was prepared");

                                    // 2. use formating only
                                    MemoryStream tStream = new MemoryStream();
                                    XmlTextWriter writer = new XmlTextWriter(tStream, System.Text.Encoding.UTF8);
                                    // Indented formatting is what puts one element per line in the
                                    // stored string that the text area later shows.
                                    writer.Formatting = Formatting.Indented;

                                    // Write the XML into a string
                                    tDoc.WriteContentTo(writer);
                                    writer.Flush();
                                    tStream.Flush();

                                    // Have to rewind the MemoryStream in order to read
                                    // its contents.
                                    tStream.Position = 0;

                                    // Read MemoryStream contents into a string
                                    StreamReader tSReader = new StreamReader(tStream);
                                    // The stream was rewound to position 0 first; reading from the
                                    // writer's end position would return an empty string.
                                    string tDictString = tSReader.ReadToEnd();

                                    // store transaction node to transaction dictionary
                                    m_TransDic.StringSetAt(tAliasvalue, tDictString);
                                    m_Log.log(3, "transaction was added to dic");
                                }
                            }
                            break;
                    }
                }

                m_Log.log(3, "transactions were processed");
            }
            catch (Exception ex)
            {
                m_Log.log(3, ex);
                throw;
            }
            finally
            {
                m_Log.logEnd(3);
            }
        }

        /// <summary>
        /// Returns the inner text of the first direct child with the given name, or null when there
        /// is none or an argument is null or empty; deeper descendants are not searched.
        /// </summary>
        private string getInnerText(XmlNode pXMLNode, string strNodeName)
        {
            try
            {
                string tValue = null;
                if (pXMLNode != null && pXMLNode.ChildNodes != null && !string.IsNullOrEmpty(strNodeName))
                {
                    foreach (XmlNode tChildNode in pXMLNode.ChildNodes)
                    {
                        if (tChildNode.Name == strNodeName)
                        {
                            tValue = tChildNode.InnerText;
                            break;
                        }
                    }
                }

                return tValue;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// handles click-event on removebutton
        /// removes the selected dictionary and its entry in the global dictionary
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void buttonRemoveDic_Click(object sender, System.EventArgs e)
        {
            try
            {
                int tIndex = comboBoxDics.SelectedIndex;
                if (tIndex > -1)
                {
                    string tDicName = comboBoxDics.Items[tIndex].ToString();
                    // Only a non-empty name is removed, so the placeholder entry in the global
                    // dictionary cannot be deleted here.
                    if (!string.IsNullOrEmpty(tDicName))
                    {
                        // remove transaction dictionary
                        m_TransDic = m_Vault.GetDictionary(tDicName, false);
                        // The file's own dictionary is removed before its entry in the global
                        // dictionary, then both views are rebuilt; fillListbox with an empty name
                        // also clears m_TransDic.
                        m_TransDic.RemoveDictionary();

                        // remove entry from global dictionary
                        m_GlobalDic.StringRemoveAt(tDicName);

                        fillCombobox();
                        fillListbox("");
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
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
            this.components = new System.ComponentModel.Container();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.labelReportTransactions = new System.Windows.Forms.Label();
            this.buttonClearTextbox = new System.Windows.Forms.Button();
            this.buttonUpdateTransaction = new System.Windows.Forms.Button();
            this.labelKey = new System.Windows.Forms.Label();
            this.richTextBoxValues = new System.Windows.Forms.RichTextBox();
            this.listBoxKeys = new System.Windows.Forms.ListBox();
            this.buttonAdd = new System.Windows.Forms.Button();
            this.comboBoxDics = new System.Windows.Forms.ComboBox();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.labelReportDics = new System.Windows.Forms.Label();
            this.buttonRemoveDic = new System.Windows.Forms.Button();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.groupBox2.SuspendLayout();
            this.groupBox1.SuspendLayout();
            this.SuspendLayout();
            // 
            // groupBox2
            // 
            this.groupBox2.Controls.Add(this.labelReportTransactions);
            this.groupBox2.Controls.Add(this.buttonClearTextbox);
            this.groupBox2.Controls.Add(this.buttonUpdateTransaction);
            this.groupBox2.Controls.Add(this.labelKey);
            this.groupBox2.Controls.Add(this.richTextBoxValues);
            this.groupBox2.Controls.Add(this.listBoxKeys);
            this.groupBox2.Location = new System.Drawing.Point(12, 74);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.Size = new System.Drawing.Size(754, 357);
            this.groupBox2.TabIndex = 0;
            this.groupBox2.TabStop = false;
            this.groupBox2.Text = "maintain Transactions";
            // 
            // labelReportTransactions
            // 
            this.labelReportTransactions.AutoSize = true;
            this.labelReportTransactions.Location = new System.Drawing.Point(6, 332);
            this.labelReportTransactions.Name = "labelReportTransactions";
            this.labelReportTransactions.Size = new System.Drawing.Size(0, 13);
            this.labelReportTransactions.TabIndex = 8;
            // 
            // buttonClearTextbox
            // 
            this.buttonClearTextbox.Enabled = false;
            this.buttonClearTextbox.Location = new System.Drawing.Point(328, 325);
            this.buttonClearTextbox.Name = "buttonClearTextbox";
            this.buttonClearTextbox.Size = new System.Drawing.Size(91, 26);
            this.buttonClearTextbox.TabIndex = 7;
            this.buttonClearTextbox.Text = "clear";
            this.buttonClearTextbox.UseVisualStyleBackColor = true;
            this.buttonClearTextbox.Click += new System.EventHandler(this.buttonClear_Click);
            // 
            // buttonUpdateTransaction
            // 
            this.buttonUpdateTransaction.Enabled = false;
            this.buttonUpdateTransaction.Location = new System.Drawing.Point(231, 325);
            this.buttonUpdateTransaction.Name = "buttonUpdateTransaction";
            this.buttonUpdateTransaction.Size = new System.Drawing.Size(91, 26);
            this.buttonUpdateTransaction.TabIndex = 6;
            this.buttonUpdateTransaction.Text = "update";
            this.buttonUpdateTransaction.UseVisualStyleBackColor = true;
            this.buttonUpdateTransaction.Click += new System.EventHandler(this.buttonUpdateTransaction_Click);
            // 
            // labelKey
            // 
            this.labelKey.AutoSize = true;
            this.labelKey.Location = new System.Drawing.Point(228, 14);
            this.labelKey.Name = "labelKey";
            this.labelKey.Size = new System.Drawing.Size(0, 13);
            this.labelKey.TabIndex = 2;
            this.toolTip1.SetToolTip(this.labelKey, "transaction name (alias)");
            // 
            // richTextBoxValues
            // 
            this.richTextBoxValues.Font = new System.Drawing.Font("Courier New", 10F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.richTextBoxValues.Location = new System.Drawing.Point(231, 36);
            this.richTextBoxValues.Name = "richTextBoxValues";
            this.richTextBoxValues.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.ForcedBoth;
            this.richTextBoxValues.Size = new System.Drawing.Size(517, 283);
            this.richTextBoxValues.TabIndex = 5;
            this.richTextBoxValues.Text = "";
            this.toolTip1.SetToolTip(this.richTextBoxValues, "content of transaction");
            this.richTextBoxValues.WordWrap = false;
            this.richTextBoxValues.TextChanged += new System.EventHandler(this.richTextBoxValues_TextChanged);
            // 
            // listBoxKeys
            // 
            this.listBoxKeys.FormattingEnabled = true;
            this.listBoxKeys.Location = new System.Drawing.Point(9, 36);
            this.listBoxKeys.Name = "listBoxKeys";
            this.listBoxKeys.Size = new System.Drawing.Size(203, 277);
            this.listBoxKeys.Sorted = true;
            this.listBoxKeys.TabIndex = 4;
            this.toolTip1.SetToolTip(this.listBoxKeys, "transactions");
            this.listBoxKeys.SelectedIndexChanged += new System.EventHandler(this.listBoxKeys_SelectedIndexChanged);
            // 
            // buttonAdd
            // 
            this.buttonAdd.Location = new System.Drawing.Point(231, 15);
            this.buttonAdd.Name = "buttonAdd";
            this.buttonAdd.Size = new System.Drawing.Size(91, 26);
            this.buttonAdd.TabIndex = 2;
            this.buttonAdd.Text = "add";
            this.toolTip1.SetToolTip(this.buttonAdd, "add transactionfile to global dictionary");
            this.buttonAdd.UseVisualStyleBackColor = true;
            this.buttonAdd.Click += new System.EventHandler(this.buttonAdd_Click);
            // 
            // comboBoxDics
            // 
            this.comboBoxDics.FormattingEnabled = true;
            this.comboBoxDics.Location = new System.Drawing.Point(6, 19);
            this.comboBoxDics.Name = "comboBoxDics";
            this.comboBoxDics.Size = new System.Drawing.Size(203, 21);
            this.comboBoxDics.Sorted = true;
            this.comboBoxDics.TabIndex = 1;
            this.toolTip1.SetToolTip(this.comboBoxDics, "global Dictionary");
            this.comboBoxDics.SelectedIndexChanged += new System.EventHandler(this.comboBoxDics_SelectedIndexChanged);
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.labelReportDics);
            this.groupBox1.Controls.Add(this.buttonRemoveDic);
            this.groupBox1.Controls.Add(this.comboBoxDics);
            this.groupBox1.Controls.Add(this.buttonAdd);
            this.groupBox1.Location = new System.Drawing.Point(12, 12);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(754, 56);
            this.groupBox1.TabIndex = 6;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "maintain Global Dictionary";
            // 
            // labelReportDics
            // 
            this.labelReportDics.AutoSize = true;
            this.labelReportDics.Location = new System.Drawing.Point(425, 22);
            this.labelReportDics.Name = "labelReportDics";
            this.labelReportDics.Size = new System.Drawing.Size(0, 13);
            this.labelReportDics.TabIndex = 4;
            // 
            // buttonRemoveDic
            // 
            this.buttonRemoveDic.Enabled = false;
            this.buttonRemoveDic.Location = new System.Drawing.Point(328, 15);
            this.buttonRemoveDic.Name = "buttonRemoveDic";
            this.buttonRemoveDic.Size = new System.Drawing.Size(91, 26);
            this.buttonRemoveDic.TabIndex = 3;
            this.buttonRemoveDic.Text = "remove";
            this.toolTip1.SetToolTip(this.buttonRemoveDic, "remove tranasction file from Dictionary");
            this.buttonRemoveDic.UseVisualStyleBackColor = true;
            this.buttonRemoveDic.Click += new System.EventHandler(this.buttonRemoveDic_Click);
            // 
            // CPDMPTransactionUI
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(778, 443);
            this.Controls.Add(this.groupBox1);
            this.Controls.Add(this.groupBox2);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Name = "CPDMPTransactionUI";
            this.ShowIcon = false;
            this.Text = "Dictionary Manager";
            this.groupBox2.ResumeLayout(false);
            this.groupBox2.PerformLayout();
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.ResumeLayout(false);

        }
        #endregion
    }

    //--------------------------------------------
    // formatting of formated textbox
    //--------------------------------------------
    class CPDMPXmlColorFormatter
    {
        /// <summary>
        /// One color per token kind; the text between tags is reset to black on every pass.
        /// </summary>
        private static Color HC_NODE = Color.Blue;
        private static Color HC_STRING = Color.BlueViolet;
        private static Color HC_ATTRIBUTE = Color.Red;
        private static Color HC_COMMENT = Color.Green;
        private static Color HC_INNERTEXT = Color.Black;

        private RichTextBox m_rtb = null;

        public CPDMPXmlColorFormatter(RichTextBox pRtb)
        {
            m_rtb = pRtb;
        }

        /// <summary>
        /// Walks the text from tag to tag, each tag running from a '&lt;' to the next '&gt;'. Text
        /// between two tags turns black, a tag whose second character is '!' turns green as a
        /// whole, and every other tag goes through a character-by-character state machine that
        /// colors the tag name, attribute names and quoted values. Scanning stops at the first
        /// '&lt;' with no later '&gt;'.
        /// </summary>
        public void formatText()
        {
            int nPos = 0;
            string text = this.m_rtb.Text;
            int nStart, nEnd;
            int endOfLastNode = -1;

            while (nPos < text.Length)
            {
                nStart = text.IndexOf('<', nPos);
                if (nStart < 0)
                    break;
                // Text before the first tag stays uncolored, since endOfLastNode is still -1.
                // Example: in <a b="c">x</a> the first tag ends at 8 and the next starts at 10, so
                // the single character at 9, the x, becomes black.
                if (endOfLastNode > 0)
                {	// set color for text
                    // between the last node and the new one
                    this.m_rtb.Select(endOfLastNode + 1, nStart - endOfLastNode - 1);
                    this.m_rtb.SelectionColor = HC_INNERTEXT;
                }
                nEnd = text.IndexOf('>', nStart + 1);
                if (nEnd < 0)
                    break;
                // The next search starts after this tag, and endOfLastNode marks where the next
                // stretch of inner text begins.
                nPos = nEnd + 1;
                endOfLastNode = nEnd;
                // Covers comments and other markup opening with "<!"; the span up to the first '>'
                // turns green and attribute parsing is skipped.
                if (text[nStart + 1] == '!')
                {
                    this.m_rtb.Select(nStart, nEnd - nStart + 1);
                    this.m_rtb.SelectionColor = HC_COMMENT;
                    continue;
                }
                string node = text.Substring(nStart, nEnd - nStart + 1);
                bool insideQuote = false;
                int startOfAttributeValue = -1;
                // stat is 0 before the tag name, 1 inside the name, 2 between attributes, 3 inside
                // an attribute name and 4 inside an attribute's value.
                int stat = 0;
                int startOfAttributeName = 0;
                int startOfValue = 0;
                for (int i = 0; i < node.Length; i++)
                {
                    // insideQuote flips on every double quote, so an opening quote records its
                    // position and the matching closing quote triggers the value coloring.
                    if (node[i] == '\u0022')
                        insideQuote = !insideQuote;
                    if (insideQuote && node[i] == '\u0022')
                        startOfAttributeValue = i;
                    else if (node[i] == '\u0022')
                    {	// found an attribute value
                        this.m_rtb.Select(startOfAttributeValue + nStart + 1, i - startOfAttributeValue + 1);
                        this.m_rtb.SelectionColor = HC_STRING;
                    }
                    switch (stat)
                    {
                        case 0:
                            if (!char.IsWhiteSpace(node, i))
                            {
                                startOfValue = i;
                                stat = 1;
                            }
                            break;
                        case 1:
                            if (char.IsWhiteSpace(node, i))
                            {
                                // Colors from the '<' through the first whitespace. Example: for
                                // <a b="c"> the name starts at 0 and the space is at 2, so the
                                // three characters "<a " turn blue.
                                this.m_rtb.Select(startOfValue + nStart, i - startOfValue + 1);
                                this.m_rtb.SelectionColor = HC_NODE;
                                stat = 2;
                            }
                            break;
                        case 2:
                            if (!char.IsWhiteSpace(node, i))
                            {
                                startOfAttributeName = i;
                                stat = 3;
                            }
                            break;
                        case 3:
                            if (char.IsWhiteSpace(node, i) || node[i] == '=')
                            {
                                // The span starts one character before the name and ends at the
                                // whitespace or '='; for b at 3 and '=' at 4 it covers positions 2
                                // to 4.
                                this.m_rtb.Select(startOfAttributeName + nStart - 1, i - startOfAttributeName + 2);
                                this.m_rtb.SelectionColor = HC_ATTRIBUTE;
                                stat = 4;
                            }
                            break;
                        case 4:
                            // The closing quote of a value returns the scan to state 2, ready for
                            // the next attribute.
                            if (node[i] == '\u0022' && !insideQuote)
                                stat = 2;
                            break;
                    }
                }
                // A tag with no whitespace, such as <Aliasname> or </XPlm>, never leaves state 1,
                // so the whole tag is colored blue here.
                if (stat == 1)
                {
                    this.m_rtb.Select(nStart, node.Length);
                    this.m_rtb.SelectionColor = HC_NODE;
                }
            }
        }
    }
}
