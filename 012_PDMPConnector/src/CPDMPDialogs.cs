/*
 * Provides WinForms dialogs over the PDM vault: a data card that edits a file's or folder's
 * variables, a history list of a file, and a pick list of names. CPDMPParentWindow supplies the
 * parts they share: an icon loaded from an image file and a row of OK and Cancel buttons. It also
 * shows the card dialog owned by a caller's window handle. On an editable card, OK compares the
 * variables with the values loaded, writes back only those that differ, and then commits them.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using EPDM.Interop.epdm;

namespace PDMPConnector
{
    /// <summary>A window of the parent window handle that a caller passes (0: none).</summary>
    internal sealed class CPDMPParentWindow : IWin32Window
    {
        public CPDMPParentWindow(int aHandle) { Handle = new IntPtr(aHandle); }
        public IntPtr Handle { get; }

        /// <summary>Shows the form modal, owned by the parent window when there is one.</summary>
        public static DialogResult ShowDialog(Form aForm, int aHandle)
        {
            // A handle of 0 shows the form without an owner; any other value makes that window the
            // owner.
            return aHandle == 0 ? aForm.ShowDialog() : aForm.ShowDialog(new CPDMPParentWindow(aHandle));
        }

        /// <summary>The form's icon from an image file; no icon without one.</summary>
        public static void SetIcon(Form aForm, string aBitmapPath)
        {
            // An empty path or a file that does not exist turns the icon off, so a Bitmap is never
            // built from a missing file.
            aForm.ShowIcon = !string.IsNullOrEmpty(aBitmapPath) && File.Exists(aBitmapPath);
            if (aForm.ShowIcon)
            {
                using (Bitmap bmp = new Bitmap(aBitmapPath))
                {
                    // GetHicon makes an icon handle separate from the bitmap's, so the bitmap can
                    // be disposed at the end of the using block while the form keeps the icon.
                    aForm.Icon = Icon.FromHandle(bmp.GetHicon());
                }
            }
        }

        /// <summary>OK and Cancel buttons at the bottom of the form.</summary>
        public static Button AddButtons(Form aForm)
        {
            // With right-to-left flow the first control added sits at the right edge, so Cancel
            // ends up rightmost and OK to its left.
            FlowLayoutPanel buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, Height = 36 };
            Button cancel = new Button { Name = "cancelButton", Text = "Cancel", DialogResult = DialogResult.Cancel };
            Button ok = new Button { Name = "okButton", Text = "OK", DialogResult = DialogResult.OK };
            buttons.Controls.Add(cancel);
            buttons.Controls.Add(ok);
            aForm.Controls.Add(buttons);
            // Enter triggers OK and Esc triggers Cancel; because both buttons carry a
            // DialogResult, clicking either closes a modal form with that result.
            aForm.AcceptButton = ok;
            aForm.CancelButton = cancel;
            // OK is returned so callers can attach a Click handler or enable it only once
            // something is selected.
            return ok;
        }
    }

    /// <summary>
    /// The data card of a file (or, without a file, of a folder): one row per card variable with its value. Unless the
    /// card is read-only (EdmCardViewFlag EdmCvf_ReadOnly), OK writes the changed values back.
    /// </summary>
    public class CFileCardDlg : Form
    {
        private readonly IEdmFile5 m_File;
        private readonly IEdmFolder5 m_Folder;
        private readonly int m_ParentWindow;
        private readonly IEdmEnumeratorVariable5 m_Variables;
        /// <summary>
        /// Editors by variable name; a name appears once even when several card controls are bound
        /// to the same variable.
        /// </summary>
        private readonly Dictionary<string, Control> m_Editors = new Dictionary<string, Control>();
        /// <summary>
        /// The values as loaded, in the same text form that Values produces, so save can find
        /// changes by plain string comparison.
        /// </summary>
        private readonly Dictionary<string, string> m_Values = new Dictionary<string, string>();

        public CFileCardDlg(IEdmVault5 aVault, IEdmFile5 aFile, IEdmFolder5 aFolder, int aCardViewFlags, int aUpdateFlags, string aBitmapPath, int aParentWindow)
        {
            m_File = aFile;
            m_Folder = aFolder;
            m_ParentWindow = aParentWindow;
            bool readOnly = (aCardViewFlags & (int)EdmCardViewFlag.EdmCvf_ReadOnly) != 0;
            // The title is the file's local path in the given folder, or the folder's own local
            // path when there is no file; a folder is needed either way.
            Text = aFile != null ? aFile.GetLocalPath(aFolder.ID) : aFolder.LocalPath;
            Size = new Size(480, 400);
            StartPosition = FormStartPosition.CenterScreen;
            CPDMPParentWindow.SetIcon(this, aBitmapPath);
            // Variables are read and written through the file's variable enumerator, or through
            // the folder itself when the card is a folder card.
            m_Variables = aFile != null ? aFile.GetEnumeratorVariable("") : (IEdmEnumeratorVariable5)aFolder;

            TableLayoutPanel card = new TableLayoutPanel { Name = "card", Dock = DockStyle.Fill, ColumnCount = 2, AutoScroll = true };
            card.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 40));
            card.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 60));
            IEdmVariableMgr5 varMgr = (IEdmVariableMgr5)aVault;
            // The card is chosen by the file's extension without its dot, e.g. bracket.sldprt
            // gives sldprt.
            IEdmCard5 edmCard = aFolder.GetCard(aFile != null ? Path.GetExtension(aFile.Name).TrimStart('.') : CGlobals.XPlmFolderExtension);
            IEdmPos5 pos = edmCard.GetFirstControlPosition();
            while (!pos.IsNull)
            {
                IEdmCardControl6 control = (IEdmCardControl6)edmCard.GetNextControl(pos);
                // Card controls with no bound variable (VariableID 0 or less) get no row.
                if (control.VariableID <= 0)
                {
                    continue;
                }
                object oVarId = control.VariableID;
                IEdmVariable5 variable = varMgr.GetVariable(ref oVarId);
                // A variable bound to a second control is skipped, so the first control decides
                // whether it shows as a checkbox or a text box.
                if (variable == null || m_Editors.ContainsKey(variable.Name))
                {
                    continue;
                }
                object value;
                m_Variables.GetVar(variable.Name, "", out value);
                string sValue = value == null ? "" : Convert.ToString(value);
                Control editor;
                if (control.ControlType == EdmCtrlType.EdmCtrl_CheckBox)
                {
                    // A checkbox is ticked for 1 or for true in any case; 0, an empty value or any
                    // other text leaves it clear.
                    editor = new CheckBox { Checked = sValue == "1" || string.Equals(sValue, "true", StringComparison.OrdinalIgnoreCase) };
                }
                else
                {
                    editor = new TextBox { Text = sValue, ReadOnly = readOnly, Dock = DockStyle.Fill };
                }
                editor.Name = variable.Name;
                // Text boxes stay enabled even on a read-only card, where their ReadOnly flag
                // stops edits but still lets the text be selected; checkboxes have no such flag
                // and are disabled instead.
                editor.Enabled = !readOnly || editor is TextBox;
                card.Controls.Add(new Label { Text = variable.Name, AutoSize = true, Anchor = AnchorStyles.Left });
                card.Controls.Add(editor);
                m_Editors.Add(variable.Name, editor);
                // A checkbox's start value is stored as 1 or 0, not as loaded: a variable holding
                // TRUE is stored as 1, which Values also gives while the box stays ticked, so it
                // does not count as changed.
                m_Values.Add(variable.Name, editor is CheckBox ? (((CheckBox)editor).Checked ? "1" : "0") : sValue);
            }
            Controls.Add(card);
            Button ok = CPDMPParentWindow.AddButtons(this);
            if (!readOnly)
            {
                // save runs in the OK button's Click, before the dialog closes with OK; a
                // read-only card has no handler, so OK only closes it.
                ok.Click += (s, e) => save();
            }
        }

        /// <summary>The variables shown, by name, with the values they have in the card.</summary>
        private Dictionary<string, string> Values
        {
            get
            {
                Dictionary<string, string> result = new Dictionary<string, string>();
                foreach (KeyValuePair<string, Control> editor in m_Editors)
                {
                    result.Add(editor.Key, editor.Value is CheckBox ? (((CheckBox)editor.Value).Checked ? "1" : "0") : editor.Value.Text);
                }
                return result;
            }
        }

        private void save()
        {
            bool changed = false;
            foreach (KeyValuePair<string, string> value in Values)
            {
                if (value.Value != m_Values[value.Key])
                {
                    object oValue = value.Value;
                    // Each changed variable is written with an empty configuration name, and the
                    // loop records that at least one write happened.
                    m_Variables.SetVar(value.Key, "", ref oValue, true);
                    changed = true;
                }
            }
            if (!changed)
            {
                return;
            }
            // The enumerator commits through CloseFile(true) when it offers
            // IEdmEnumeratorVariable8, otherwise through Flush; with no change, neither runs.
            if (m_Variables is IEdmEnumeratorVariable8)
            {
                ((IEdmEnumeratorVariable8)m_Variables).CloseFile(true);
            }
            else
            {
                m_Variables.Flush();
            }
        }

        public DialogResult ShowDialogEx()
        {
            return CPDMPParentWindow.ShowDialog(this, m_ParentWindow);
        }
    }

    /// <summary>The history of a file (EdmHistoryType flags choose the entries); OK takes the selected entry.</summary>
    public class CHistoryDlg : Form
    {
        private readonly ListView m_List;
        private readonly Button m_Ok;
        private EdmHistoryItem[] m_History;

        public CHistoryDlg(IEdmVault5 aVault, IEdmFile5 aFile, IEdmFolder5 aFolder, int aHistoryType, string aBitmapPath)
        {
            Text = aFile.GetLocalPath(aFolder.ID);
            Size = new Size(640, 400);
            StartPosition = FormStartPosition.CenterScreen;
            CPDMPParentWindow.SetIcon(this, aBitmapPath);
            // The history utility collects the entries of the files added to it; aHistoryType
            // selects which kinds of entries GetHistory returns.
            IEdmHistory history = (IEdmHistory)((IEdmVault7)aVault).CreateUtility(EdmUtility.EdmUtil_History);
            history.AddFile(aFile.ID);
            history.GetHistory(ref m_History, aHistoryType);
            if (m_History == null)
            {
                // An empty array replaces null, so the row loop and HistoryData always have an
                // array to work with.
                m_History = new EdmHistoryItem[0];
            }

            m_List = new ListView { Name = "historyList", Dock = DockStyle.Fill, View = View.Details, FullRowSelect = true, MultiSelect = false, HideSelection = false };
            foreach (string column in new[] { "Version", "Event", "User", "Date", "Comment", "State" })
            {
                m_List.Columns.Add(column, 100);
            }
            foreach (EdmHistoryItem item in m_History)
            {
                // Rows are added in array order, so a row's index in the list equals the entry's
                // index in HistoryData, which SelectedIndex relies on.
                m_List.Items.Add(new ListViewItem(new[] { Convert.ToString(item.mlVersion), item.meType.ToString(), item.mbsUserName, item.moDate.ToString(), item.mbsComment, item.mbsData }));
            }
            Controls.Add(m_List);
            m_Ok = CPDMPParentWindow.AddButtons(this);
            m_Ok.Enabled = false;
            m_List.SelectedIndexChanged += (s, e) => m_Ok.Enabled = m_List.SelectedIndices.Count > 0;
            // A double-click acts as OK only when an entry is selected; setting DialogResult
            // closes the modal form.
            m_List.DoubleClick += (s, e) => { if (m_Ok.Enabled) { DialogResult = DialogResult.OK; } };
        }

        /// <summary>The entries shown (EdmHistoryItem).</summary>
        public Array HistoryData
        {
            get { return m_History; }
        }

        /// <summary>The index in HistoryData of the selected entry, -1 without one.</summary>
        public int SelectedIndex
        {
            get { return m_List.SelectedIndices.Count > 0 ? m_List.SelectedIndices[0] : -1; }
        }

        public DialogResult ShowDialogEx()
        {
            return ShowDialog();
        }
    }

    /// <summary>Picks one of a list of names (e.g. the workflow transitions of files); OK takes the selected one.</summary>
    public class CPDMPSelectionDlg : Form
    {
        private readonly ListBox m_List;

        public CPDMPSelectionDlg(string aTitle, string[] aItems, string aBitmapPath)
        {
            Text = aTitle ?? "";
            Size = new Size(360, 300);
            StartPosition = FormStartPosition.CenterScreen;
            CPDMPParentWindow.SetIcon(this, aBitmapPath);
            m_List = new ListBox { Name = "selectionList", Dock = DockStyle.Fill };
            // A null item array shows an empty list, in which OK never becomes enabled.
            m_List.Items.AddRange(aItems ?? new string[0]);
            Controls.Add(m_List);
            Button ok = CPDMPParentWindow.AddButtons(this);
            ok.Enabled = false;
            m_List.SelectedIndexChanged += (s, e) => ok.Enabled = m_List.SelectedIndex >= 0;
            m_List.DoubleClick += (s, e) => { if (ok.Enabled) { DialogResult = DialogResult.OK; } };
        }

        /// <summary>The selected name, null without one.</summary>
        public string SelectionResult
        {
            get { return m_List.SelectedItem as string; }
        }
    }
}
