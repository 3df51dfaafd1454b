/*
 * Reads and writes the reference structure of vault files. getTree and getWhereUsed build a
 * document tree by recursing through a file's reference tree, down to children or up to parents,
 * adding one child document per reference until a level limit. updateReferences_Tree,
 * addCustomReferences and update_Trees go the other way: they turn child documents into custom
 * references of their parent's file. Each child is resolved to a vault file by its FileID,
 * FolderID and ModelFullName fields. getComputedBomRows turns the rows of a computed BOM into
 * child documents.
 */
using System;
using System.Collections.Generic;
using System.IO;
using EPDM.Interop.epdm;
using XPlmComDataTypes;

namespace PDMPConnector
{
    /// <summary>The reference structure of vault files: design trees, where-used trees, custom references and computed BOMs.</summary>
    public class CPDMPStructure
    {
        private readonly IEdmVault5 m_Vault;
        private readonly CPDMPUtilities m_Utilities;

        public CPDMPStructure(IEdmVault5 aVault, CPDMPUtilities aUtilities)
        {
            m_Vault = aVault;
            m_Utilities = aUtilities;
        }

        /// <summary>The file's details at aLevel and, as children, the files it references down to aMaxLevel.</summary>
        public void getTree(IEdmFile5 aFile, IEdmFolder5 aFolder, int aVersion, int aLevel, int aMaxLevel, ref IXPlmDocument aDoc)
        {
            fillTree(aFile, aFolder, aVersion, aLevel, aMaxLevel, aDoc, false);
        }

        /// <summary>The file's details at aLevel and, as children, the files that reference it up to aMaxLevel.</summary>
        public void getWhereUsed(IEdmFile5 aFile, IEdmFolder5 aFolder, int aVersion, int aLevel, int aMaxLevel, ref IXPlmDocument aDoc)
        {
            fillTree(aFile, aFolder, aVersion, aLevel, aMaxLevel, aDoc, true);
        }

        /// <summary>
        /// Fills aDoc with the file's details and its Level, then descends from the reference tree
        /// of the requested version.
        /// </summary>
        private void fillTree(IEdmFile5 aFile, IEdmFolder5 aFolder, int aVersion, int aLevel, int aMaxLevel, IXPlmDocument aDoc, bool aParents)
        {
            m_Utilities.getFileAndFolderDetails(aFile, aFolder, ref aDoc);
            aDoc.ParameterList.FieldCollection.AddField("Level", Convert.ToString(aLevel));
            addReferences(aFile.GetReferenceTree(aFolder.ID, aVersion), aVersion, aLevel, aMaxLevel, aDoc, aParents);
        }

        private void addReferences(IEdmReference5 aReference, int aVersion, int aLevel, int aMaxLevel, IXPlmDocument aDoc, bool aParents)
        {
            // The limit is checked before any child is read. With aLevel 0 and aMaxLevel 2, the
            // root gets children at level 1 and grandchildren at level 2, and no deeper; aMaxLevel
            // 0 leaves only the root's own details.
            if (aLevel >= aMaxLevel)
            {
                return;
            }
            string aProjectName = "";
            // Parents are read at the given version. The child walk passes true as its second
            // argument only at level 0, and it fills aProjectName, which each child's details then
            // receive.
            IEdmPos5 pos = aParents ? aReference.GetFirstParentPosition(aVersion, false) : aReference.GetFirstChildPosition(ref aProjectName, aLevel == 0, false, 0);
            while (!pos.IsNull)
            {
                IEdmReference5 aChildRef = aParents ? aReference.GetNextParent(pos) : aReference.GetNextChild(pos);
                IXPlmDocument aChild = new CXPlmDocumentClass();
                m_Utilities.getReferenceDetails((IEdmReference10)aChildRef, aProjectName, aLevel + 1, ref aChild);
                aDoc.Children.Add(aChild);
                // Deeper references are followed with version 0, not with the version asked for at
                // the top.
                addReferences(aChildRef, 0, aLevel + 1, aMaxLevel, aChild, aParents);
            }
        }

        /// <summary>Sets the custom references of each file of the tree to the files of its child documents (field Quantity, default 1).</summary>
        public void updateReferences_Tree(IEdmAddCustomRefs2 aAddRefs, IEdmFile5 aFile, IEdmFolder5 aFolder, string aName, int aLevel, IXPlmDocument aDoc)
        {
            // The top call passes null, creates the utility and passes it down, so every file in
            // the tree queues its references into the same utility.
            IEdmAddCustomRefs2 addRefs = aAddRefs ?? (IEdmAddCustomRefs2)((IEdmVault7)m_Vault).CreateUtility(EdmUtility.EdmUtil_AddCustomRefs);
            listReferences(addRefs, aFile, aDoc.Children);
            foreach (IXPlmDocument child in aDoc.Children)
            {
                // Only a child that has children of its own is resolved and recursed into; a child
                // whose file cannot be found is skipped along with its subtree.
                if (child.Children != null && child.Children.Count > 0)
                {
                    IEdmFile5 childFile;
                    IEdmFolder5 childFolder;
                    getFile(child, out childFile, out childFolder);
                    if (childFile != null)
                    {
                        updateReferences_Tree(addRefs, childFile, childFolder, childFile.Name, aLevel + 1, child);
                    }
                }
            }
            // Only the top call commits, so all queued references are created in one
            // CreateReferences call; a false result throws with message PDMP0055.
            if (aAddRefs == null && !addRefs.CreateReferences())
            {
                throw new Exception(CGlobals.Instance.XPlmUtility.GetMessage("PDMP0055"));
            }
        }

        public void deleteAllCustomReferences(IEdmFile5 aFile, IEdmFolder5 aFolder)
        {
            IEdmAddCustomRefs2 addRefs = (IEdmAddCustomRefs2)((IEdmVault7)m_Vault).CreateUtility(EdmUtility.EdmUtil_AddCustomRefs);
            string[] paths = new string[0];
            int[] quantities = new int[0];
            // Queues empty path and quantity arrays for the file, then commits them.
            addRefs.AddReferencesPath2(aFile.ID, ref paths, ref quantities);
            addRefs.CreateReferences();
        }

        public void addCustomReferences(IEdmVault5 aVault, IEdmFile5 aFile, IEdmFolder5 aFolder, IXPlmDocumentCollection aChildren)
        {
            IEdmAddCustomRefs2 addRefs = (IEdmAddCustomRefs2)((IEdmVault7)aVault).CreateUtility(EdmUtility.EdmUtil_AddCustomRefs);
            listReferences(addRefs, aFile, aChildren);
            if (!addRefs.CreateReferences())
            {
                throw new Exception(CGlobals.Instance.XPlmUtility.GetMessage("PDMP0055"));
            }
        }

        /// <summary>
        /// Sets the custom references of the file and of every file below it to their child documents. Files found are
        /// kept in aFiles (key: the lower-case path). With aDeleteVirtualDocs, files that lose their last parent here and
        /// have no content (virtual documents) are deleted from the vault.
        /// </summary>
        public void update_Trees(IEdmVault5 aVault, IEdmFile5 aFile, IEdmFolder5 aFolder, IXPlmDocumentCollection aChildren, ref Dictionary<string, KeyValuePair<IEdmFile5, IEdmFolder5>> aFiles, bool aDeleteVirtualDocs)
        {
            // The former children are captured before the references are replaced, so that
            // afterwards each can be checked for whether anything still refers to it.
            List<IEdmReference5> oldRefs = new List<IEdmReference5>();
            if (aDeleteVirtualDocs)
            {
                string aProjectName = "";
                IEdmReference5 tree = aFile.GetReferenceTree(aFolder.ID, 0);
                IEdmPos5 pos = tree.GetFirstChildPosition(ref aProjectName, true, false, 0);
                while (!pos.IsNull)
                {
                    oldRefs.Add(tree.GetNextChild(pos));
                }
            }
            // References are replaced before the virtual-document check, because a former child
            // counts as unused only once it has lost this parent.
            addCustomReferences(aVault, aFile, aFolder, aChildren);
            foreach (IEdmReference5 oldRef in oldRefs)
            {
                deleteIfUnusedVirtual(oldRef);
            }
            foreach (IXPlmDocument child in aChildren)
            {
                string sModelFullname = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                KeyValuePair<IEdmFile5, IEdmFolder5> found;
                // The dictionary is created on first use when the caller passes null; as a ref
                // parameter, it reaches the caller afterwards.
                if (aFiles == null)
                {
                    aFiles = new Dictionary<string, KeyValuePair<IEdmFile5, IEdmFolder5>>();
                }
                // Keys are lower-cased, so C:\Vault\A.sldasm and c:\vault\a.SLDASM share one entry
                // and the file is resolved only once across the whole tree.
                if (!aFiles.TryGetValue(sModelFullname.ToLower(), out found))
                {
                    IEdmFile5 childFile;
                    IEdmFolder5 childFolder;
                    getFile(child, out childFile, out childFolder);
                    found = new KeyValuePair<IEdmFile5, IEdmFolder5>(childFile, childFolder);
                    // Only resolved files with a non-empty name are cached, so an unresolved child
                    // is looked up again each time it appears.
                    if (childFile != null && !string.IsNullOrEmpty(sModelFullname))
                    {
                        aFiles.Add(sModelFullname.ToLower(), found);
                    }
                }
                // A file that appears under several parents has its subtree processed once per
                // appearance; the cache saves only the lookup.
                if (found.Key != null && child.Children != null && child.Children.Count > 0)
                {
                    update_Trees(aVault, found.Key, found.Value, child.Children, ref aFiles, aDeleteVirtualDocs);
                }
            }
        }

        private void deleteIfUnusedVirtual(IEdmReference5 aRef)
        {
            IEdmFile5 file = aRef.File;
            IEdmFolder5 folder = aRef.Folder;
            // Any remaining parent keeps the file.
            if (!aRef.GetFirstParentPosition(0, false).IsNull)
            {
                return;
            }
            string localPath = file.GetLocalPath(folder.ID);
            object oPath = localPath;
            // The file counts as virtual when it has no local version (0), no local file, or a
            // local file of zero bytes; e.g. a 0-byte local copy with no parent left is deleted.
            if (file.GetLocalVersionNo(ref oPath) == 0 || !File.Exists(localPath) || new FileInfo(localPath).Length == 0)
            {
                m_Utilities.log(9, "virtual document is deleted: " + localPath);
                folder.DeleteFile(0, file.ID, true);
            }
        }

        private void listReferences(IEdmAddCustomRefs2 aAddRefs, IEdmFile5 aFile, IXPlmDocumentCollection aChildren)
        {
            // paths and quantities are parallel lists: the entries at each index belong to the
            // same child.
            List<string> paths = new List<string>();
            List<int> quantities = new List<int>();
            if (aChildren != null)
            {
                foreach (IXPlmDocument child in aChildren)
                {
                    paths.Add(child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName));
                    string sQuantity = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmQuantityName);
                    // An empty quantity counts as 1, e.g. an empty value gives 1 and "3" gives 3;
                    // text that is not a whole number makes Convert.ToInt32 throw FormatException.
                    quantities.Add(string.IsNullOrEmpty(sQuantity) ? 1 : Convert.ToInt32(sQuantity));
                }
            }
            // With no children both arrays are empty, and they are still passed on.
            string[] aPaths = paths.ToArray();
            int[] aQuantities = quantities.ToArray();
            aAddRefs.AddReferencesPath2(aFile.ID, ref aPaths, ref aQuantities);
        }

        private void getFile(IXPlmDocument aDoc, out IEdmFile5 aFile, out IEdmFolder5 aFolder)
        {
            IFieldCollection fields = aDoc.ParameterList.FieldCollection;
            m_Utilities.getFileAndFolder(m_Vault, fields.getItemByName2(CGlobals.XPlmFileIDName), fields.getItemByName2(CGlobals.XPlmFolderIDName),
                fields.getItemByName2(CGlobals.XPlmModelFullNameName), out aFile, out aFolder);
        }

        /// <summary>
        /// The rows of a computed BOM as child documents (one field per column caption, and Level, ModelFullName, FileID),
        /// added to aParent or to a new document; the columns are its table "Columns".
        /// </summary>
        public IXPlmDocument getComputedBomRows(object[] aRows, IFieldCollectionTable aColumns, IXPlmDocument aParent)
        {
            // Without aParent the rows go into a new document; the document that receives them is
            // returned either way.
            IXPlmDocument result = aParent ?? new CXPlmDocumentClass();
            if (aColumns != null)
            {
                // The column definitions are attached as a table named Columns before any row is
                // added; with null rows only this table is added.
                ITable table = new CTableClass();
                table.Name = "Columns";
                table.FieldCollectionTable = aColumns;
                result.ParameterList.TableCollection.Add(table);
            }
            if (aRows == null)
            {
                return result;
            }
            foreach (object row in aRows)
            {
                IEdmBomCell cell = (IEdmBomCell)row;
                IXPlmDocument rowDoc = new CXPlmDocumentClass();
                rowDoc.ParameterList.FieldCollection.AddField("Level", Convert.ToString(cell.GetTreeLevel()));
                rowDoc.ParameterList.FieldCollection.AddField(CGlobals.XPlmModelFullNameName, cell.GetPathName());
                rowDoc.ParameterList.FieldCollection.AddField(CGlobals.XPlmFileIDName, Convert.ToString(cell.GetItemID()));
                if (aColumns != null)
                {
                    foreach (IFieldCollection column in aColumns)
                    {
                        object value, computed;
                        string configuration;
                        bool readOnly;
                        // Each column's ColumnID and EdmBomColumnType fields select the value read
                        // from the cell; only that value goes into the row.
                        cell.GetVar(Convert.ToInt32(column.getItemByName("ColumnID").Value), (EdmBomColumnType)column.getItemByName("EdmBomColumnType").Value,
                            out value, out computed, out configuration, out readOnly);
                        // The field is named after the column's caption; a null value becomes an
                        // empty string.
                        rowDoc.ParameterList.FieldCollection.AddField(column.getItemByName2("Caption"), value == null ? "" : Convert.ToString(value));
                    }
                }
                result.Children.Add(rowDoc);
            }
            return result;
        }
    }
}
