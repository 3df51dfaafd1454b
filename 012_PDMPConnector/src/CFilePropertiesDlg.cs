/*
 * Shows a details-view list of properties for PDM vault files, one row per file. The constructor
 * stores the file and folder lists, which are paired by index, and sets the window icon and title.
 * ShowDialogEx then builds a fixed set of columns through setColumnValues and calls fillListView
 * before showing the dialog modally. fillListView must run after the columns exist, because it
 * picks each cell's value by matching the column header text against its case labels.
 */
using EPDM.Interop.epdm;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace PDMPConnector
{
    public partial class CFilePropertiesDlg : Form
    {
        /// <summary>
        /// Entry i of this list is read together with entry i of m_FolderList, so the folder list
        /// must have at least as many entries as the file list.
        /// </summary>
        private List<IEdmFile5> m_FileList;
        /// <summary>
        /// Each folder's ID is passed to the file at the same index to resolve that file's local
        /// path, local version and local date.
        /// </summary>
        private List<IEdmFolder5> m_FolderList;
        private IEdmVault5 m_Vault;

        public CFilePropertiesDlg(IEdmVault5 aVault, List<IEdmFile5> aFileList, List<IEdmFolder5> aFolderList, string aBitmapPath)
        {
            InitializeComponent();

            // A null or empty path hides the icon; otherwise the bitmap at that path is loaded and
            // turned into an icon through a native icon handle.
            if (String.IsNullOrEmpty(aBitmapPath))
            {
                this.ShowIcon = false;
            }
            else
            {
                this.ShowIcon = true;
                Bitmap bmp = new Bitmap(aBitmapPath);
                IntPtr hIcon = bmp.GetHicon();
                Icon = Icon.FromHandle(hIcon);
            }
            m_FileList = aFileList;
            m_FolderList = aFolderList;
            m_Vault = aVault;

            // The title is the first file's local path in the first folder, so an empty list
            // throws ArgumentOutOfRangeException here, before the dialog is ever shown.
            this.Text = m_FileList[0].GetLocalPath(m_FolderList[0].ID);
        }

        public DialogResult ShowDialogEx()
        {
            try
            {
                // These names must match the case labels in fillListView exactly, including letter
                // case, or their cells are not filled.
                setColumnValues(new string[] { "ModelFullName", "File ID", "Folder ID",
                    "locale Version", "last Version", "File Date", "Locked on", "Locked by",
                    "Locked in"});
                fillListView();

                return this.ShowDialog();
            }
            catch (System.Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// The designer also gives this button DialogResult OK; the handler sets it again and
        /// closes the form explicitly.
        /// </summary>
        private void button1_Click(object sender, EventArgs e)
        {
            this.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.Close();
        }

        /// <summary>
        /// Replaces all existing columns; null or empty names are skipped, so nine names give nine
        /// columns of width 120 each.
        /// </summary>
        public void setColumnValues(string[] aCols)
        {
            try
            {
                listView1.Columns.Clear();
                foreach (string lCol in aCols)
                {
                    if (!string.IsNullOrEmpty(lCol))
                    {
                        ColumnHeader lColHeader = listView1.Columns.Add(lCol);
                        lColHeader.Width = 120;
                    }
                }
                listView1.Update();
            }
            catch (System.Exception)
            {
                throw;
            }
        }
        
        private void fillListView()
        {
            try
            {
                listView1.Items.Clear();
                listView1.Update();

                for (int i = 0; i < m_FileList.Count; i++)
                {
                    // The first column that yields a value becomes the item's main text and each
                    // later one is added as a subitem, so cells line up with headers left to
                    // right.
                    ListViewItem lItem = null;
                    IEdmFile5 lLocalFile = m_FileList[i];
                    IEdmFolder5 lLocalFolder = m_FolderList[i];
                    
                    // A header whose text matches no case adds no cell, which shifts every later
                    // value one column to the left.
                    foreach (ColumnHeader lColumn in listView1.Columns)
                    {
                        // The version and date calls take the folder ID by ref as an object, so
                        // this variable is set to the folder ID again before each such call.
                        object lVarOut;
                        switch (lColumn.Text)
                        {
                            case "ModelFullName":
                                string lFullName = lLocalFile.GetLocalPath(lLocalFolder.ID);

                                if (lItem == null)
                                    lItem = new ListViewItem(lFullName);
                                else
                                    lItem.SubItems.Add(lFullName);
                                break;

                            case "File ID":
                                string lID = Convert.ToString(lLocalFile.ID);

                                if (lItem == null)
                                    lItem = new ListViewItem(lID);
                                else
                                    lItem.SubItems.Add(lID);
                                break;
                            case "Folder ID":
                                string lFolderID = Convert.ToString(lLocalFolder.ID);

                                if (lItem == null)
                                    lItem = new ListViewItem(lFolderID);
                                else
                                    lItem.SubItems.Add(lFolderID);
                                break;
                            case "locale Version":
                                lVarOut = lLocalFolder.ID;
                                string lLocalVersion = Convert.ToString(lLocalFile.GetLocalVersionNo(ref lVarOut));
                                
                                if (lItem == null)
                                    lItem = new ListViewItem(lLocalVersion);
                                else
                                    lItem.SubItems.Add(lLocalVersion);
                                break;
                            case "last Version":
                                // The file object is cast to IEdmEnumeratorVersion5 to read its
                                // version count; the cast throws InvalidCastException if the
                                // object doesn't implement that interface.
                                string lLastVersion = Convert.ToString(((IEdmEnumeratorVersion5)lLocalFile).VersionCount);

                                if (lItem == null)
                                    lItem = new ListViewItem(lLastVersion);
                                else
                                    lItem.SubItems.Add(lLastVersion);
                                break;
                            case "File Date":
                                lVarOut = lLocalFolder.ID;
                                // The cast to object makes Convert.ToString(object) format
                                // whatever value the date call returns.
                                string lFileDate = Convert.ToString((object)lLocalFile.GetLocalFileDate(ref lVarOut));
                                
                                if (lItem == null)
                                    lItem = new ListViewItem(lFileDate);
                                else
                                    lItem.SubItems.Add(lFileDate);
                                break;
                            case "Locked on":
                                string lLockedOn = lLocalFile.LockedOnComputer;

                                if (lItem == null)
                                    lItem = new ListViewItem(lLockedOn);
                                else
                                    lItem.SubItems.Add(lLockedOn);
                                break;
                            case "Locked by":
                                string lLockedBy;
                                // A null user gives an empty string, so this column still gets a
                                // cell and later columns stay aligned.
                                if (lLocalFile.LockedByUser != null)
                                    lLockedBy = lLocalFile.LockedByUser.Name;
                                else
                                    lLockedBy = "";
                                
                                if (lItem == null)
                                    lItem = new ListViewItem(lLockedBy);
                                else
                                    lItem.SubItems.Add(lLockedBy);
                                break;
                            case "Locked in":
                                string lLockedIn;
                                // A null folder is handled the same way, giving an empty cell
                                // instead of a NullReferenceException.
                                if (lLocalFile.LockedInFolder != null)
                                    lLockedIn = lLocalFile.LockedInFolder.LocalPath;
                                else
                                    lLockedIn = "";
                                
                                if (lItem == null)
                                    lItem = new ListViewItem(lLockedIn);
                                else
                                    lItem.SubItems.Add(lLockedIn);
                                break;
                        }
                    }

                    // The row is added only after all columns are processed, so it holds every
                    // cell for this file.
                    listView1.Items.Add(lItem);
                }
                // Forces a redraw after all rows have been added.
                listView1.Update();
            }
            catch (System.Exception)
            {
                throw;
            }
        }
    }
}
