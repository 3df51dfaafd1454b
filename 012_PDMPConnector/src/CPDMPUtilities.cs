/*
 * Turns PDM vault objects (files, folders, references, batch-list rows, card variables,
 * dictionaries, reference items of batch utilities) into XPlm documents made of fields, structures
 * and tables, and writes values from such documents back into the vault. Lookup helpers resolve a
 * file and folder from IDs or a path. The detail builders then append fields to a document the
 * caller passes by ref. Companion helpers merge documents, parse semicolon-separated flag names
 * into enum sums, and read or set reference-item properties. Logging goes through the shared
 * global log and only writes anything when that log is enabled.
 */
using EPDM.Interop.epdm;
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using XPlmComDataTypes;

namespace PDMPConnector {
    public partial class CPDMPUtilities {

        /// <summary>
        /// Holds no state; every method works only on its arguments and the shared globals.
        /// </summary>
        public CPDMPUtilities() {
        }

        /// <summary>
        /// Follows InnerException links recursively down to the last exception in the chain. For a
        /// chain A wrapping B wrapping C the result is C, for an exception with no inner one it is
        /// that exception, and for null it is null.
        /// </summary>
        public Exception getInnerstException(Exception ex) {
            Exception result = null;
            if (ex != null) {
                if (ex.InnerException != null) {
                    result = this.getInnerstException(ex.InnerException);
                }
                else {
                    result = ex;
                }
            }
            return result;
        }

        /// <summary>
        /// Both outputs are set to null first, so a lookup branch that is not taken leaves its
        /// output null. If both IDs are empty, the file and its folder are resolved from the full
        /// path. Otherwise each non-empty ID is looked up on its own, so giving only a file ID
        /// yields a file with a null folder. IDs must be decimal integers; Convert.ToInt32 throws
        /// FormatException on anything else.
        /// </summary>
        public void getFileAndFolder(IEdmVault5 aVault, string aFileID, string aFolderID, string aModelFullPath, out IEdmFile5 aFile, out IEdmFolder5 aFolder) {
            try {
                aFile = null;
                aFolder = null;
                if ((string.IsNullOrEmpty(aFileID) == true) && (string.IsNullOrEmpty(aFolderID) == true)) {
                    // The vault returns the folder through its out parameter together with the
                    // file.
                    aFile = aVault.GetFileFromPath(aModelFullPath, out aFolder);
                } else {
                    if (string.IsNullOrEmpty(aFileID) == false) {
                        // GetObject returns the generic object interface, which is cast to the
                        // file interface the callers need.
                        IEdmObject5 iEdmObject5 = aVault.GetObject(EdmObjectType.EdmObject_File, Convert.ToInt32(aFileID));
                        aFile = (IEdmFile5)iEdmObject5;
                    }
                    if (string.IsNullOrEmpty(aFolderID) == false) {
                        IEdmObject5 iEdmObject5 = aVault.GetObject(EdmObjectType.EdmObject_Folder, Convert.ToInt32(aFolderID));
                        aFolder = (IEdmFolder5)iEdmObject5;
                    }
                }
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Same rule as getFileAndFolder for a folder alone: an empty ID means lookup by directory
        /// path, otherwise lookup by numeric folder ID.
        /// </summary>
        public void getFolder(IEdmVault5 aVault, string aFolderID, string aDirectoryPath, out IEdmFolder5 aFolder) {
            try {
                aFolder = null;
                if ((string.IsNullOrEmpty(aFolderID) == true)) {
                    aFolder = aVault.GetFolderFromPath(aDirectoryPath);
                } else if (string.IsNullOrEmpty(aFolderID) == false) {
                    IEdmObject5 iEdmObject5 = aVault.GetObject(EdmObjectType.EdmObject_Folder, Convert.ToInt32(aFolderID));
                    aFolder = (IEdmFolder5)iEdmObject5;
                }
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Appends the file's identity, version, lock and state data to the document's top-level
        /// field list. Nothing is added unless both file and folder are given; the folder's ID
        /// selects which local copy of the file the local path, revision, version and date refer
        /// to. The document and its ParameterList must already exist. Null vault, state, lock user
        /// or lock folder objects are written as empty strings, so those keys are always present
        /// after a successful call.
        /// </summary>
        public void getFileAndFolderDetails(IEdmFile5 aFile, IEdmFolder5 aFolder, ref IXPlmDocument aResultChild) {
            try {
                if ((aFolder != null) && (aFile != null)) {
                    string sLocalPath = aFile.GetLocalPath(aFolder.ID);
                    // The local-path calls take the path by ref as an object, and a ref argument
                    // can be changed by the callee, so this boxed copy is reset from sLocalPath
                    // before each such call.
                    object oLocalPath = sLocalPath;
                    aResultChild.ParameterList.FieldCollection.AddField(CGlobals.XPlmModelFullNameName, aFile.GetLocalPath(aFolder.ID));
                    aResultChild.ParameterList.FieldCollection.AddField(CGlobals.XPlmFileIDName, Convert.ToString(aFile.ID));
                    aResultChild.ParameterList.FieldCollection.AddField(CGlobals.XPlmFolderIDName, Convert.ToString(aFolder.ID));
                    aResultChild.ParameterList.FieldCollection.AddField("CurrentRevision", aFile.CurrentRevision);
                    aResultChild.ParameterList.FieldCollection.AddField("CurrentVersion", Convert.ToString(aFile.CurrentVersion));
                    aResultChild.ParameterList.FieldCollection.AddField("GetLocalPath", aFile.GetLocalPath(aFolder.ID));
                    aResultChild.ParameterList.FieldCollection.AddField("GetLocalRevisionName", aFile.GetLocalRevisionName(ref oLocalPath));
                    oLocalPath = sLocalPath;
                    aResultChild.ParameterList.FieldCollection.AddField("GetLocalVersionNo", aFile.GetLocalVersionNo(ref oLocalPath));
                    aResultChild.ParameterList.FieldCollection.AddField("IsLocked", Convert.ToString(aFile.IsLocked));
                    aResultChild.ParameterList.FieldCollection.AddField("LockedByUserID", Convert.ToString(aFile.LockedByUserID));
                    aResultChild.ParameterList.FieldCollection.AddField("LockedInFolderID", Convert.ToString(aFile.LockedInFolderID));
                    aResultChild.ParameterList.FieldCollection.AddField("LockedOnComputer", aFile.LockedOnComputer);
                    aResultChild.ParameterList.FieldCollection.AddField("LockPath", aFile.LockPath);
                    aResultChild.ParameterList.FieldCollection.AddField("Name", aFile.Name);
                    aResultChild.ParameterList.FieldCollection.AddField("ObjectType", aFile.ObjectType.ToString());
                    if (aFile.Vault != null) {
                        aResultChild.ParameterList.FieldCollection.AddField(CGlobals.XPlmVaultNameName, aFile.Vault.Name);
                    } else {
                        aResultChild.ParameterList.FieldCollection.AddField(CGlobals.XPlmVaultNameName, "");
                    }
                    if (aFile.CurrentState != null) {
                        aResultChild.ParameterList.FieldCollection.AddField("CurrentState", aFile.CurrentState.Name);
                    } else {
                        aResultChild.ParameterList.FieldCollection.AddField("CurrentState", "");
                    }
                    oLocalPath = sLocalPath;
                    if((object)aFile.GetLocalFileDate(ref oLocalPath) != null) {
                        oLocalPath = sLocalPath;
                        aResultChild.ParameterList.FieldCollection.AddField("GetLocalFileDate", aFile.GetLocalFileDate(ref oLocalPath).ToString());
                    } else {
                        aResultChild.ParameterList.FieldCollection.AddField("GetLocalFileDate", "");
                    }
                    if (aFile.LockedByUser != null) {
                        aResultChild.ParameterList.FieldCollection.AddField("LockedByUser", aFile.LockedByUser.Name);
                    } else {
                        aResultChild.ParameterList.FieldCollection.AddField("LockedByUser", "");
                    }
                    if (aFile.LockedInFolder != null) {
                        aResultChild.ParameterList.FieldCollection.AddField("LockedInFolder", aFile.LockedInFolder.LocalPath);
                    } else {
                        aResultChild.ParameterList.FieldCollection.AddField("LockedInFolder", "");
                    }
                }
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Fills a document from one batch-listing row rather than from live file objects. File and
        /// folder IDs use Update2 so they can replace values already in the document; the remaining
        /// fields are appended. Extra columns come from moColumnData, whose entries line up by
        /// index with pBatchListCols, and each column caption becomes a field name. When pResult is
        /// null nothing is written.
        /// </summary>
        public void getFileAndFolderDetails(IEdmVault5 pVault, EdmListCol[] pBatchListCols, EdmListFile pFileRef, ref IXPlmDocument pResult) {
            try {
                if(pResult != null) {
                    IField itemColFileID = new CFieldClass();
                    itemColFileID.Name = CGlobals.XPlmFileIDName;
                    itemColFileID.Value = Convert.ToString(pFileRef.mlFileID);
                    pResult.ParameterList.FieldCollection.Update2(itemColFileID);

                    IField itemColFldID = new CFieldClass();
                    itemColFldID.Name = CGlobals.XPlmFolderIDName;
                    itemColFldID.Value = Convert.ToString(pFileRef.mlFolderID);
                    pResult.ParameterList.FieldCollection.Update2(itemColFldID);

                    pResult.ParameterList.FieldCollection.AddField("mbsLockComputer", pFileRef.mbsLockComputer);
                    pResult.ParameterList.FieldCollection.AddField("mbsLockPath", pFileRef.mbsLockPath);
                    pResult.ParameterList.FieldCollection.AddField("mbsLockUser", pFileRef.mbsLockUser);
                    pResult.ParameterList.FieldCollection.AddField("mbsRevisionName", pFileRef.mbsRevisionName);

                    string sLatestVersion = Convert.ToString(pFileRef.mlLatestVersion);
                    pResult.ParameterList.FieldCollection.AddField("mlLatestVersion", sLatestVersion);

                    string sLocalVersion = Convert.ToString(pFileRef.mlLocalVersion);
                    pResult.ParameterList.FieldCollection.AddField("mlLocalVersion", sLocalVersion);
                    // A local version of 0 is shown as a dash in the combined text. For example,
                    // local 0 and latest 5 give "-/5", while local 3 and latest 5 give "3/5".
                    if(sLocalVersion == "0") {
                        sLocalVersion = "-";
                    }
                    pResult.ParameterList.FieldCollection.AddField("Version", string.Format("{0}/{1}", sLocalVersion, sLatestVersion));

                    pResult.ParameterList.FieldCollection.AddField("moCurrentState", pFileRef.moCurrentState.mbsStateName);
                    // The file date is read from the file system using a model full name that must
                    // already be in the document, so callers add that field before this call; if
                    // it is missing or empty the date is left empty.
                    string sModelFullname = pResult.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                    pResult.ParameterList.FieldCollection.AddField("mdFileDate", string.IsNullOrEmpty(sModelFullname) ? "" : new FileInfo(sModelFullname).LastWriteTime.ToString());
                    if (pVault != null) {
                        pResult.ParameterList.FieldCollection.AddField(CGlobals.XPlmVaultNameName, pVault.Name);
                    } else {
                        pResult.ParameterList.FieldCollection.AddField(CGlobals.XPlmVaultNameName, "");
                    }
                    if((pFileRef.moColumnData != null) && (pBatchListCols != null)) {
                        // Column values are boxed per row; each non-null value is stored via
                        // ToString and a null one as an empty string.
                        object[] array = (object[])pFileRef.moColumnData;
                        for(int i = 0; i < array.Length; i++) {
                            string aKey = ((EdmListCol)pBatchListCols.GetValue(i)).mbsCaption;
                            string aValue = "";
                            if(array[i] != null) {
                                aValue = array[i].ToString();
                            }
                            pResult.ParameterList.FieldCollection.AddField(aKey, aValue);
                        }
                    }
                }
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Describes a folder and then reads its data card. Path, ID, type, name, parent and vault
        /// name go to the top-level fields. Each card control bound to a variable (variable ID
        /// above 0) has its value read from the folder and stored by variable name in a new
        /// structure. The structure is added to the document before the loop fills it. Nothing is
        /// written unless both vault and folder are given.
        /// </summary>
        public void getFolderDetails(IEdmVault5 aVault, IEdmFolder5 aFolder, ref IXPlmDocument aResultChild) {
            try {
                if ((aVault != null) && (aFolder != null)) {
                    string sLocalPath = aFolder.LocalPath;
                    aResultChild.ParameterList.FieldCollection.AddField(CGlobals.XPlmModelFullNameName, sLocalPath);
                    aResultChild.ParameterList.FieldCollection.AddField(CGlobals.XPlmFolderIDName, Convert.ToString(aFolder.ID));
                    aResultChild.ParameterList.FieldCollection.AddField("ObjectType", aFolder.ObjectType.ToString());
                    aResultChild.ParameterList.FieldCollection.AddField("Name", aFolder.Name);
                    // The root folder has its parent field set to empty; only non-root folders
                    // have ParentFolder read, matched by comparing local paths with the vault
                    // root.
                    if (aFolder.LocalPath != aVault.RootFolder.LocalPath) {
                        aResultChild.ParameterList.FieldCollection.AddField("ParentFolder", aFolder.ParentFolder.LocalPath);
                    } else {
                        aResultChild.ParameterList.FieldCollection.AddField("ParentFolder", "");
                    }
                    if (aFolder.Vault != null) {
                        aResultChild.ParameterList.FieldCollection.AddField(CGlobals.XPlmVaultNameName, aFolder.Vault.Name);
                    } else {
                        aResultChild.ParameterList.FieldCollection.AddField(CGlobals.XPlmVaultNameName, "");
                    }
                    // The folder object is cast to the variable enumerator and the vault to the
                    // variable manager; both casts rely on those COM objects implementing these
                    // interfaces.
                    IEdmEnumeratorVariable5 aEnumVar = (IEdmEnumeratorVariable5)aFolder;
                    IEdmVariableMgr5 aVarMgr = (IEdmVariableMgr5)aVault;
                    IEdmCard5 card = aFolder.GetCard(CGlobals.XPlmFolderExtension);
                    IEdmPos5 pos = card.GetFirstControlPosition();
                    IStructure aVarSet = new CStructureClass();
                    aVarSet.Name = CGlobals.XPlmVariableSetName;
                    aResultChild.ParameterList.StructureCollection.Add(aVarSet);
                    // Walks the card controls with a position cursor; GetNextControl advances pos,
                    // and the loop ends when the position becomes null.
                    while (pos.IsNull == false) {
                        IEdmCardControl6 ctrl6 = (IEdmCardControl6)card.GetNextControl(pos);
                        EdmCtrlType ctrlType = ctrl6.ControlType;
                        int varId = ctrl6.VariableID;
                        if (varId > 0) {
                            object oVarId = varId;
                            IEdmVariable5 aVar = aVarMgr.GetVariable(ref oVarId);
                            object aValue = null;
                            // Folder values are read with an empty configuration name; a null
                            // value is stored as an empty string.
                            aEnumVar.GetVar(aVar.Name, "", out aValue);
                            if (aValue != null) {
                                aVarSet.FieldCollection.AddField(aVar.Name, aValue.ToString());
                            } else {
                                aVarSet.FieldCollection.AddField(aVar.Name, "");
                            }
                        }
                    }
                }
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Reads the field named after the enum type from the "Flags" structure and sums the enum
        /// values of its semicolon-separated names. For example, "A;B" with A = 1 and B = 4 gives
        /// 5. A name listed twice is added twice. Each part must be an exact member name; an empty
        /// field value yields one empty part, which Enum.Parse rejects with an exception. Missing
        /// input, structure or field gives 0.
        /// </summary>
        public int combineDlgFlags(Type aEnumType, IXPlmDocument pInput) {
            int result = 0;
            try {
                result = 0;
                if((pInput != null) && (pInput.ParameterList != null)) {
                    IStructure flags = pInput.ParameterList.getStructure("Flags");
                    if(flags != null) {
                        IField field = flags.FieldCollection.getItemByName(aEnumType.Name);
                        if(field != null) {
                            string[] parts = field.StringValue.Split(";".ToCharArray());
                            for(int i = 0; i < parts.Length; i++) {
                                string val = parts[i];
                                int flagValue = (int)Enum.Parse(aEnumType, val);
                                result += flagValue;
                            }
                        }
                    }
                }
            }catch(Exception ex) {
                throw;
            }
            return result;
        }

        /// <summary>
        /// Same summing of semicolon-separated enum names as the other overload, but the field is
        /// looked up directly in the given collection instead of in a "Flags" structure.
        /// </summary>
        public int combineDlgFlags(Type enumType, IFieldCollection pFieldcoll) {
            int result = 0;
            try {
                result = 0;
                if(pFieldcoll != null) {
                    IField field = pFieldcoll.getItemByName(enumType.Name);
                    if(field != null) {
                        string[] parts = field.StringValue.Split(";".ToCharArray());
                        for(int i = 0; i < parts.Length; i++) {
                            string val = parts[i];
                            int flagValue = (int)Enum.Parse(enumType, val);
                            result += flagValue;
                        }
                    }
                }
            }catch(Exception ex) {
                throw;
            }
            return result;
        }

        /// <summary>
        /// Creates the document and its parameter list when either is missing, then reuses
        /// getFileAndFolderDetails for the referenced file and appends the reference's own data.
        /// The caller passes the project name and nesting level through, and they are stored as
        /// given. A null reference leaves aResult untouched.
        /// </summary>
        public void getReferenceDetails(IEdmReference10 aReference, string aProjectName, int aLevel, ref IXPlmDocument aResult) {
            try {
                if (aReference != null) {
                    if (aResult == null) {
                        aResult = new CXPlmDocumentClass();
                    }
                    if (aResult.ParameterList == null) {
                        aResult.ParameterList = new CParameterListClass();
                    }
                    IEdmFile5 aFile = aReference.File;
                    IEdmFolder5 aFolder = aReference.Folder;
                    this.getFileAndFolderDetails(aFile, aFolder, ref aResult);
                    string aReferencedAs = aReference.ReferencedAs;
                    string aRefConfiguration = aReference.RefConfiguration;
                    int aVersionLocal = aReference.VersionLocal;
                    int aVersionRef = aReference.VersionRef;
                    int aRefCount = aReference.RefCount;
                    aResult.ParameterList.FieldCollection.AddField("ReferencedAs", aReferencedAs);
                    aResult.ParameterList.FieldCollection.AddField("RefConfiguration", aRefConfiguration);
                    aResult.ParameterList.FieldCollection.AddField("VersionLocal", Convert.ToString(aVersionLocal));
                    aResult.ParameterList.FieldCollection.AddField("VersionRef", Convert.ToString(aVersionRef));
                    aResult.ParameterList.FieldCollection.AddField("RefCount", Convert.ToString(aRefCount));
                    aResult.ParameterList.FieldCollection.AddField("ProjectName", aProjectName);
                    aResult.ParameterList.FieldCollection.AddField("Level", Convert.ToString(aLevel));
                }
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Indexes documents by the string value of one named field. The dictionary is created on
        /// the first document only, so a null or empty collection returns null rather than an empty
        /// dictionary. Any document lacking the key field throws. On duplicate keys the first
        /// document is kept; with toLower set, "A.SLDPRT" and "a.sldprt" count as the same key.
        /// </summary>
        public Dictionary<string, IXPlmDocument> getDicFromDocCollection(string aKeyName, IXPlmDocumentCollection aDocColl, bool toLower) {
            try {
                Dictionary<string, IXPlmDocument> result = null;
                if (aDocColl != null) {
                    foreach (IXPlmDocument doc in aDocColl) {
                        IField item = doc.ParameterList.FieldCollection.getItemByName(aKeyName);
                        if (item == null) {
                            throw new Exception("field '" + aKeyName + "' does not exist in parameterlist");
                        }
                        string strKeyValue = item.StringValue;
                        if (toLower == true) {
                            strKeyValue = strKeyValue.ToLower();
                        }
                        if (result == null) {
                            result = new Dictionary<string, IXPlmDocument>();
                        }
                        if (result.ContainsKey(strKeyValue) == false) {
                            result.Add(strKeyValue, doc);
                        }
                    }
                }
                return result;
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Reads, for the given configuration, each variable named by a field of aVariableset and
        /// appends its value to the top-level fields under the same name, storing null as an empty
        /// string. Only the field names of the set matter; their values are ignored. The set itself
        /// must be non-null because its count is read before anything else, and an empty set adds
        /// nothing.
        /// </summary>
        public void getFileVariables(IEdmFile5 aFile, IEdmFolder5 aFolder, string aConfiguration, IStructure aVariableset, ref IXPlmDocument aResult) {
            try {
                if (aFile != null && aFolder != null && aVariableset.FieldCollection.Count > 0) {
                    IEdmEnumeratorVariable5 aEnumVar = aFile.GetEnumeratorVariable("");
                    foreach (IField item in aVariableset.FieldCollection) {
                        string varName = item.Name;
                        object aValue = null;
                        aEnumVar.GetVar(varName, aConfiguration, out aValue);
                        if (aValue == null) {
                            aValue = "";
                        }
                        aResult.ParameterList.FieldCollection.AddField(varName, aValue.ToString());
                    }
                }
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Writes every field of the document's variable-set structure into the file for the given
        /// configuration. The final CloseFile(true) on the version-8 interface runs only after all
        /// values are set, so the whole set is committed in one step; without a variable-set
        /// structure nothing is written or closed.
        /// </summary>
        public void setFileVariables(IEdmFile5 aFile, IEdmFolder5 aFolder, string aConfiguration, IXPlmDocument aDoc) {
            try {
                if (aFile != null && aFolder != null) {
                    IEdmEnumeratorVariable5 aEnumVar = aFile.GetEnumeratorVariable("");
                    IStructure aVarSet = aDoc.ParameterList.getStructure(CGlobals.XPlmVariableSetName);
                    if (aVarSet != null) {
                        foreach (IField item in aVarSet.FieldCollection) {
                            string varName = item.Name;
                            object aValue = item.Value;
                            aEnumVar.SetVar(varName, aConfiguration, ref aValue, false);
                        }
                        ((IEdmEnumeratorVariable8)aEnumVar).CloseFile(true);
                    }
                }
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Accepts "0" and "1" as well as anything Convert.ToBoolean understands, i.e. "True" or
        /// "False" in any letter case. Other text throws FormatException, and a null field throws
        /// before any conversion.
        /// </summary>
        public bool getBooleanValue(IField aField) {
            try {
                bool result = false;
                string val = aField.StringValue;
                if(val == "0") {
                    result = false;
                }else if (val == "1") {
                    result = true;
                } else {
                    result = Convert.ToBoolean(val);
                }
                return result;
            } catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Builds one row per BOM column with its ID, variable data, flags, type, caption and
        /// width. The table is created lazily, so a null view or a view without columns returns
        /// null.
        /// </summary>
        public IFieldCollectionTable GetComputedBomColumns(IEdmBomView aBOMView) {
            try {
                IFieldCollectionTable result = null;
                if (aBOMView != null) {
                    EdmBomColumn[] aBomColumns = null;
                    aBOMView.GetColumns(out aBomColumns);

                    if (aBomColumns != null) {
                        for (int i = 0; i < aBomColumns.Length; i++) {
                            EdmBomColumn column = (EdmBomColumn)aBomColumns.GetValue(i);
                            IFieldCollection aFields = new CFieldCollectionClass();
                            aFields.AddField("ColumnID", column.mlColumnID);
                            aFields.AddField("VariableID", column.mlVariableID);
                            aFields.AddField("VariableType", column.mlVariableType);
                            aFields.AddField("Flags", column.mlFlags);
                            aFields.AddField("EdmBomColumnType", column.meType);
                            aFields.AddField("Caption", column.mbsCaption);
                            aFields.AddField("Width", column.mlWidth);
                            if (result == null) {
                                result = new CFieldCollectionTableClass();
                            }
                            result.Add(aFields);
                        }
                    }
                }
                return result;
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Both outputs default to false and an empty title. The show flag is only replaced when
        /// its field exists, and then goes through getBooleanValue, so "1", "0", "true" or "false"
        /// are accepted.
        /// </summary>
        public void prepareDialogProperties(IXPlmDocument pInput, out bool aShowDlg, out string aProgressbarTitle) {
            try {
                aShowDlg = false;
                aProgressbarTitle = "";
                if (pInput != null) {
                    aProgressbarTitle = pInput.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmProgressbarTitleName);
                    if (pInput.ParameterList.FieldCollection.getItemByName(CGlobals.XPlmShowDlgName) != null) {
                        aShowDlg = this.getBooleanValue(pInput.ParameterList.FieldCollection.getItemByName(CGlobals.XPlmShowDlgName));
                    }
                }
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Builds a one-file batch listing and reads the latest version from its only row.
        /// CreateListEx must run before GetFiles so the listing has its rows; the result is element
        /// 0 of that listing.
        /// </summary>
        public int getLatestVersion(IEdmVault8 aVault8, IEdmFile5 aFile, IEdmFolder5 aFolder) {
            try {
                IEdmBatchListing aBatchListUtil = (IEdmBatchListing)aVault8.CreateUtility(EdmUtility.EdmUtil_BatchList);
                IEdmBatchListing2 aBatchListUtil2 = (IEdmBatchListing2)aBatchListUtil;
                aBatchListUtil2.AddFileCfg(aFile.ID, DateTime.Now, aFile.ID, "", 0);
                EdmListCol[] aBatchListCols = null;
                aBatchListUtil2.CreateListEx("", 1, ref aBatchListCols, null);

                EdmListFile[] aFileRef = null;
                aBatchListUtil.GetFiles(ref aFileRef);

                return ((EdmListFile)aFileRef.GetValue(0)).mlLatestVersion;
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Maps a selection object to fields; the folder-ID field is filled from mlProjectID and
        /// the path is stored both as the model full name and under mbsPath.
        /// </summary>
        private IFieldCollection getEdmSelectionObjectProperties(EdmSelectionObject aSelObject) {
            try {
                IFieldCollection result = new CFieldCollectionClass();
                result.AddField(CGlobals.XPlmModelFullNameName, aSelObject.mbsPath);
                result.AddField(CGlobals.XPlmFileIDName, aSelObject.mlID);
                result.AddField(CGlobals.XPlmFolderIDName, aSelObject.mlProjectID);
                result.AddField("mbsPath", aSelObject.mbsPath);
                result.AddField("mlGetVersion", aSelObject.mlGetVersion);
                result.AddField("mlLatestVersion", aSelObject.mlLatestVersion);
                result.AddField("mlLocalVersion", aSelObject.mlLocalVersion);
                return result;
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Parses the semicolon-separated names of the "EdmRefItemProperty" field in "Flags" with
        /// aEnumType, then keeps only names containing "Edmrip_Check", each mapped to true. Other
        /// parsed names are dropped and repeated names are stored once. The dictionary is created
        /// on the first kept name, so with none the result is null.
        /// </summary>
        internal Dictionary<EdmRefItemProperty, object> getItemPropertyDictionary(Type aEnumType, IXPlmDocument pInput) {
            try {
                Dictionary<EdmRefItemProperty, object> result = null;
                if ((pInput != null) && (pInput.ParameterList != null)) {
                    IStructure flags = pInput.ParameterList.getStructure("Flags");
                    if (flags != null) {
                        IField field = flags.FieldCollection.getItemByName("EdmRefItemProperty");
                        if (field != null) {
                            string[] parts = field.StringValue.Split(";".ToCharArray());
                            for (int i = 0; i < parts.Length; i++) {
                                string val = parts[i];
                                EdmRefItemProperty property = (EdmRefItemProperty)Enum.Parse(aEnumType, val);
                                if (property.ToString().Contains("Edmrip_Check") == true) {
                                    if (result == null) {
                                        result = new Dictionary<EdmRefItemProperty, object>();
                                    }
                                    if (result.ContainsKey(property) == false) {
                                        result.Add(property, true);
                                    }
                                }
                            }
                        }
                    }
                }
                return result;
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Returns 0 when no handle field is present or it is empty; a non-numeric value throws
        /// from Convert.ToInt32.
        /// </summary>
        internal int getParentWindowHandle(IXPlmDocument pInput) {
            try {
                int result = 0;
                if ((pInput != null) && (pInput.ParameterList != null)) {
                    string sParentWindowHandle = pInput.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmParentWindowHandleName);
                    if (string.IsNullOrEmpty(sParentWindowHandle) == false) {
                        result = Convert.ToInt32(sParentWindowHandle);
                    }
                }
                return result;
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Applies every dictionary entry to every reference item of the given type in a batch
        /// utility. The property with underlying value 29 is handled apart from the rest: it is
        /// only set on items whose file ID property reads -1, while all other properties are set on
        /// every item. Nothing happens without both a utility and a dictionary.
        /// </summary>
        internal void setItemProperties(object pBatchUtility, EdmRefItemType enumItemType, Dictionary<EdmRefItemProperty, object> pItemPropsDic) {
            try {
                if ((pBatchUtility != null) && (pItemPropsDic != null)) {
                    IEdmRefItemContainer aRefItemContainer = (IEdmRefItemContainer)pBatchUtility;
                    object[] aRefItems = null;
                    aRefItemContainer.GetItems(enumItemType, out aRefItems);
                    if(aRefItems != null) {
                        for (int i = 0; i < aRefItems.Length; i++) {
                            IEdmRefItem aRefItem = (IEdmRefItem)aRefItems[i];
                            foreach(KeyValuePair<EdmRefItemProperty,object> item in pItemPropsDic) {
                                if(item.Key.Equals((EdmRefItemProperty)29) == true) {
                                    object fileId;
                                    aRefItem.GetProperty(EdmRefItemProperty.Edmrip_FileID, out fileId);
                                    if((int)fileId == -1) {
                                        aRefItem.SetProperty(item.Key, item.Value);
                                    }
                                } else {
                                    aRefItem.SetProperty(item.Key, item.Value);
                                }
                            }
                        }
                    }
                }
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Copies pDoc's contents into each document stored in its twin-collection field. The merge
        /// only runs when that collection holds more than one document; with one or none, and when
        /// the field is absent, nothing changes. A null document throws.
        /// </summary>
        public void updateTwinCollection(IXPlmDocument pDoc) {
            try {
                string twinCollectionName = CGlobals.XPlmTwinCollectionFieldName;
                if(pDoc == null) {
                    throw new Exception("updateTwinCollection : aDoc is NULL");
                }
                if(pDoc.ParameterList.FieldCollection.getItemByName(twinCollectionName) != null) {
                    IXPlmDocumentCollection twinCollection = (IXPlmDocumentCollection)pDoc.ParameterList.FieldCollection.getItemByName(twinCollectionName).Value;
                    if(twinCollection.Count > 1) {
                        foreach(object listItem in twinCollection) {
                            IXPlmDocument twinDoc = (IXPlmDocument)listItem;
                            this.updateDocument(pDoc, ref twinDoc);
                        }
                    }
                }
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Merges the source document into the target. Top-level fields are merged with
        /// FieldCollection.Update. A structure or table missing from the target is added as a copy
        /// built field by field, so later edits to the source's collections do not reach it. One
        /// that already exists is merged with Update instead. Both documents must be non-null,
        /// otherwise nothing is done.
        /// </summary>
        public void updateDocument(IXPlmDocument pSourceDoc, ref IXPlmDocument pTargetDoc) {
            try {
                if((pTargetDoc != null) && (pSourceDoc != null)) {
                    pTargetDoc.ParameterList.FieldCollection.Update(pSourceDoc.ParameterList.FieldCollection);
                    foreach(IStructure aSourceItem in pSourceDoc.ParameterList.StructureCollection) {
                        IStructure aTargetItem = pTargetDoc.ParameterList.getStructure(aSourceItem.Name);
                        if(aTargetItem == null) {
                            aTargetItem = new CStructureClass();
                            aTargetItem.Name = aSourceItem.Name;
                            aTargetItem.FieldCollection = new CFieldCollectionClass();
                            foreach(IField field in aSourceItem.FieldCollection) {
                                aTargetItem.FieldCollection.AddField(field.Name, field.Value);
                            }
                            pTargetDoc.ParameterList.StructureCollection.Add(aTargetItem);
                        } else {
                            aTargetItem.FieldCollection.Update(aSourceItem.FieldCollection);
                        }
                    }
                    foreach(ITable aSourceItem in pSourceDoc.ParameterList.TableCollection) {
                        ITable aTargetItem = pTargetDoc.ParameterList.getTable(aSourceItem.Name);
                        if(aTargetItem == null) {
                            aTargetItem = new CTableClass();
                            aTargetItem.Name = aSourceItem.Name;
                            aTargetItem.FieldCollectionTable = new CFieldCollectionTableClass();
                            foreach(IFieldCollection fieldsCollection in aSourceItem.FieldCollectionTable) {
                                IFieldCollection aNewFieldsCollection = new CFieldCollectionClass();
                                foreach(IField field in fieldsCollection) {
                                    aNewFieldsCollection.AddField(field.Name, field.Value);
                                }
                                aTargetItem.FieldCollectionTable.Add(aNewFieldsCollection);
                            }
                            pTargetDoc.ParameterList.TableCollection.Add(aTargetItem);
                        } else {
                            aTargetItem.FieldCollectionTable.Update(aSourceItem.FieldCollectionTable);
                        }
                    }
                }
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Collects the attributes of a variable that apply to one file extension into a table
        /// named by the attribute prefix plus the variable ID. Each attribute's extension list is
        /// lowercased and split on commas, and must equal actExtension exactly. actExtension itself
        /// is not lowercased, and a list like "a, b" yields " b" with a leading space, which will
        /// not match "b". Returns null when no attribute matches. Errors are logged before being
        /// rethrown and the finally block always closes the log scope.
        /// </summary>
        public ITableCollection getAttributes(string actExtension, IEdmVariable5 pVar) {
            MethodBase aMethodBase = null;
            try {
                aMethodBase = System.Reflection.MethodBase.GetCurrentMethod();
                logStart(aMethodBase, 10);
                ITableCollection result = null;
                IEdmPos5 aPos = pVar.GetFirstAttributePosition(actExtension);
                while(aPos.IsNull == false) {
                    IEdmAttribute5 aAttrib = pVar.GetNextAttribute(aPos);
                    string blockName = aAttrib.BlockName;
                    string attributeName = aAttrib.Name;
                    string[] extensions = aAttrib.Extensions.ToLower().Split(",".ToCharArray());
                    for(int i=0;i<extensions.Length;i++) {
                        string val = extensions[i];
                        // All matches for this variable share one table, which is created only on
                        // the first match.
                        if(actExtension == val) {
                            string tablename = CGlobals.XPlmAttributeTablePrefixName + Convert.ToString(pVar.ID);
                            if(result == null) {
                                result = new CTableCollectionClass();
                            }
                            ITable table = result.getItemByName(tablename);
                            if(table == null) {
                                table = new CTableClass();
                                table.Name = tablename;
                                result.Add(table);
                            }
                            IFieldCollection newFieldCollection = new CFieldCollectionClass();
                            newFieldCollection.AddField("VariableName", pVar.Name);
                            newFieldCollection.AddField("VariableID", pVar.ID);
                            newFieldCollection.AddField("Extension", actExtension);
                            newFieldCollection.AddField("BlockName", blockName);
                            newFieldCollection.AddField("AttributeName", attributeName);
                            table.FieldCollectionTable.Add(newFieldCollection);
                            log(10, "Attribute of variable: " + pVar.Name + ": Block name = " + blockName + ", Attribute name = " + attributeName + ", Extensions = " + actExtension);
                        }
                    }
                }
                return result;
            }catch(Exception ex) {
                log(10, ex);
                throw;
            }finally {
                logEnd(10);
            }
        }

        /// <summary>
        /// Dumps every reference item of the given type into its own child document, with one field
        /// per member of EdmRefItemProperty named after the member. A property whose read throws,
        /// or that returns null, is stored as an empty string, so each child has the same field
        /// names. The head document is only created when there is at least one item; otherwise null
        /// is returned.
        /// </summary>
        internal IXPlmDocument getItemDetails(EdmRefItemType enumItemType, object pBatchUtility) {
            try {
                IXPlmDocument result = null;
                if(pBatchUtility != null) {
                    Array aValues = Enum.GetValues(typeof(EdmRefItemProperty));
                    IEdmRefItemContainer aRefItemContainer = (IEdmRefItemContainer)pBatchUtility;
                    object[] aRefItems = null;
                    aRefItemContainer.GetItems(enumItemType, out aRefItems);
                    if(aRefItems != null) {
                        for(int i = 0; i < aRefItems.Length; i++) {
                            IEdmRefItem aRefItem = (IEdmRefItem)aRefItems[i];
                            if(result == null) {
                                result = new CXPlmDocumentClass();
                                result.Children = new CXPlmDocumentCollectionClass();
                            }
                            IXPlmDocument child = new CXPlmDocumentClass();
                            result.Children.Add(child);
                            IParameterList pParameterList = new CParameterListClass();
                            child.ParameterList = pParameterList;
                            foreach(EdmRefItemProperty enumItemProperty in aValues) {
                                object aValue = null;
                                try {
                                    aRefItem.GetProperty(enumItemProperty, out aValue);
                                } catch(Exception) {
                                    aValue = "";
                                }
                                if(aValue == null) {
                                    aValue = "";
                                }
                                pParameterList.FieldCollection.AddField(enumItemProperty.ToString(), aValue.ToString());
                            }
                        }
                    }
                }
                return result;
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Adds the file details first, then a rights structure with one "True"/"False" field per
        /// EdmRightFlags name, each checked by the folder for this file ID. All three arguments
        /// must be non-null or nothing is added.
        /// </summary>
        public void getFileRights(IEdmFile5 pFile, IEdmFolder5 pFolder, ref IXPlmDocument pDoc) {
            try {
                if ((pFile != null) && (pFolder != null) && (pDoc != null)) {
                    this.getFileAndFolderDetails(pFile, pFolder, ref pDoc);
                    IStructure aRightStructure = new CStructureClass();
                    aRightStructure.Name = CGlobals.XPlmRightStructureName;
                    pDoc.ParameterList.StructureCollection.Add(aRightStructure);
                    foreach (string rightName in Enum.GetNames(typeof(EdmRightFlags))) {
                        // Parsing the name back to its value gives the integer flag that
                        // HasRightsEx takes.
                        int aValue = (int)Enum.Parse(typeof(EdmRightFlags), rightName);
                        bool HasRight = pFolder.HasRightsEx(aValue, pFile.ID);
                        aRightStructure.FieldCollection.AddField(rightName, Convert.ToString(HasRight));
                    }
                }
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Empty or whitespace-only paths return false without touching the file system. For other
        /// paths File.GetAttributes is used, which throws when the path does not exist, so a
        /// missing path raises an exception rather than returning false.
        /// </summary>
        public bool isFile(string path) {
            try {
                bool attr = false;
                if(path.Trim().Length > 0) {
                    FileAttributes fileAtt = File.GetAttributes(path);
                    if(fileAtt.HasFlag(FileAttributes.Directory) == false) {
                        attr = true;
                    } else {
                        attr = false;
                    }
                }
                return attr; //is not a directory then is a file.
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Same write loop as setFileVariables but on the folder, which is cast to the variable
        /// enumerator; Flush after the loop saves the values instead of closing a file.
        /// </summary>
        public void setFolderVariables(IEdmFolder5 pFolder, string strConfiguration, IXPlmDocument pDoc) {
            try {
                if (pFolder != null) {
                    IEdmEnumeratorVariable5 enumVar = (IEdmEnumeratorVariable5)pFolder;
                    IStructure aVarSet = pDoc.ParameterList.getStructure(CGlobals.XPlmVariableSetName);
                    if (aVarSet != null) {
                        foreach (IField item in aVarSet.FieldCollection) {
                            string varName = item.Name;
                            object aValue = item.Value;
                            enumVar.SetVar(varName, strConfiguration, ref aValue, false);
                        }
                        enumVar.Flush();
                    }
                }
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Writes each field of the entries structure into the vault dictionary, with the field
        /// name as key and its string value as value. The structure's name must equal the
        /// dictionary-entries constant or nothing is written. With isKeyLong set, every key must
        /// parse as Int32, else Convert.ToInt32 throws and the remaining entries are skipped.
        /// </summary>
        public void updateDicEntries(IEdmDictionary5 pDic, IStructure pEntries, bool isKeyLong) {
            try {
                if((pDic != null) && (pEntries != null)) {
                    if (pEntries.Name == CGlobals.XPlmDictionaryEntriesName) {
                            foreach(IField item in pEntries.FieldCollection) {
                                string strKey = item.Name;
                                string strValue = item.StringValue;
                                if (isKeyLong == true) {
                                    int lngKey = Convert.ToInt32(strKey);
                                    pDic.LongSetAt(lngKey, strValue);
                                } else {
                                    pDic.StringSetAt(strKey, strValue);
                                }
                            }
                    }
                }
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Removes each key named by a field of the entries structure; the field values are read
        /// but not used. The same name check and Int32 key rule as updateDicEntries apply.
        /// </summary>
        public void removeDicEntries(IEdmDictionary5 pDic, IStructure pEntries, bool isKeyLong) {
            try {
                if ((pDic != null) && (pEntries != null)) {
                    if (pEntries.Name == CGlobals.XPlmDictionaryEntriesName) {
                            foreach (IField item in pEntries.FieldCollection) {
                                string strKey = item.Name;
                                string strValue = item.StringValue;
                                if (isKeyLong == true) {
                                    int lngKey = Convert.ToInt32(strKey);
                                    pDic.LongRemoveAt(lngKey);
                                } else {
                                    pDic.StringRemoveAt(strKey);
                                }
                            }
                    }
                }
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Appends every dictionary pair to the entries structure, as long or string keys depending
        /// on isKeyLong; long keys are written as their decimal text. Existing fields of the
        /// structure are kept and new ones are added after them. The loop relies on the
        /// next-association calls to advance pos until it is null.
        /// </summary>
        public void readDicEntries(IEdmDictionary5 pDic, IStructure pEntries, bool isKeyLong) {
            try {
                if((pDic != null) && (pEntries != null)) {
                    if(pEntries.Name == CGlobals.XPlmDictionaryEntriesName) {
                            if (isKeyLong == true) {
                                int lngFound = 0;
                                string strFound = null;
                                IEdmPos5 pos = pDic.LongGetFirstPosition();
                                while (pos.IsNull == false) {
                                    pDic.LongGetNextAssoc(pos, out lngFound, out strFound);
                                    pEntries.FieldCollection.AddField(Convert.ToString(lngFound), strFound);
                                }
                            } else {
                                string strFound = null;
                                string strValue = null;
                                IEdmPos5 pos = pDic.StringGetFirstPosition();
                                while (pos.IsNull == false) {
                                    pDic.StringGetNextAssoc(pos, out strFound, out strValue);
                                    pEntries.FieldCollection.AddField(strFound, strValue);
                                }
                            }
                    }
                }
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Returns the major version only and ignores the minor one; without a vault the result is
        /// 0.
        /// </summary>
        public int getPDMVersion(IEdmVault5 pVault) {
            try {
                int aVersionMajor = 0;
                int aVersionMinor = 0;
                if (pVault != null) {
                    pVault.GetVersion(ref aVersionMajor, ref aVersionMinor);
                }
                return aVersionMajor;
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// True only when both conditions hold: the vault's major version is exactly 27 and the
        /// "PDMWorksUndoWorkaround" property equals "true" in any letter case. An empty property or
        /// any other version gives false.
        /// </summary>
        public bool isUndoWorkaround(IEdmVault5 pVault) {
            try {
                string cfgValue = CGlobals.Instance.XPlmUtility.GetProperty("PDMWorksUndoWorkaround");

                int aVersionMajor = this.getPDMVersion(pVault);
                // The major version is compared as text, so for example a major version of 27
                // becomes "27".
                string version = string.Format("{0}", Convert.ToString(aVersionMajor));

                bool result = false;
                if ((version == "27") && (string.IsNullOrEmpty(cfgValue) == false) && (cfgValue.ToLower() == "true")) {
                    result = true;
                }
                return result;
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Splits the reference items of type 2 of the unlock batch into two new tables added to
        /// the result. Each item's path is rebuilt from its found path and file name and resolved
        /// in the vault; items whose file or folder cannot be found are skipped. Items flagged for
        /// undo have their lock undone when the file is locked and go to the locked table; the rest
        /// go to the unprocessed table. Both tables get the same row layout.
        /// </summary>
        public void executeUndoWorkaround(IEdmVault5 pVault, IEdmBatchUnlock2 pBatchUnlocker, ref IXPlmDocument pResultChild) {
            try {
                ITable aLockedTable = new  CTableClass();
                aLockedTable.Name = "Euflf_GetUndoLocked";
                pResultChild.ParameterList.TableCollection.Add(aLockedTable);

                ITable aUnprocessedTable = new CTableClass();
                aUnprocessedTable.Name = "Euflf_GetUnprocessed";
                pResultChild.ParameterList.TableCollection.Add(aUnprocessedTable);

                IXPlmDocument pItemList = this.getItemDetails((EdmRefItemType)2, pBatchUnlocker);
                foreach(IXPlmDocument child in pItemList.Children) {
                    // The path is rebuilt as folder plus backslash plus file name, the same key
                    // format used by getDicFromRefItems and setItemDetails.
                    string aModelFullPath = string.Format("{0}\\{1}", child.ParameterList.FieldCollection.getItemByName2("Edmrip_FoundPath"), child.ParameterList.FieldCollection.getItemByName2("Edmrip_FileName"));
                    string checkUndoLocked = child.ParameterList.FieldCollection.getItemByName2("Edmrip_CheckUndoLock");
                    IEdmFile5 aFile;
                    IEdmFolder5 aFolder;
                    this.getFileAndFolder(pVault, "", "", aModelFullPath, out aFile, out aFolder);
                    if((aFile != null) && (aFolder != null)) {
                        // The flag text comes from getItemDetails, which stores property values
                        // via ToString, so a set flag reads "True" and is compared in lower case.
                        if(checkUndoLocked.ToLower() == "true") {
                            if(aFile.IsLocked == true) {
                                aFile.UndoLockFile(0, true);
                            }
                            IFieldCollection fieldCollection = new CFieldCollectionClass();
                            fieldCollection.AddField(CGlobals.XPlmModelFullNameName, aModelFullPath);
                            fieldCollection.AddField(CGlobals.XPlmFileIDName, Convert.ToString(aFile.ID));
                            fieldCollection.AddField(CGlobals.XPlmFolderIDName, Convert.ToString(aFolder.ID));
                            fieldCollection.AddField("mbsPath", aModelFullPath);
                            fieldCollection.AddField("mlGetVersion", Convert.ToString(aFile.CurrentVersion));
                            fieldCollection.AddField("mlLatestVersion", child.ParameterList.FieldCollection.getItemByName2("Edmrip_VersionLatest"));
                            fieldCollection.AddField("mlLocalVersion", child.ParameterList.FieldCollection.getItemByName2("Edmrip_VersionLocal"));

                            aLockedTable.FieldCollectionTable.Add(fieldCollection);
                        } else {
                            IFieldCollection fieldCollection = new CFieldCollectionClass();
                            fieldCollection.AddField(CGlobals.XPlmModelFullNameName, aModelFullPath);
                            fieldCollection.AddField(CGlobals.XPlmFileIDName, Convert.ToString(aFile.ID));
                            fieldCollection.AddField(CGlobals.XPlmFolderIDName, Convert.ToString(aFolder.ID));
                            fieldCollection.AddField("mbsPath", aModelFullPath);
                            fieldCollection.AddField("mlGetVersion", Convert.ToString(aFile.CurrentVersion));
                            fieldCollection.AddField("mlLatestVersion", child.ParameterList.FieldCollection.getItemByName2("Edmrip_VersionLatest"));
                            fieldCollection.AddField("mlLocalVersion", child.ParameterList.FieldCollection.getItemByName2("Edmrip_VersionLocal"));

                            aUnprocessedTable.FieldCollectionTable.Add(fieldCollection);
                        }
                    }
                }
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Opens a log scope named after the calling method; callers pair it with logEnd at the
        /// same level in a finally block.
        /// </summary>
        public void logStart(MethodBase aMethodBase, int level) {
            if(CGlobals.Instance.ComLog.Enabled == true) {
                CGlobals.Instance.ComLog.Enter(CGlobals.XPlmPdmpConnectorLogTagName, level, aMethodBase.Name);
            }
        }

        public void logEnd(int level) {
            if (CGlobals.Instance.ComLog.Enabled == true) {
                CGlobals.Instance.ComLog.Leave(CGlobals.XPlmPdmpConnectorLogTagName, level);
            }
        }

        public void log(int level, string strMsg) {
            if (CGlobals.Instance.ComLog.Enabled == true) {
                CGlobals.Instance.ComLog.WriteInfo(CGlobals.XPlmPdmpConnectorLogTagName, level, strMsg);
            }
        }

        /// <summary>
        /// The message line is skipped when empty, but the document's parameter list is always
        /// written while logging is on, so pDoc must not be null then.
        /// </summary>
        public void log(int level, string strMsg, IXPlmDocument pDoc) {
            if (CGlobals.Instance.ComLog.Enabled == true) {
                if (string.IsNullOrEmpty(strMsg) == false) {
                    CGlobals.Instance.ComLog.WriteInfo(CGlobals.XPlmPdmpConnectorLogTagName, level, strMsg);
                }
                CGlobals.Instance.ComLog.WriteParameterList(CGlobals.XPlmPdmpConnectorLogTagName, level, pDoc.ParameterList, true);
            }
        }

        public void log(int level, Exception ex) {
            if (CGlobals.Instance.ComLog.Enabled == true) {
                CGlobals.Instance.ComLog.WriteError(CGlobals.XPlmPdmpConnectorLogTagName, level, ex.ToString());
            }
        }

        /// <summary>
        /// Indexes reference-item rows by folder path plus backslash plus file name. The dictionary
        /// is created on the first row, so a null or empty table returns null. When two rows give
        /// the same path, the first is kept.
        /// </summary>
        public Dictionary<string, IFieldCollection> getDicFromRefItems(ITable pEDMRefItems) {
            try {
                Dictionary<string, IFieldCollection> result = null;
                if ((pEDMRefItems != null) && (pEDMRefItems.FieldCollectionTable.Count > 0)) {
                    foreach (IFieldCollection collRefItem in pEDMRefItems.FieldCollectionTable) {
                        string aFileName = collRefItem.getItemByName2("Edmrip_FileName");
                        string aFolderPath = collRefItem.getItemByName2("Edmrip_FoundPath");
                        string aModelFullPath = string.Format("{0}\\{1}", aFolderPath, aFileName);
                        if (result == null) {
                            result = new Dictionary<string, IFieldCollection>();
                        }
                        if (result.ContainsKey(aModelFullPath) == false) {
                            result.Add(aModelFullPath, collRefItem);
                        }
                    }
                }
                return result;
            } catch (Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// Copies writable check-box properties from the document's reference-item table onto the
        /// matching reference items of a batch utility. Items are matched by rebuilding folder\file
        /// name and looking it up in the dictionary from getDicFromRefItems, so the text must match
        /// exactly, letter case included. Only properties that have a field in the matching row are
        /// set, each converted with Convert.ToBoolean. The log scope opened here is closed in
        /// finally.
        /// </summary>
        internal void setItemDetails(EdmRefItemType enumItemType, object pBatchUtility, IXPlmDocument pDoc) {
            try {
                MethodBase aMethodBase = null;
                aMethodBase = System.Reflection.MethodBase.GetCurrentMethod();
                logStart(aMethodBase, 7);

                if (pBatchUtility != null && pDoc != null && pDoc.ParameterList != null) {
                    ITable aTable = pDoc.ParameterList.getTable(CGlobals.XPlmEDMRefItems);
                    Dictionary<string, IFieldCollection> pItemsToModify = null;
                    if (aTable != null) {
                        pItemsToModify = getDicFromRefItems(aTable);
                    }
                    if(pItemsToModify != null) {
                        log(10, "details to set");
                        Array aValues = getWritableEnumItemPropertyies();
                        IEdmRefItemContainer aRefItemContainer = (IEdmRefItemContainer)pBatchUtility;
                        object[] aRefItems = null;
                        aRefItemContainer.GetItems(enumItemType, out aRefItems);
                        if (aRefItems != null) {
                            for (int i = 0; i < aRefItems.Length; i++) {
                                object tmp = null;
                                IEdmRefItem aRefItem = (IEdmRefItem)aRefItems[i];
                                // The out variable tmp is reused for both path parts and later for
                                // the property value, so each read replaces the previous one.
                                aRefItem.GetProperty(EdmRefItemProperty.Edmrip_FileName, out tmp);
                                string aFilename = (string)tmp;
                                aRefItem.GetProperty(EdmRefItemProperty.Edmrip_FoundPath, out tmp);
                                string aFoldername = (string)tmp;
                                string aModelFullPath = string.Format("{0}\\{1}", aFoldername, aFilename);
                                log(10, string.Format("work on props of file '{0}'", aModelFullPath));
                                if (pItemsToModify.ContainsKey(aModelFullPath)) {
                                    IFieldCollection fieldCollection = pItemsToModify[aModelFullPath];
                                    foreach (EdmRefItemProperty value in aValues) {
                                        IField field = fieldCollection.getItemByName(value.ToString());
                                        if (field != null) {
                                            tmp = null;
                                            tmp = Convert.ToBoolean(field.Value);
                                            aRefItem.SetProperty(value, tmp);
                                            log(10, string.Format("detail {0} = {1}", value.ToString(), tmp.ToString()));
                                        }
                                    }
                                }
                            }
                        }
                    } else {
                        log(10, "no details to set");
                    }
                }
            }catch(Exception ex) {
                throw;
            } finally {
                logEnd(7);
            }
        }

        /// <summary>
        /// Lists the EdmRefItemProperty members whose names start with "Edmrip_Check", leaving out
        /// any whose name contains "HasBlockingWarning". The list is created on the first match, so
        /// the result is null when none qualify.
        /// </summary>
        private Array getWritableEnumItemPropertyies() {
            try {
                Array result = null;
                List<EdmRefItemProperty> readyForReturn = null;
                Array aValues = Enum.GetValues(typeof(EdmRefItemProperty));
                foreach (EdmRefItemProperty value in aValues) {
                    if ((value.ToString().StartsWith("Edmrip_Check") == true) && (value.ToString().Contains("HasBlockingWarning") == false)) {
                        if (readyForReturn == null) {
                            readyForReturn = new List<EdmRefItemProperty>();
                        }
                        readyForReturn.Add(value);
                    }
                }
                if(readyForReturn != null) {
                    result = readyForReturn.ToArray();
                }
                return result;
            }catch(Exception ex) {
                throw;
            }
        }

        /// <summary>
        /// True only when the head document has the details-from-dialog field set to "true" in any
        /// letter case; a null document or parameter list gives false.
        /// </summary>
        public bool getDetailsFromDialogFlag(IXPlmDocument pHeadDoc) {
            try {
                bool result = false;
                if((pHeadDoc != null) && (pHeadDoc.ParameterList != null) && (pHeadDoc.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmGetDetailsFromDialog).ToLower() == "true")) {
                    result = true;
                }
                return result;
            }catch(Exception ex) {
                throw;
            }
        }
    }
}
