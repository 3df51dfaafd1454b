/*
 * Wraps a PDM vault, through the EPDM interop API, as a set of operations that each take an
 * IXPlmDocument and return a new result document. The input's child documents name vault files or
 * folders. Most operations read each child's ModelFullName, FileID and FolderID fields and resolve
 * them through Utilities.getFileAndFolder or getFolder against the shared m_Vault. Children that
 * do not resolve are skipped, or are reported as empty output children. The rest go to an EPDM
 * batch utility, dialog or helper. Batch operations always run in this order: build the selection,
 * CreateTree, an optional ShowDlg, the commit call, then read the result lists. Most methods call
 * Utilities.logStart and logEnd in a finally block, and their outer catch blocks rethrow.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using EPDM.Interop.epdm;
using XPlmComConnector;
using XPlmComDataTypes;
using XPlmComDialogs;

namespace PDMPConnector
{
    public partial class CFunctionModule
    {
        /// <summary>
        /// Reset to null by PDMP_DISCONNECT together with the vault and user fields.
        /// </summary>
        string m_Vaultname = null;
        /// <summary>
        /// The vault session that files, folders, searches and batch utilities are resolved
        /// against. Many methods cast it to IEdmVault7, IEdmVault8, IEdmVault10 or IEdmVault11
        /// before calling CreateUtility or newer members, so the object must support those
        /// interfaces. An as cast to a missing interface gives null, and the next call on it throws
        /// NullReferenceException. PDMP_GET_VAULT_VIEWS assigns a new EdmVault5Class when this
        /// field is null, and PDMP_DISCONNECT sets it back to null.
        /// </summary>
        IEdmVault5 m_Vault = null;
        /// <summary>
        /// Returned by the User property and reset to null by PDMP_DISCONNECT.
        /// </summary>
        IEdmUser5 m_User = null;
        /// <summary>
        /// Helper set once in the constructor. Logging, file and folder lookup, flag combination,
        /// dialog settings and result reading all go through it, either by this field or by the
        /// Utilities property that returns the same object.
        /// </summary>
        CPDMPUtilities m_Utilities = null;
        /// <summary>
        /// Built in the constructor with a back reference to this module. PDMP_GET_PLMINTERFACE
        /// hands it out as a field value.
        /// </summary>
        CPDMPPlmInterface m_PLMInterface = null;
        /// <summary>
        /// Property for the PDMP-Utilities
        /// </summary>
        public CPDMPUtilities Utilities
        {
            get { return m_Utilities; }
        }
        /// <summary>
        /// Property for the PDM user of the vault
        /// </summary>
        public IEdmUser5 User
        {
            get { return m_User; }
        }
        /// <summary>
        /// Constructor for the CFunctionModule
        /// </summary>
        /// <param name="PDMPUtilities">PDMP utilities</param>
        public CFunctionModule(CPDMPUtilities PDMPUtilities)
        {
            // The utilities are stored before the PLM interface object is built, so Utilities is
            // already non-null when that object receives this module.
            m_Utilities = PDMPUtilities;
            m_PLMInterface = new CPDMPPlmInterface(this);
        }
        /// <summary>
        /// Get the file details and set the meta data into the input documents and their twins
        /// </summary>
        /// <param name="pInput">child documents and the meta data definition</param>
        /// <returns>updated input document</returns>
        public IXPlmDocument PDMP_GET_METADATA(IXPlmDocument pInput)
        {
            // Runs a bulk detail lookup for the input's children and copies the details and
            // metadata back into the input children. Only the first child for each lower-cased
            // model full name is enriched. Later children with the same name count as twins of it
            // and are refreshed afterwards through Utilities.updateTwinCollection. The input
            // document itself is returned when the bulk lookup yields a document; otherwise a new
            // empty document is returned.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            System.Reflection.MethodBase method = null;
            try
            {

                method = System.Reflection.MethodBase.GetCurrentMethod();
                // The MethodBase found by reflection gives logStart the method's name for the log,
                // and logEnd(7) in the finally block closes that entry on every exit path.
                Utilities.logStart(method, 7);
                // A separate wrapper is passed to the bulk lookup. It carries only the input's
                // children and an empty parameter list, so the bulk call finds none of the input's
                // top-level fields or structures, such as the metadata definition.
                IXPlmDocument mydoc = new CXPlmDocumentClass();
                IXPlmDocument myoutdoc = null;
                mydoc.ParameterList = new CParameterListClass();
                mydoc.Children = pInput.Children;
                Utilities.log(8, "get details starts");
                // PDMP_GET_FILE_DETAILS_BULK adds exactly one output child per input child, in
                // input order. That lets the loop below pair mydoc.Children[i] with
                // myoutdoc.Children[i] by position.
                myoutdoc = this.PDMP_GET_FILE_DETAILS_BULK(mydoc);
                Utilities.log(8, "get details ends");
                if (myoutdoc != null)
                {
                    if (myoutdoc.Children != null)
                    {
                        Dictionary<string, IXPlmDocument> twin_DocDic = null;
                        Dictionary<string, string> metadatafieldDefs = null;
                        IParameterList pinPl = pInput.ParameterList;
                        if (pinPl != null)
                        {
                            // Without the metadata definition structure nothing is written back,
                            // yet the input document is still returned because myoutdoc was not
                            // null.
                            IStructure struct_Metadatadefinition = pinPl.getStructure(CGlobals.XPlmMetaDataDefinitionStructureName);
                            if (struct_Metadatadefinition != null)
                            {
                                // Dictionary.Add throws ArgumentException when two definition
                                // fields carry the same string value, so each value in the
                                // definition must be unique.
                                metadatafieldDefs = new Dictionary<string, string>();
                                // The map is keyed by each definition field's string value and
                                // points to that field's name. setMetaData receives it to map
                                // detail values onto metadata names.
                                foreach (CField f in struct_Metadatadefinition.FieldCollection)
                                {
                                    metadatafieldDefs.Add(f.StringValue, f.Name);
                                }
                                // The bound is the output count. Because the bulk method adds one
                                // output child per input child, it equals the input count.
                                for (int i = 1; i <= myoutdoc.Children.Count; i++) // Counting starts with 1
                                {

                                    IXPlmDocument mychild = mydoc.Children[i];
                                    IXPlmDocument myoutchild = myoutdoc.Children[i];
                                    // Lower-casing makes twin detection case-insensitive. For
                                    // example, 'C:\Vault\A\x.prt' and 'c:\vault\a\X.PRT' count as
                                    // one file, so only the first of the two is enriched and
                                    // stored.
                                    String sModelFullname = myoutchild.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName).ToLower();
                                    if (null == twin_DocDic || !twin_DocDic.ContainsKey(sModelFullname))
                                    {
                                        Utilities.log(8, "InputChild", mychild);
                                        IXPlmDocument myfileoutdoc = myoutchild;
                                        // Metadata mapping runs on the output child before
                                        // updateDocument, which then copies from myoutchild into
                                        // the input child taken from mydoc.Children.
                                        this.m_Utilities.setMetaData(metadatafieldDefs, ref myfileoutdoc);
                                        Utilities.updateDocument(myoutchild, ref mychild);
                                        Utilities.log(8, "InputChild with MetaData", mychild);
                                        if (null == twin_DocDic)
                                        {
                                            twin_DocDic = new Dictionary<string, IXPlmDocument>();
                                        }
                                        // Only the enriched child is stored per name. Each twin
                                        // group is therefore refreshed once below, starting from
                                        // that child.
                                        twin_DocDic.Add(sModelFullname, mychild);
                                    }
                                }
                                // The dictionary stays null when the output has no children, and
                                // then the twin update is skipped.
                                if (null != twin_DocDic)
                                {
                                    Utilities.log(7, "Twins are updated");
                                    foreach (IXPlmDocument twindoc in twin_DocDic.Values)
                                    {
                                        // updateTwinCollection gets only the enriched document,
                                        // not a list of its twins.
                                        Utilities.updateTwinCollection(twindoc);
                                    }
                                    Utilities.log(7, "Twins were updated");
                                }
                            }
                        }
                    }
                    // Set whenever the bulk lookup returned a document, even when it had no
                    // children or no definition structure was given.
                    pOutput = pInput;
                }
                return pOutput;
            }
            catch (Exception ex)
            {
                // The message is logged before the original exception is rethrown unchanged.
                Utilities.log(7, ex.Message);
                throw;
            }
            finally { Utilities.logEnd(7); }
        }

        /// <summary>
        /// Disconnect the PDMP to the PDM of SW. 
        /// </summary>
        /// <param name="pInput">empty parameter list</param>
        /// <returns>empty result</returns>
        public IXPlmDocument PDMP_DISCONNECT(IXPlmDocument pInput)
        {
            // Drops the references to user, vault and vault name without calling anything on the
            // vault. The returned document is always empty. Afterwards, every method that casts or
            // dereferences m_Vault needs a vault assigned again.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            try
            {
                System.Reflection.MethodBase method = null;
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                m_User = null;
                m_Vault = null;
                m_Vaultname = null;
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
         }

        /// <summary>
        /// Add the fileproperties to the parameter list
        /// </summary>
        /// <param name="pInput">child documents were the file model full names defined</param>
        /// <returns>result parameterlist</returns>
        public IXPlmDocument PDMP_GET_FILE_DETAILS(IXPlmDocument pInput)
        {
            // Builds one output child per input child, in the same order, so callers can pair
            // input and output by position. Each child is resolved from its ID fields and path.
            // When the file or folder does not resolve, the output child keeps an empty parameter
            // list instead of being dropped.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            try
            {
                System.Reflection.MethodBase method = null;
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);

                // A null input, or one without children, returns an empty document with no
                // children.
                if (pInput != null && pInput.Children != null)
                {
                    Utilities.log(8, "", pInput);
                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        Utilities.log(9, "", child);

                        IParameterList pl = child.ParameterList;
                        string sModelFullname = pl.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                        string sFileID = pl.FieldCollection.getItemByName2(CGlobals.XPlmFileIDName);
                        string sFolderID = pl.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                        IEdmFolder5 PoFolder;
                        IEdmFile5 PoFile;
                        // getFileAndFolder gets both IDs and the path. Elsewhere in this class it
                        // is called with IDs and an empty path (search hits) or with empty IDs and
                        // a path (browse results), so either identity can drive the lookup.
                        Utilities.getFileAndFolder(this.m_Vault, sFileID, sFolderID, sModelFullname, out PoFile, out PoFolder);
                        IXPlmDocument pChild = new CXPlmDocumentClass();
                        if (pOutput.Children == null)
                        {
                            pOutput.Children = new CXPlmDocumentCollectionClass();
                        }
                        // The output child is added before its details are filled, so positions
                        // stay aligned even when the lookup fails.
                        pOutput.Children.Add(pChild);
                        pChild.ParameterList = new CParameterListClass();
                        if (PoFile != null && PoFolder != null)
                        {
                            Utilities.log(9, "File and Folder were found");
                            // getFileAndFolderDetails writes the vault details into pChild, which
                            // it receives by ref.
                            Utilities.getFileAndFolderDetails(PoFile, PoFolder, ref pChild);
                        }
                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }

        /// <summary>
        /// Checkout of the selected vault files
        /// </summary>
        /// <param name="pInput">child documents were the model full names of files must defined</param>
        /// <returns>result parameterlist</returns>
        public IXPlmDocument PDMP_CHECKOUT_FILES(IXPlmDocument pInput)
        {
            // Puts every resolvable child into one IEdmBatchGet and builds the tree with flags
            // combined from the input against EdmGetCmdFlags. It then optionally shows the batch
            // dialog and gets the files with a progress callback. The output holds at most one
            // child: a copy of the identifying fields of the first resolvable input child.
            // getGetResults writes the result lists of the whole batch into that one document.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            CPDMPGetCallback getCallback = null;
            try
            {
                System.Reflection.MethodBase method = null;
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);

                if (pInput != null && pInput.Children != null)
                {
                    Utilities.log(8, "", pInput);
                    IXPlmDocument ModelDoc = null;
                    // The as cast yields null if the vault lacks IEdmVault7, and CreateUtility on
                    // the next line would then throw NullReferenceException.
                    IEdmVault7 poVault = this.m_Vault as IEdmVault7;
                    IEdmBatchGet BatchGet = (IEdmBatchGet)poVault.CreateUtility(EdmUtility.EdmUtil_BatchGet);
                    // The get options come from the input document through combineDlgFlags, which
                    // receives the EdmGetCmdFlags enum type to read them against.
                    Int32 iFlag = Utilities.combineDlgFlags(typeof(EdmGetCmdFlags), pInput);
                    // Stays true when no dialog is shown, so the get then runs without user
                    // confirmation.
                    Boolean hasconfirmed = true;
                    string strCUIprogressBarTitle = null;
                    Boolean showDialog = false;
                    // Both values come from the input: whether to show the batch dialog, and the
                    // title for the progress callback.
                    Utilities.prepareDialogProperties(pInput, out showDialog, out strCUIprogressBarTitle);

                    // The same window handle is the owner for CreateTree, ShowDlg and GetFiles.
                    Int32 iParentWindow = m_Utilities.getParentWindowHandle(pInput);
                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        Utilities.log(9, "", child);
                        IEdmFolder5 PoFolder;
                        IEdmFile5 PoFile;

                        string sModelFullname = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                        string sFileID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFileIDName);
                        string sFolderID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                        Utilities.getFileAndFolder(this.m_Vault, sFileID, sFolderID, sModelFullname, out PoFile, out PoFolder);
                        if (PoFile != null && PoFolder != null)
                        {
                            Utilities.log(9, "File and Folder were found");
                            // Only the first resolvable child gets a result document. Its fields
                            // are copied from the input strings, not from the resolved vault
                            // objects.
                            if (ModelDoc == null)
                            {
                                ModelDoc = new CXPlmDocumentClass();
                                ModelDoc.ParameterList = new CParameterListClass();
                                ModelDoc.ParameterList.FieldCollection.AddField(CGlobals.XPlmModelFullNameName, sModelFullname);
                                ModelDoc.ParameterList.FieldCollection.AddField(CGlobals.XPlmFileIDName, sFileID);
                                ModelDoc.ParameterList.FieldCollection.AddField(CGlobals.XPlmFolderIDName, sFolderID);

                                if (pOutput.Children == null)
                                {
                                    pOutput.Children = new CXPlmDocumentCollectionClass();
                                }
                                pOutput.Children.Add(ModelDoc);
                            }
                            // Each file enters the batch as a one-element EdmSelItem array holding
                            // its document ID and folder ID. The array is passed by ref, as the
                            // interop signature takes it.
                            EdmSelItem itemDoc = new EdmSelItem();
                            itemDoc.mlDocID = PoFile.ID;
                            itemDoc.mlProjID = PoFolder.ID;
                            EdmSelItem[] selitems = new EdmSelItem[1];
                            selitems.SetValue(itemDoc, 0);
                            BatchGet.AddSelection((EdmVault5)poVault, ref selitems);
                            Utilities.log(9, "File was added to selection");
                        }
                    }
                    // The tree is built once, after all selections are in, so its options apply to
                    // the whole batch. It is built even when no child resolved.
                    BatchGet.CreateTree(iParentWindow, iFlag);
                    Utilities.log(9, "tree was created");
                    if (showDialog)
                    {
                        // ShowDlg returns whether the user confirmed. A false result skips
                        // GetFiles and leaves ModelDoc without results.
                        hasconfirmed = BatchGet.ShowDlg(iParentWindow);
                    }
                    Utilities.log(9, "dialog was confirmed with '" + Convert.ToString(hasconfirmed) + "'");
                    if (hasconfirmed)
                    {
                        // The callback exists only for GetFiles. The finally block destroys it on
                        // every exit path, including when GetFiles throws.
                        getCallback = new CPDMPGetCallback(EdmProgressType.EdmProgress_ExtBar, strCUIprogressBarTitle);
                        BatchGet.GetFiles(iParentWindow, getCallback);
                        Utilities.log(9, "files was checked out");
                        // Four result lists are read, each selected by its EdmGetFileListFlag, and
                        // all are merged into the single ModelDoc by getGetResults.
                        EdmGetFileListFlag[] getFileFlags = { EdmGetFileListFlag.EdmGetFileListFlag_Downloaded, EdmGetFileListFlag.EdmGetFileListFlag_FailedDueToPreHook, EdmGetFileListFlag.EdmGetFileListFlag_HasConflict, EdmGetFileListFlag.EdmGetFileListFlag_HasPermission };
                        Utilities.getGetResults(BatchGet, getFileFlags, ref ModelDoc);
                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally
            {
                if (getCallback != null)
                {
                    getCallback.Destroy();
                    getCallback = null;
                }
                Utilities.logEnd(7);
            }
        }
        /// <summary>
        /// Checkin of the selected vault files
        /// </summary>
        /// <param name="pInput">child documents were the model full names of files must defined</param>
        /// <returns>result parameterlist</returns>
        public IXPlmDocument PDMP_CHECKIN_FILES(IXPlmDocument pInput)
        {
            // Uses the same selection pattern as PDMP_CHECKOUT_FILES, but with IEdmBatchUnlock2.
            // After the tree is built it applies item properties from the input, sets the batch
            // comment and optionally shows the dialog. It then either unlocks the files with a
            // progress callback or, in the undo case below, hands the batch to
            // Utilities.executeUndoWorkaround. Results of the whole batch go into the single
            // output child made from the first resolvable input child.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            CPDMPUnlockCallback unlockCallback = null;
            try
            {
                System.Reflection.MethodBase method = null;
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);

                if (pInput != null && pInput.Children != null)
                {
                    Utilities.log(8, "", pInput);
                    IXPlmDocument ModelDoc = null;
                    IEdmVault7 poVault = this.m_Vault as IEdmVault7;
                    IEdmBatchUnlock2 BatchUnlock = (IEdmBatchUnlock2)poVault.CreateUtility(EdmUtility.EdmUtil_BatchUnlock);
                    // The unlock options come from the input, read against
                    // EdmUnlockBuildTreeFlags. The same value decides the undo branch further
                    // down.
                    Int32 iFlag = Utilities.combineDlgFlags(typeof(EdmUnlockBuildTreeFlags), pInput);

                    // Item properties keyed by EdmRefItemProperty are read from the input. A null
                    // dictionary means none are applied after the tree is built.
                    Dictionary<EdmRefItemProperty, object> itemPropDic = Utilities.getItemPropertyDictionary(typeof(EdmRefItemProperty), pInput);

                    Boolean hasconfirmed = true;
                    string strCUIprogressBarTitle = null;
                    Boolean showDialog = false;
                    Utilities.prepareDialogProperties(pInput, out showDialog, out strCUIprogressBarTitle);
                    Int32 iParentWindow = m_Utilities.getParentWindowHandle(pInput);

                    IField iFieldComment;
                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        Utilities.log(9, "", child);
                        IEdmFolder5 PoFolder;
                        IEdmFile5 PoFile;

                        string sModelFullname = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                        string sFileID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFileIDName);
                        string sFolderID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                        Utilities.getFileAndFolder(this.m_Vault, sFileID, sFolderID, sModelFullname, out PoFile, out PoFolder);
                        if (PoFile != null && PoFolder != null)
                        {
                            Utilities.log(9, "File and Folder were found");
                            if (ModelDoc == null)
                            {
                                ModelDoc = new CXPlmDocumentClass();
                                ModelDoc.ParameterList = new CParameterListClass();
                                ModelDoc.ParameterList.FieldCollection.AddField(CGlobals.XPlmModelFullNameName, sModelFullname);
                                ModelDoc.ParameterList.FieldCollection.AddField(CGlobals.XPlmFileIDName, sFileID);
                                ModelDoc.ParameterList.FieldCollection.AddField(CGlobals.XPlmFolderIDName, sFolderID);

                                if (pOutput.Children == null)
                                {
                                    pOutput.Children = new CXPlmDocumentCollectionClass();
                                }
                                pOutput.Children.Add(ModelDoc);
                            }
                            EdmSelItem itemDoc = new EdmSelItem();
                            itemDoc.mlDocID = PoFile.ID;
                            itemDoc.mlProjID = PoFolder.ID;
                            EdmSelItem[] selitems = new EdmSelItem[1];
                            selitems.SetValue(itemDoc, 0);

                            BatchUnlock.AddSelection((EdmVault5)poVault, ref selitems);
                            Utilities.log(9, "File was added to selection");
                        }

                    }
                    // The third argument is null. The tree is built before setItemProperties runs,
                    // because that call sets properties on the file items of this batch.
                    BatchUnlock.CreateTree(iParentWindow, iFlag, null);
                    Utilities.log(9, "tree was created");

                    if (itemPropDic != null)
                    {
                        Utilities.setItemProperties(BatchUnlock, EdmRefItemType.EdmRefItem_File, itemPropDic);
                    }

                    // getItemByName returns the field object or null. A missing Comment field and
                    // an empty one both end as an empty batch comment.
                    iFieldComment = pInput.ParameterList.FieldCollection.getItemByName(CGlobals.XPlmCommentName);
                    if (iFieldComment != null)
                    {
                        BatchUnlock.Comment = iFieldComment.StringValue;
                    }
                    else
                    {
                        BatchUnlock.Comment = "";
                    }
                    if (showDialog)
                    {
                        hasconfirmed = BatchUnlock.ShowDlg(iParentWindow);
                    }
                    Utilities.log(9, "dialog was confirmed with '" + Convert.ToString(hasconfirmed) + "'");
                    if (hasconfirmed)
                    {
                        Boolean undoFlag = false;
                        Boolean myUndoWorkaround = m_Utilities.isUndoWorkaround(this.m_Vault);
                        // undoFlag is true when bit value 2 or bit value 4 is set in the combined
                        // unlock flags. The normal unlock is skipped only when the vault also
                        // reports isUndoWorkaround. For example, iFlag 6 and iFlag 4 both give
                        // undoFlag true, while iFlag 1 gives false, so those files are checked in
                        // through UnlockFiles.
                        Int32 iFlag2 = 2;
                        Int32 iFlag4 = 4;
                        if (((iFlag & iFlag2) !=0)|| ((iFlag & iFlag4) !=0))
                        {
                            undoFlag = true;
                        }
                        Boolean undoWithoutCheckin = undoFlag && myUndoWorkaround;
                        if (undoWithoutCheckin)
                        {
                            // The workaround receives the already built batch and writes its own
                            // results into ModelDoc by ref. No unlock callback is created on this
                            // path.
                            Utilities.executeUndoWorkaround(this.m_Vault, BatchUnlock, ref ModelDoc);
                        }
                        else
                        {
                            // The callback lives only for UnlockFiles and is destroyed in the
                            // finally block.
                            unlockCallback = new CPDMPUnlockCallback(EdmProgressType.EdmProgress_ExtBar, strCUIprogressBarTitle);
                            BatchUnlock.UnlockFiles(iParentWindow, unlockCallback);
                            Utilities.log(9, "files was checked in");
                            // Three result lists are read here; unlike the get methods, there is
                            // no Downloaded list. They cover pre-hook failures, conflicts and
                            // permission results.
                            EdmUnlockFileListFlag[] unlockFileFlags = { EdmUnlockFileListFlag.EdmUnlockFileListFlag_FailedDueToPreHook, EdmUnlockFileListFlag.EdmUnlockFileListFlag_HasConflict, EdmUnlockFileListFlag.EdmUnlockFileListFlag_HasPermission };
                            Utilities.getUnlockResults(BatchUnlock, unlockFileFlags, ref ModelDoc);
                        }
                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally
            {
                if (unlockCallback != null)
                {
                    unlockCallback.Destroy();
                    unlockCallback = null;
                }
                Utilities.logEnd(7);
            }
        }

        /// <summary>
        /// Marked obsolete. Queues each child's local file into an IEdmBatchAdd2 towards its target
        /// folder, optionally shows the add dialog and commits. It returns one new output child per
        /// file reported by CommitAdd, carrying the vault path as ModelFullName, the source path as
        /// SourceFullName, and the vault details from getFileAndFolderDetails.
        /// </summary>
        [Obsolete]
        public IXPlmDocument PDMP_ADD_FILE(IXPlmDocument pInput)
        {
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            System.Reflection.MethodBase method = null;
            CPDMPAddCallback addCallback = null;
            try
            {
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                if (pInput != null && pInput.Children != null)
                {
                    Utilities.log(8, "", pInput);
                    IEdmVault7 poVault = this.m_Vault as IEdmVault7;
                    IEdmBatchAdd2 BatchAdd = (IEdmBatchAdd2)poVault.CreateUtility(EdmUtility.EdmUtil_BatchAdd);
                    Dictionary<string, IXPlmDocument> targetPath_DocDic = null;
                    Boolean hasconfirmed = true; ;
                    Int32 iFlag = 0;
                    // The add dialog options come from the input, read against EdmAddFileDlgFlag.
                    iFlag = Utilities.combineDlgFlags(typeof(EdmAddFileDlgFlag), pInput);

                    string strCUIprogressBarTitle = null;
                    Boolean showDialog = false;
                    Utilities.prepareDialogProperties(pInput, out showDialog, out strCUIprogressBarTitle);
                    Int32 iParentWindow = m_Utilities.getParentWindowHandle(pInput);

                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        Utilities.log(9, "", child);

                        String sModelFullname = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                        // The expected vault path is the target folder plus either NewName or the
                        // source file name. For example, TargetPath 'C:\Vault\Parts' and
                        // ModelFullName 'C:\temp\a.prt' with no NewName give
                        // 'C:\Vault\Parts\a.prt'; with NewName 'b.prt' they give
                        // 'C:\Vault\Parts\b.prt'.
                        string sModelFileName = System.IO.Path.GetFileName(sModelFullname);
                        string sTargetPath = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmTargetPathName);
                        string sNewName = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmNewName);
                        string sTargetFullPath = "";
                        if (string.IsNullOrEmpty(sNewName))
                        {
                            sTargetFullPath = System.IO.Path.Combine(sTargetPath, sModelFileName);
                        }
                        else
                        {
                            sTargetFullPath = System.IO.Path.Combine(sTargetPath, sNewName);
                        }

                        if (targetPath_DocDic == null)
                        {
                            targetPath_DocDic = new Dictionary<string, IXPlmDocument>();
                        }
                        // Keys are lower-cased so the lookup after CommitAdd ignores case. When
                        // two children target the same path, the first one stays the recorded
                        // source.
                        if (!targetPath_DocDic.ContainsKey(sTargetFullPath.ToLower()))
                        {
                            targetPath_DocDic.Add(sTargetFullPath.ToLower(), child);
                        }

                        // A child without a source or target path is still recorded in the map but
                        // is never queued.
                        if (!string.IsNullOrEmpty(sModelFullname) && !string.IsNullOrEmpty(sTargetPath))
                        {
                            BatchAdd.AddFileFromPathToPath(sModelFullname, sTargetPath, 0, sNewName, 0);
                        }
                    }
                    if (showDialog)
                    {
                        // The dialog caption and text come from message resources PDMP0053 and
                        // PDMP0069.
                        hasconfirmed = BatchAdd.ShowDlg(iParentWindow, iFlag, CGlobals.Instance.XPlmUtility.GetMessage("PDMP0053"), CGlobals.Instance.XPlmUtility.GetMessage("PDMP0069"));
                    }
                    Utilities.log(9, "dialog was confirmed with '" + Convert.ToString(hasconfirmed) + "'");
                    if (hasconfirmed)
                    {

                        EdmFileInfo[] pFileInfo = null;
                        addCallback = new CPDMPAddCallback(strCUIprogressBarTitle);
                        // CommitAdd fills pFileInfo by ref. A return of -1 is treated as failure
                        // of the whole add and raises message PDMP0054; any other value maps every
                        // returned entry back to a child.
                        Int32 iNewFileCount = BatchAdd.CommitAdd(iParentWindow, ref pFileInfo, 0, addCallback);
                        Utilities.log(9, "files was added");
                        if (iNewFileCount != -1)
                        {

                            // The loop uses the array's own bounds, so it does not depend on
                            // whether the returned array starts at zero.
                            for (Int32 i = pFileInfo.GetLowerBound(0); i <= pFileInfo.GetUpperBound(0); i++)
                            {
                                EdmFileInfo pF = (EdmFileInfo)pFileInfo.GetValue(i);
                                IXPlmDocument pChild = new CXPlmDocumentClass();
                                pChild.ParameterList = new CParameterListClass();
                                pChild.ParameterList.FieldCollection.AddField(CGlobals.XPlmModelFullNameName, pF.mbsPath);
                                // The reported vault path is lower-cased to find the originating
                                // child. mbsPath must equal the combined target path up to case;
                                // otherwise the dictionary indexer throws KeyNotFoundException.
                                string sSourceModelFullname = targetPath_DocDic[pF.mbsPath.ToLower()].ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                                pChild.ParameterList.FieldCollection.AddField(CGlobals.XPlmSourceFullNameName, sSourceModelFullname);
                                if (pOutput.Children == null)
                                {
                                    pOutput.Children = new CXPlmDocumentCollectionClass();
                                }
                                pOutput.Children.Add(pChild);
                                IEdmFile5 poFile;
                                IEdmFolder5 poFolder;
                                // The new file and folder are looked up from the IDs and path
                                // CommitAdd returned, and their details are written into the new
                                // output child.
                                Utilities.getFileAndFolder(this.m_Vault, Convert.ToString(pF.mlFileID), Convert.ToString(pF.mlFolderID), pF.mbsPath, out poFile, out poFolder);
                                this.Utilities.getFileAndFolderDetails(poFile, poFolder, ref pChild);
                            }
                        }
                        else
                        {
                            throw new System.Exception(CGlobals.Instance.XPlmUtility.GetMessage("PDMP0054"));
                        }
                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally
            {

                if (addCallback != null)
                {
                    addCallback.Destroy();
                    addCallback = null;
                }
                Utilities.logEnd(7); }
        }

        /// <summary>
        /// Add files to the vault
        /// </summary>
        /// <param name="pInput">child documents were the local paths of files to add defined</param>
        /// <returns>result parameterlist</returns>
        public IXPlmDocument PDMP_ADD_FILE2(IXPlmDocument pInput)
        {
            // Adds files as PDMP_ADD_FILE does, but reports each file's outcome inside the input
            // children and returns the input's child collection as the output children. The first
            // child for each target path first receives placeholder fields: FileID 0, FolderID 0,
            // Result 'not added', ResultID -1. After the commit, the child matching each returned
            // entry gets its vault path, source path, IDs and result. A child sharing a target
            // path with an earlier child gets no placeholders and no results.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            System.Reflection.MethodBase method = null;
            CPDMPAddCallback addCallback = null;
            try
            {
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                if (pInput != null && pInput.Children != null)
                {
                    Utilities.log(8, "", pInput);
                    IEdmVault7 poVault = this.m_Vault as IEdmVault7;
                    IEdmBatchAdd2 BatchAdd = (IEdmBatchAdd2)poVault.CreateUtility(EdmUtility.EdmUtil_BatchAdd);
                    Dictionary<string, IXPlmDocument> targetPath_DocDic = null;
                    Boolean hasconfirmed = true;
                    Int32 iFlag = 0;
                    // The add dialog options come from the input, read against EdmAddFileDlgFlag.
                    iFlag = Utilities.combineDlgFlags(typeof(EdmAddFileDlgFlag), pInput);

                    string strCUIprogressBarTitle = null;
                    Boolean showDialog = false;
                    Utilities.prepareDialogProperties(pInput, out showDialog, out strCUIprogressBarTitle);
                    Int32 iParentWindow = m_Utilities.getParentWindowHandle(pInput);

                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        Utilities.log(9, "", child);

                        String sModelFullname = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                        string sModelFileName = System.IO.Path.GetFileName(sModelFullname);
                        string sTargetPath = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmTargetPathName);

                        string sNewName = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmNewName);
                        string sTargetFullPath = "";
                        // Example: TargetPath 'C:\Vault\Parts' with ModelFullName 'C:\temp\a.prt'
                        // and no NewName gives 'C:\Vault\Parts\a.prt', which becomes the lookup
                        // key in lower case.
                        if (string.IsNullOrEmpty(sNewName))
                        {
                            sTargetFullPath = System.IO.Path.Combine(sTargetPath, sModelFileName);
                        }
                        else
                        {
                            sTargetFullPath =System.IO.Path.Combine(sTargetPath, sNewName);
                        }

                        if (targetPath_DocDic == null)
                        {
                            targetPath_DocDic = new Dictionary<string, IXPlmDocument>();
                        }
                        if (!targetPath_DocDic.ContainsKey(sTargetFullPath.ToLower()))
                        {
                            // Placeholders are added only for the first child per target path. A
                            // child that CommitAdd never reports therefore still reads as not
                            // added, with ResultID -1.
                            child.ParameterList.FieldCollection.AddField(CGlobals.XPlmFileIDName, Convert.ToString(0));
                            child.ParameterList.FieldCollection.AddField(CGlobals.XPlmFolderIDName, Convert.ToString(0));
                            child.ParameterList.FieldCollection.AddField(CGlobals.XPlmResultName, "not added");
                            child.ParameterList.FieldCollection.AddField(CGlobals.XPlmResultIDName, "-1");
                            targetPath_DocDic.Add(sTargetFullPath.ToLower(), child);
                        }

                        // Only children with both a source and a target path are queued. Others
                        // keep their placeholders.
                        if (!string.IsNullOrEmpty(sModelFullname) && !string.IsNullOrEmpty(sTargetPath))
                        {
                            BatchAdd.AddFileFromPathToPath(sModelFullname, sTargetPath, 0, sNewName, 0);
                        }

                    }
                    if (showDialog)
                    {
                        hasconfirmed = BatchAdd.ShowDlg(iParentWindow, iFlag, CGlobals.Instance.XPlmUtility.GetMessage("PDMP0053"), CGlobals.Instance.XPlmUtility.GetMessage("PDMP0069"));
                    }
                    Utilities.log(9, "dialog was confirmed with '" + Convert.ToString(hasconfirmed) + "'");
                    if (hasconfirmed)
                    {

                        EdmFileInfo[] pFileInfo = null;
                        addCallback = new CPDMPAddCallback(strCUIprogressBarTitle);
                        // CommitAdd fills pFileInfo by ref with one entry per processed file. The
                        // returned count is only compared against -1.
                        Int32 iNewFileCount = BatchAdd.CommitAdd(iParentWindow, ref pFileInfo, 0, addCallback);
                        Utilities.log(9, "files was added");
                        // A return of -1 raises PDMP0054. The children then hold their
                        // placeholders, but the exception takes the place of the return value.
                        if (iNewFileCount != -1)
                        {
                            // The loop uses the array's own bounds rather than assuming it starts
                            // at zero.
                            for (Int32 i = pFileInfo.GetLowerBound(0); i <= pFileInfo.GetUpperBound(0); i++)
                            {
                                EdmFileInfo pF = (EdmFileInfo)pFileInfo.GetValue(i);

                                // Entries with an empty path cannot be matched to a child and are
                                // skipped.
                                if (!string.IsNullOrEmpty(pF.mbsPath))
                                {
                                    // The indexer throws KeyNotFoundException when the reported
                                    // path differs from the combined target path by more than
                                    // case.
                                    IXPlmDocument pChild = targetPath_DocDic[pF.mbsPath.ToLower()];
                                    // The child's original local path is saved before
                                    // ModelFullName is overwritten with the vault path, and it is
                                    // then stored as SourceFullName. For example, ModelFullName
                                    // 'C:\temp\a.prt' becomes 'C:\Vault\Parts\a.prt', and
                                    // SourceFullName becomes 'C:\temp\a.prt'.
                                    string sSourceFullName = pChild.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                                    // getItemByName returns null when the field is absent. In that
                                    // case the vault path is added as a new field instead of
                                    // replacing a value.
                                    if (null == pChild.ParameterList.FieldCollection.getItemByName(CGlobals.XPlmModelFullNameName))
                                    {
                                        pChild.ParameterList.FieldCollection.AddField(CGlobals.XPlmModelFullNameName, pF.mbsPath);
                                    }
                                    else
                                    {
                                        pChild.ParameterList.FieldCollection.getItemByName(CGlobals.XPlmModelFullNameName).Value = pF.mbsPath;
                                    }
                                    
                                    pChild.ParameterList.FieldCollection.AddField(CGlobals.XPlmSourceFullNameName, sSourceFullName);
                                    // Update2 writes the IDs CommitAdd returned under the FileID
                                    // and FolderID names, over the placeholder zeros.
                                    IField iField = new CFieldClass();
                                    iField.Name = CGlobals.XPlmFileIDName;
                                    iField.Value = Convert.ToString(pF.mlFileID);
                                    pChild.ParameterList.FieldCollection.Update2(iField);
                                    IField iField2 = new CFieldClass();
                                    iField2.Name = CGlobals.XPlmFolderIDName;
                                    iField2.Value = Convert.ToString(pF.mlFolderID);
                                    pChild.ParameterList.FieldCollection.Update2(iField2);
                                    IField iField3 = new CFieldClass();
                                    IField iField4 = new CFieldClass();
                                    iField3.Name = CGlobals.XPlmResultIDName;
                                    iField3.Value = "-1";
                                    iField4.Name= CGlobals.XPlmResultName;
                                    iField4.Value = "not added";
                                    // An mhResult of 0 means success: ResultID '0' and Result
                                    // 'added'. Any other value becomes ResultID as its signed
                                    // decimal text. Result changes to the error key only when
                                    // GetErrorString returns a non-empty key; otherwise it stays
                                    // 'not added'.
                                    if (pF.mhResult == 0)
                                    {
                                        iField3.Value = "0";
                                        iField4.Value = "added";
                                    }
                                    else
                                    {
                                        string sErrorDesc = null;
                                        string sErrorKey = null;
                                        // GetErrorString returns both a description and a key for
                                        // the result code. Only the key is used here.
                                        m_Vault.GetErrorString(pF.mhResult, out sErrorDesc, out sErrorKey);
                                        iField3.Value = Convert.ToString(pF.mhResult);
                                        if (!string.IsNullOrEmpty(sErrorKey))
                                        {
                                            iField4.Value = sErrorKey;
                                        }
                                    }
                                    pChild.ParameterList.FieldCollection.Update2(iField3);
                                    pChild.ParameterList.FieldCollection.Update2(iField4);
                                }
                            }
                            // The input's child collection, now carrying the results, is assigned
                            // as the output children.
                            pOutput.Children = pInput.Children;
                        }
                        else
                        {
                            throw new System.Exception(CGlobals.Instance.XPlmUtility.GetMessage("PDMP0054"));
                        }
                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally 
            {

                if (addCallback != null)
                {
                    addCallback.Destroy();
                    addCallback = null;
                }
                Utilities.logEnd(7); }
        }
        /// <summary>
        /// Create new custom references to the vault
        /// </summary>
        /// <param name="pInput">chilld documents were the path of the master file and the properties of the reference defined</param>
        /// <returns>empty parameterlist</returns>
        [Obsolete("use PDMP_UPDATE_REFS_2 in future")]
        public IXPlmDocument PDMP_CREATE_REFS(IXPlmDocument pInput)
        {
            // Marked obsolete. For each resolvable child that has children, it collects those
            // grandchildren's paths and quantities and registers them as custom references of the
            // child's file in one IEdmAddCustomRefs2 utility. After CreateTree the dialog is
            // always shown, and references are created only when the user confirms. There is no
            // logStart/logEnd frame here.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            try
            {
                if (pInput != null && pInput.Children != null)
                {
                    // The as cast gives null on a vault without IEdmVault8, and CreateUtility on
                    // the next line would then throw.
                    IEdmVault8 poVault = this.m_Vault as IEdmVault8;
                    IEdmAddCustomRefs2 AddRef = (IEdmAddCustomRefs2)poVault.CreateUtility(EdmUtility.EdmUtil_AddCustomRefs);
                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        string sModelFullname = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                        string sFileID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFileIDName);
                        string sFolderID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                        IEdmFolder5 PoFolder;
                        IEdmFile5 PoFile;
                        Utilities.getFileAndFolder(this.m_Vault, sFileID, sFolderID, sModelFullname, out PoFile, out PoFolder);
                        if (PoFile != null && PoFolder != null)
                        {
                            if (child.Children != null)
                            {
                                // Both lists are created lazily but always together, so each name
                                // keeps the same index as its quantity.
                                List<string> aRefNames = null;
                                List<Int32> aQuantities = null;
                                // Grandchildren are enumerated as the concrete CXPlmDocument class
                                // rather than the interface.
                                foreach (CXPlmDocument refchild in child.Children)
                                {
                                    string sRefName = refchild.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                                    string sQuantity = refchild.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmQuantityName);
                                    if (aRefNames == null)
                                    {
                                        aRefNames = new List<string>();
                                    }
                                    aRefNames.Add(sRefName);
                                    if (aQuantities == null)
                                    {
                                        aQuantities = new List<Int32>();
                                    }
                                    // Convert.ToInt32 yields 0 for a null quantity string and
                                    // throws FormatException for text such as '2.5' or 'two'.
                                    aQuantities.Add(Convert.ToInt32(sQuantity));

                                }
                                string[] ppszPaths = aRefNames.ToArray();
                                Int32[] pRefQuantities = aQuantities.ToArray();
                                // One AddReferencesPath2 call per parent file, with both arrays
                                // passed by ref.
                                AddRef.AddReferencesPath2(PoFile.ID, ref ppszPaths, ref pRefQuantities);
                            }
                        }

                    }
                    // The tree and the dialog both get 0 as their argument.
                    AddRef.CreateTree(0);
                    // Nothing is created when the user cancels. A false return from
                    // CreateReferences raises message PDMP0055.
                    if (AddRef.ShowDlg(0))
                    {
                        if (!AddRef.CreateReferences())
                        {
                            throw new System.Exception(CGlobals.Instance.XPlmUtility.GetMessage("PDMP0055"));
                        }
                    }

                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
        }

        /// <summary>
        /// Update custom references to the vault
        /// </summary>
        /// <param name="pInput">child documents were the path of the master file defined</param>
        /// <returns>empty result</returns>
        [Obsolete("use PDMP_UPDATE_REFS_3 in future")]
        public IXPlmDocument PDMP_UPDATE_REFS(IXPlmDocument pInput)
        {
            // Puts each resolvable child's file ID on the utility's reference clipboard, then
            // opens the edit-references dialog for all those IDs at once. The returned document is
            // always empty, and there is no logStart/logEnd frame.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            try
            {
                if (pInput != null && pInput.Children != null)
                {
                    IEdmVault8 poVault = this.m_Vault as IEdmVault8;
                    IEdmAddCustomRefs2 AddRef = (IEdmAddCustomRefs2)poVault.CreateUtility(EdmUtility.EdmUtil_AddCustomRefs);
                    List<Int32> aFileIDs = null;
                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        string sModelFullname = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                        string sFileID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFileIDName);
                        string sFolderID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                        IEdmFolder5 PoFolder;
                        IEdmFile5 PoFile;
                        Utilities.getFileAndFolder(this.m_Vault, sFileID, sFolderID, sModelFullname, out PoFile, out PoFolder);
                        if (PoFile != null && PoFolder != null)
                        {
                            if (aFileIDs == null)
                            {
                                aFileIDs = new List<Int32>();
                            }
                            // The ID list follows the order of the input children. Only files that
                            // resolved with their folder are listed.
                            aFileIDs.Add(PoFile.ID);

                            AddRef.AddReferencesClipboard(PoFile.ID);
                        }

                    }
                    Int32[] ppoFileIDs = aFileIDs.ToArray();
                    // The dialog receives the IDs by ref together with 0 as second argument.
                    AddRef.ShowEditReferencesDlg(ref ppoFileIDs,0);
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
        }

        /// <summary>
        /// Show the data card of files or folders
        /// </summary>
        /// <param name="pInput">child documents were the model full names of files or folders defined</param>
        /// <returns>result parameterlist</returns>
        public IXPlmDocument PDMP_SHOW_CARD(IXPlmDocument pInput)
        {
            // Shows a modal card dialog (CFileCardDlg) for each child: a file card when a file ID
            // is known or the path is a file, otherwise a folder card. Each shown dialog's result
            // text is appended as a Result field to the single output parameter list. Several
            // children therefore give several Result fields, in input order.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            pOutput.ParameterList = new CParameterListClass();
            try
            {
                System.Reflection.MethodBase method = null;
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                if (pInput != null && pInput.Children != null)
                {
                    Utilities.log(8, "", pInput);
                    string sIconFolder = CGlobals.Instance.XPlmUtility.GetProperty("GraphicsFolder");
                    // The icon path is the root directory, the GraphicsFolder property and a fixed
                    // file name. When that file does not exist, an empty string is passed to the
                    // dialog instead.
                    string strIconPath = string.Format("{0}\\{1}\\3ds_Card_16x16.png", CGlobals.Instance.XPlmUtility.GetRootDir(), sIconFolder);
                    if (!System.IO.File.Exists(strIconPath))
                    {
                        strIconPath = "";
                    }
                    Utilities.log(9, string.Format("strIconPath = {0}", strIconPath));

                    IEdmVault10 poVault = (IEdmVault10)m_Vault;
                    // Card display flags and the update type come from the same input, each read
                    // against its own enum type.
                    Int32 iFlag = Utilities.combineDlgFlags(typeof(EdmCardViewFlag), pInput);
                    Int32 iUpdateFlag = Utilities.combineDlgFlags(typeof(EdmCardViewUpdateType), pInput);
                    // The parent window handle from the input becomes the owner of every card
                    // dialog.
                    Int32 iParentWindow = m_Utilities.getParentWindowHandle(pInput);
                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        Boolean isFolder = false;
                        Utilities.log(9, "", child);
                        IEdmFolder5 PoFolder;
                        IEdmFile5 PoFile;

                        string sModelFullname = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                        string sFileID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFileIDName);
                        string sFolderID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                        // With neither ID, the local file system decides; File.GetAttributes
                        // throws FileNotFoundException or DirectoryNotFoundException when the path
                        // does not exist. With any ID, an empty FileID means folder. For example,
                        // FileID '' and FolderID '12' give a folder card, and FileID '7' gives a
                        // file card whatever the path.
                        if (string.IsNullOrEmpty(sFileID) && string.IsNullOrEmpty(sFolderID))
                        {
                            if ((File.GetAttributes(sModelFullname) & FileAttributes.Directory)== FileAttributes.Directory)
                            {
                                isFolder = true;
                            }
                            else
                            {
                                isFolder = false;
                            }
                        }
                        else
                        {
                            if (string.IsNullOrEmpty(sFileID))
                            {
                                isFolder = true;
                            }
                            else
                            {
                                isFolder = false;
                            }
                        }

                        if (!isFolder)
                        {
                            Utilities.getFileAndFolder(this.m_Vault, sFileID, sFolderID, sModelFullname, out PoFile, out PoFolder);
                            if (PoFile != null && PoFolder != null)
                            {
                                Utilities.log(9, "File and Folder were found");
                                CFileCardDlg poFileCardDlg = new CFileCardDlg(m_Vault, PoFile, PoFolder, iFlag, iUpdateFlag, strIconPath, iParentWindow);
                                // The dialog result is stored as its ToString text.
                                string sResult = poFileCardDlg.ShowDialogEx().ToString();
                                pOutput.ParameterList.FieldCollection.AddField(CGlobals.XPlmResultName, sResult);
                            }
                        }
                        else
                        {

                            // The folder branch reads path and folder ID again and resolves
                            // through getFolder, ignoring any file ID.
                            string sModelFullname2 = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                            string sFolderID2 = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                            Utilities.getFolder(this.m_Vault, sFolderID2, sModelFullname2, out PoFolder);
                            if (PoFolder != null)
                            {
                                Utilities.log(9, "Folder was found");
                                // Passing null as the file makes the same dialog class show the
                                // folder card.
                                CFileCardDlg poFileCardDlg = new CFileCardDlg(m_Vault, null, PoFolder, iFlag, iUpdateFlag, strIconPath, iParentWindow);
                                string sResult = poFileCardDlg.ShowDialogEx().ToString();
                                pOutput.ParameterList.FieldCollection.AddField(CGlobals.XPlmResultName, sResult);
                            }
                        }

                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }

        /// <summary>
        /// Get the path of a vault folder
        /// </summary>
        /// <param name="pInput">empty parameterlist</param>
        /// <returns>result parameterlist</returns>
        public IXPlmDocument PDMP_BROWSE_FOLDER(IXPlmDocument pInput)
        {
            // Opens the vault folder picker with no owner window. When a folder is chosen, it
            // returns the folder's local path as TargetPath and its ID as FolderID. Cancelling, or
            // having no vault, leaves the output parameter list empty. Only the presence of the
            // input is checked; its content is not read.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            pOutput.ParameterList = new CParameterListClass();
            try
            {
                System.Reflection.MethodBase method = null;
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                if (pInput != null && this.m_Vault != null)
                {
                    IEdmFolder5 folder = this.m_Vault.BrowseForFolder(0, "select a vault folder");
                    // A null folder from BrowseForFolder leaves the output with an empty parameter
                    // list.
                    if (folder != null)
                    {
                        pOutput.ParameterList.FieldCollection.AddField(CGlobals.XPlmTargetPathName, folder.LocalPath);
                        pOutput.ParameterList.FieldCollection.AddField(CGlobals.XPlmFolderIDName, Convert.ToString(folder.ID));
                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }

        /// <summary>
        /// Get the model full name of a vaulted file
        /// </summary>
        /// <param name="pInput">empty parameterlist</param>
        /// <returns>result parameterlist</returns>
        public IXPlmDocument PDMP_BROWSE_FILE(IXPlmDocument pInput)
        {
            // Opens the vault file browser with default folder, filter, extension, file name and
            // EdmBrowseFlag flags taken from the input parameter list. Every chosen path is
            // written to the output parameter list as a ModelFullName field followed by a FileID
            // field. Several selections give repeated field pairs in selection order.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            pOutput.ParameterList = new CParameterListClass();
            try
            {
                System.Reflection.MethodBase method = null;
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                if (pInput != null)
                {
                    Utilities.log(8, "", pInput);
                    if (this.m_Vault != null)
                    {
                        string sDefaultFolder = pInput.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmDefaultFolderName);
                        string sFilter = pInput.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFilterName);
                        string sDefaultExt = pInput.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmDefaultExtensionName);
                        string sDefaultFilename = pInput.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmDefaultFileNameName);
                        int iFlag = Utilities.combineDlgFlags(typeof(EdmBrowseFlag), pInput);

                        // The browser owns no parent window (0). Its title comes from message
                        // resource PDMP0056, and the returned object is cast to IEdmStrLst5.
                        IEdmStrLst5 ppoFilePathList = (IEdmStrLst5)this.m_Vault.BrowseForFile(0, iFlag, sFilter, sDefaultExt, sDefaultFilename, sDefaultFolder, CGlobals.Instance.XPlmUtility.GetMessage("PDMP0056"));

                        if (ppoFilePathList != null)
                        {
                            // EPDM position iteration: GetNext returns the entry at pos and
                            // advances it, and the loop ends when pos.IsNull.
                            IEdmPos5 pos = ppoFilePathList.GetHeadPosition();
                            while (!pos.IsNull)
                            {
                                string aPath = null;
                                aPath = ppoFilePathList.GetNext(pos);
                                pOutput.ParameterList.FieldCollection.AddField(CGlobals.XPlmModelFullNameName, aPath);
                                IEdmFile5 pfile;
                                IEdmFolder5 pfolder;
                                // Empty IDs make the lookup rely on the path alone. An unresolved
                                // path still gets a FileID field with an empty value, which keeps
                                // each ModelFullName paired with a FileID.
                                Utilities.getFileAndFolder(this.m_Vault, "", "", aPath, out pfile, out pfolder);
                                if (pfile != null)
                                {
                                    pOutput.ParameterList.FieldCollection.AddField(CGlobals.XPlmFileIDName, Convert.ToString(pfile.ID));
                                }
                                else
                                {
                                    pOutput.ParameterList.FieldCollection.AddField(CGlobals.XPlmFileIDName, "");
                                }
                            }

                        }

                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }

        /// <summary>
        /// Show the history of a file
        /// </summary>
        /// <param name="pInput">child document were the model full names of files must defined</param>
        /// <returns>result parameterlist</returns>
        public IXPlmDocument PDMP_SHOW_HISTORY(IXPlmDocument pInput)
        {
            // For each resolvable child, adds an output child with the file's local path, file ID
            // and folder ID, then shows the history dialog (CHistoryDlg) filtered by
            // EdmHistoryType flags from the input. When the user confirms with OK, the version of
            // the selected history entry is added to that output child as Version. Unresolved
            // children get no output child.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            pOutput.ParameterList = new CParameterListClass();
            try
            {
                System.Reflection.MethodBase method = null;
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                if (pInput != null && pInput.Children != null)
                {
                    Utilities.log(8, "", pInput);
                    string sIconFolder = CGlobals.Instance.XPlmUtility.GetProperty("GraphicsFolder");
                    // The icon path is built as in PDMP_SHOW_CARD and is passed as empty text when
                    // the file is missing.
                    string strIconPath = string.Format("{0}\\{1}\\3ds_GetVersion_16x16.png", CGlobals.Instance.XPlmUtility.GetRootDir(), sIconFolder);
                    if (!System.IO.File.Exists(strIconPath))
                    {
                        strIconPath = "";
                    }
                    Utilities.log(9, string.Format("strIconPath = {0}", strIconPath));
                    Int32 iFlag = Utilities.combineDlgFlags(typeof(EdmHistoryType), pInput);
                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        Utilities.log(9, "", child);

                        string sModelFullname = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                        string sFileID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFileIDName);
                        string sFolderID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                        IEdmFolder5 PoFolder;
                        IEdmFile5 PoFile;
                        Utilities.getFileAndFolder(this.m_Vault, sFileID, sFolderID, sModelFullname, out PoFile, out PoFolder);
                        if (PoFile != null && PoFolder != null)
                        {
                            Utilities.log(9, "File and Folder were found");
                            IXPlmDocument pChild = new CXPlmDocumentClass();
                            pChild.ParameterList = new CParameterListClass();
                            // The path is taken from the vault for the resolved folder, so it may
                            // differ from the input text, for example in case.
                            pChild.ParameterList.FieldCollection.AddField(CGlobals.XPlmModelFullNameName, PoFile.GetLocalPath(PoFolder.ID));
                            pChild.ParameterList.FieldCollection.AddField(CGlobals.XPlmFileIDName, Convert.ToString(PoFile.ID));
                            pChild.ParameterList.FieldCollection.AddField(CGlobals.XPlmFolderIDName, Convert.ToString(PoFolder.ID));
                            if (pOutput.Children == null)
                            {
                                pOutput.Children = new CXPlmDocumentCollectionClass();
                            }
                            pOutput.Children.Add(pChild);

                            CHistoryDlg poHistoryDlg = new CHistoryDlg(m_Vault, PoFile, PoFolder, iFlag, strIconPath);
                            if (poHistoryDlg.ShowDialogEx() == DialogResult.OK)
                            {
                                // HistoryData is indexed with the dialog's SelectedIndex, and each
                                // entry is an EdmHistoryItem whose mlVersion is stored as text.
                                Array historyData = poHistoryDlg.HistoryData;
                                Int32 iIndex = poHistoryDlg.SelectedIndex;
                                EdmHistoryItem item = (EdmHistoryItem)historyData.GetValue(iIndex);
                                pChild.ParameterList.FieldCollection.AddField(CGlobals.XPlmVersionName, Convert.ToString(item.mlVersion));
                            }
                        }
                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }

        /// <summary>
        /// Get a version of a file
        /// </summary>
        /// <param name="pInput">child document were the model full names of a file, the version and the target folder must defined</param>
        /// <returns>result parameterlist</returns>
        public IXPlmDocument PDMP_GET_VERSION(IXPlmDocument pInput)
        {
            // Copies a chosen version of each resolvable file into a target folder with
            // IEdmEnumeratorVersion5.GetFileCopy. Version, target path, new name and EdmGetFlag
            // flags are read per child. The output stays an empty parameter list. The IEdmVault8
            // cast at the start runs before the input is checked.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            pOutput.ParameterList = new CParameterListClass();
            try
            {
                System.Reflection.MethodBase method = null;
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                IEdmVault8 poVault = (IEdmVault8)this.m_Vault;

                if (pInput != null && pInput.Children != null)
                {
                    Utilities.log(8, "", pInput);
                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        Utilities.log(9, "", child);

                        String sModelFullname = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                        String sFileID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFileIDName);
                        String sFolderID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                        String sVersion = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmVersionName);
                        String sTargetPath = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmTargetPathName);
                        String sNewName = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmNewName);
                        // Unlike most methods here, the flags come from the child's own fields, so
                        // each file can be copied with different options.
                        Int32 iFlag = Utilities.combineDlgFlags(typeof(EdmGetFlag), child.ParameterList.FieldCollection);


                        // An empty Version means 0, which selects the latest version below.
                        // Non-numeric text throws FormatException.
                        Int32 iVersion = string.IsNullOrEmpty(sVersion) ? 0 : Convert.ToInt32(sVersion);
                        IEdmFolder5 PoFolder;
                        IEdmFile5 PoFile;
                        Utilities.getFileAndFolder(this.m_Vault, sFileID, sFolderID, sModelFullname, out PoFile, out PoFolder);
                        if (PoFile != null && PoFolder != null)
                        {
                            Utilities.log(9, "File and Folder were found");
                            EdmListCol[] ppoListCol = null;
                            // The file object is cast to its version enumerator interface to reach
                            // GetFileCopy.
                            IEdmEnumeratorVersion5 EnumVers = (IEdmEnumeratorVersion5)PoFile;
                            // The latest version is found with a one-file batch listing: the file
                            // is added, the list is created, and mlLatestVersion of the single
                            // listed entry is used.
                            if (iVersion == 0)
                            {
                                IEdmBatchListing batlist = (IEdmBatchListing)poVault.CreateUtility(EdmUtility.EdmUtil_BatchListing);
                                IEdmBatchListing2 batlist2 = (IEdmBatchListing2)batlist;
                                batlist2.AddFileCfg(PoFile.ID, DateTime.Now, PoFile.ID, "", 0);
                                batlist2.CreateListEx("", 1, ref ppoListCol, null);
                                EdmListFile[] ppolist = null;
                                batlist.GetFiles(ref ppolist);
                                iVersion = ppolist[0].mlLatestVersion;
                                Utilities.log(9, "latest version was selected");
                            }
                            // Without a TargetPath, the copy goes into the file's own local
                            // folder.
                            if (string.IsNullOrEmpty(sTargetPath))
                            {
                                sTargetPath = PoFolder.LocalPath;
                            }

                            // GetFileCopy receives a folder path ending in a backslash. For
                            // example, 'D:\export' becomes 'D:\export\', while 'D:\export\' stays
                            // unchanged.
                            if (!sTargetPath.EndsWith("\\"))
                            {
                                sTargetPath = string.Format("{0}{1}", sTargetPath, "\\");
                            }
                            // Version and target path are boxed into objects because the interop
                            // call takes them by ref as VARIANT arguments.
                            object oVersion = iVersion;
                            object oTargetPath = sTargetPath;
                            EnumVers.GetFileCopy(0, ref oVersion, ref oTargetPath, iFlag, sNewName);
                        }

                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }


        /// <summary>
        /// Get the tree of a file
        /// </summary>
        /// <param name="pInput">child documents were the model full names of files must defined</param>
        /// <returns>result parameterlist</returns>
        public IXPlmDocument PDMP_GET_TREE(IXPlmDocument pInput)
        {
            // Returns one output child per input child, in order. For each resolvable file,
            // CPDMPStructure.getTree fills that child with the tree starting at the file's local
            // version number, limited by the Level setting. Children that do not resolve leave an
            // empty output child in their place.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            try
            {
                System.Reflection.MethodBase method = null;
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                if (pInput != null && pInput.Children != null)
                {
                    Utilities.log(8, "", pInput);
                    // Level is read from the input's top-level parameter list, so it applies to
                    // every child alike.
                    string sLevel = pInput.ParameterList.FieldCollection.getItemByName2("Level");

                    // 999 is the depth used when Level is missing or empty. A Level value is
                    // parsed with Convert.ToInt32, so '2' sets the limit to 2 and text such as
                    // 'all' throws FormatException.
                    Int32 iLevel = 999;
                    if (!string.IsNullOrEmpty(sLevel))
                    {
                        iLevel = Convert.ToInt32(sLevel);
                    }
                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        Utilities.log(9, "", child);

                        IParameterList pl = child.ParameterList;
                        string sModelFullname = pl.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                        string sFileID = pl.FieldCollection.getItemByName2(CGlobals.XPlmFileIDName);
                        string sFolderID = pl.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                        IEdmFolder5 PoFolder;
                        IEdmFile5 PoFile;
                        Utilities.getFileAndFolder(this.m_Vault, sFileID, sFolderID, sModelFullname, out PoFile, out PoFolder);
                        IXPlmDocument pChild = new CXPlmDocumentClass();
                        if (pOutput.Children == null)
                        {
                            pOutput.Children = new CXPlmDocumentCollectionClass();
                        }
                        // The output child is added before the lookup, so positions stay aligned
                        // even when a child does not resolve.
                        pOutput.Children.Add(pChild);

                        if (PoFile != null && PoFolder != null)
                        {
                            // A new CPDMPStructure is built for each file, unlike
                            // PDMP_UPDATE_REFS_TREE, which shares one across children.
                            CPDMPStructure structure = new CPDMPStructure(this.m_Vault, Utilities);
                            // GetLocalVersionNo takes the folder ID boxed by ref. Besides that
                            // version, getTree receives 0 and the level limit, and writes into
                            // pChild by ref.
                            object oFolderID = PoFolder.ID;
                            structure.getTree(PoFile, PoFolder, PoFile.GetLocalVersionNo(ref oFolderID), 0, iLevel, ref pChild);
                        }
                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }
        /// <summary>
        /// Update the custom references based on the design tree
        /// </summary>
        /// <param name="pInput">child documents were the model full names of files must defined</param>
        /// <returns>empty</returns>
        [Obsolete("use PDMP_UPDATE_REFS_3 in future")]
        public IXPlmDocument PDMP_UPDATE_REFS_TREE(IXPlmDocument pInput)
        {
            // Marked obsolete. For each resolvable child, passes the file, folder, file name and
            // child document to CPDMPStructure.updateReferences_Tree, with null as first argument
            // and 0 before the child. One structure object is shared by all children. It returns
            // an empty parameter list and has no logStart/logEnd frame.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            pOutput.ParameterList = new CParameterListClass();
            try
            {
                if (pInput != null && pInput.Children != null)
                {
                    CPDMPStructure structure = new CPDMPStructure(this.m_Vault, Utilities);
                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        IParameterList pl = child.ParameterList;
                        string sModelFullname = pl.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                        string sFileID = pl.FieldCollection.getItemByName2(CGlobals.XPlmFileIDName);
                        string sFolderID = pl.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                        IEdmFolder5 PoFolder;
                        IEdmFile5 PoFile;
                        Utilities.getFileAndFolder(this.m_Vault, sFileID, sFolderID, sModelFullname, out PoFile, out PoFolder);
                        if (PoFile != null && PoFolder != null)
                        {
                            structure.updateReferences_Tree(null, PoFile, PoFolder, PoFile.Name,0, child);
                            
                        }
                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
        }
        /// <summary>
        /// Get variables values from files
        /// </summary>
        /// <param name="pInput">child documents were the model full names of files and the variable names defined in a structure</param>
        /// <returns>result parameterlist</returns>
        public IXPlmDocument PDMP_GET_FILE_VARIABLES(IXPlmDocument pInput)
        {
            // Requires a VariableSet structure in the input parameter list; without it the output
            // is empty. For each child, an output child echoes ModelFullName, FileID, FolderID and
            // Configuration. For resolvable files, getFileVariables then adds values for that
            // configuration, using the VariableSet structure.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            try
            {
                System.Reflection.MethodBase method = null;
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                if (pInput != null && pInput.Children != null)
                {
                    Utilities.log(8, "", pInput);
                    // One VariableSet structure from the input applies to every child.
                    IStructure struct_Variables = pInput.ParameterList.getStructure(CGlobals.XPlmVariableSetName);
                    if (null != struct_Variables)
                    {
                        foreach (IXPlmDocument child in pInput.Children)
                        {
                            Utilities.log(9, "", child);

                            IParameterList pl = child.ParameterList;
                            string sModelFullname = pl.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                            string sFileID = pl.FieldCollection.getItemByName2(CGlobals.XPlmFileIDName);
                            string sFolderID = pl.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                            string sConfiguration = pl.FieldCollection.getItemByName2(CGlobals.XPlmConfigurationName);
                            IEdmFolder5 PoFolder;
                            IEdmFile5 PoFile;
                            Utilities.getFileAndFolder(this.m_Vault, sFileID, sFolderID, sModelFullname, out PoFile, out PoFolder);
                            IXPlmDocument pChild = new CXPlmDocumentClass();
                            if (pOutput.Children == null)
                            {
                                pOutput.Children = new CXPlmDocumentCollectionClass();
                            }
                            pOutput.Children.Add(pChild);
                            pChild.ParameterList = new CParameterListClass();
                            // The echo is written before resolution is checked, so unresolved
                            // children still appear with their identifying fields and without
                            // values.
                            pChild.ParameterList.FieldCollection.AddField(CGlobals.XPlmModelFullNameName, sModelFullname);
                            pChild.ParameterList.FieldCollection.AddField(CGlobals.XPlmFileIDName, sFileID);
                            pChild.ParameterList.FieldCollection.AddField(CGlobals.XPlmFolderIDName, sFolderID);
                            pChild.ParameterList.FieldCollection.AddField(CGlobals.XPlmConfigurationName, sConfiguration);
                            if (PoFile != null && PoFolder != null)
                            {
                                Utilities.log(9, "File and Folder were found");

                                // The helper receives the output child by ref and the shared
                                // structure naming the variables.
                                Utilities.getFileVariables(PoFile, PoFolder, sConfiguration, struct_Variables, ref pChild);
                            }

                        }

                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }
        /// <summary>
        /// Set variables values into a files
        /// </summary>
        /// <param name="pInput">child documents were the model full names of files and the variable names and definition defined in a structure</param>
        /// <returns>result parameterlist</returns>
        public IXPlmDocument PDMP_SET_FILE_VARIABLES(IXPlmDocument pInput)
        {
            // For each resolvable child, Utilities.setFileVariables writes the values carried by
            // the child document into the file for the child's configuration. The output is always
            // an empty document, and unresolved children are skipped without notice.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            try
            {
                System.Reflection.MethodBase method = null;
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                if (pInput != null && pInput.Children != null)
                {
                    Utilities.log(8, "", pInput);
                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        Utilities.log(9, "", child);

                        IParameterList pl = child.ParameterList;
                        string sModelFullname = pl.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                        string sFileID = pl.FieldCollection.getItemByName2(CGlobals.XPlmFileIDName);
                        string sFolderID = pl.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                        string sConfiguration = pl.FieldCollection.getItemByName2(CGlobals.XPlmConfigurationName);
                        IEdmFolder5 PoFolder;
                        IEdmFile5 PoFile;
                        Utilities.getFileAndFolder(this.m_Vault, sFileID, sFolderID, sModelFullname, out PoFile, out PoFolder);
                        if (PoFile != null && PoFolder != null)
                        {
                            Utilities.log(9, "File and Folder were found");
                            Utilities.setFileVariables(PoFile, PoFolder, sConfiguration, child);
                        }
                    }

                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }
        /// <summary>
        /// Search in the vault
        /// </summary>
        /// <param name="pInput">child documents were the path of the files and the token for recursive search defined</param>
        /// <returns>result parameterlist</returns>
        public IXPlmDocument PDMP_SEARCH(IXPlmDocument pInput)
        {
            // Runs an IEdmSearch6 query configured from two input structures. Tokens holds fields
            // that switch boolean search options. From SearchParameter, only Edmstok_Name is used.
            // Each file or folder hit becomes an output child with detail fields plus a
            // SearchResults structure holding Version and ObjectType. Without either structure the
            // output is empty. There is no logStart/logEnd frame.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            try
            {
                if (pInput != null)
                {
                    string sStartFolderPath = pInput.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmDefaultFolderName);

                    IStructure strucTokens = pInput.ParameterList.getStructure(CGlobals.XPlmTokensName);
                    IStructure strucSearchParam = pInput.ParameterList.getStructure(CGlobals.XPlmSearchParameterName);

                    if (strucTokens != null && strucSearchParam != null)
                    {
                        IEdmSearch6 emSearch = (IEdmSearch6)m_Vault.CreateSearch();
                        // When GetFolderFromPath yields null for the DefaultFolder path, the
                        // search starts at the vault root instead.
                        IEdmFolder5 edmStartFolder = m_Vault.GetFolderFromPath(sStartFolderPath);
                        if (edmStartFolder == null)
                        {
                            edmStartFolder = m_Vault.RootFolder;
                        }
                        // The start folder ID token is set on every search, before any option
                        // token.
                        emSearch.SetToken(EdmSearchToken.Edmstok_StartFolderID, edmStartFolder.ID);
                        foreach (IField ifield in strucTokens.FieldCollection)
                        {
                            // getBooleanValue reads the field's value, and the field name picks
                            // the token. For example, a field Edmstok_Recursive with value true
                            // sets the Recursive token to true.
                            bool bValue = Utilities.getBooleanValue(ifield);
                            switch (ifield.Name)
                            {
                                case "Edmstok_AllVersions":
                                    emSearch.SetToken(EdmSearchToken.Edmstok_AllVersions, bValue);
                                    break;
                                case "Edmstok_FindFiles":
                                    emSearch.SetToken(EdmSearchToken.Edmstok_FindFiles, bValue);
                                    break;
                                case "Edmstok_FindFolders":
                                    emSearch.SetToken(EdmSearchToken.Edmstok_FindFolders, bValue);
                                    break;
                                case "Edmstok_Recursive":
                                    emSearch.SetToken(EdmSearchToken.Edmstok_Recursive, bValue);
                                    break;
                                default:
                                    // Any other token name aborts the whole search with an
                                    // exception before a single result is read.
                                    throw new System.Exception("unknown Token '" + ifield.Name+"'are used");
                            }
                        }
                        foreach (IField ifield in strucSearchParam.FieldCollection)
                        {
                            // Other SearchParameter fields are ignored.
                            if (ifield.Name== "Edmstok_Name")
                            {
                                emSearch.SetToken(EdmSearchToken.Edmstok_Name, ifield.StringValue);
                            }
                        }
                        // Results are pulled one at a time until GetNextResult returns null.
                        IEdmSearchResult5 emResult = emSearch.GetFirstResult();
                        while (emResult != null)
                        {

                            IXPlmDocument doc = null;
                            IEdmFile5 PoFile5;
                            IEdmFolder5 Poparent;
                            EdmObjectType typ = emResult.ObjectType;
                            switch (typ)
                            {
                                case EdmObjectType.EdmObject_File:
                                    doc = new CXPlmDocumentClass();
                                    doc.ParameterList = new CParameterListClass();
                                    // File hits are resolved by result ID and parent folder ID,
                                    // with an empty path.
                                    Utilities.getFileAndFolder(this.m_Vault, Convert.ToString(emResult.ID), Convert.ToString(emResult.ParentFolderID), "", out PoFile5, out Poparent);
                                    Utilities.getFileAndFolderDetails(PoFile5, Poparent, ref doc);
                                    break;
                                case EdmObjectType.EdmObject_Folder:
                                    doc = new CXPlmDocumentClass();
                                    doc.ParameterList = new CParameterListClass();
                                    // Folder hits are fetched directly by ID, and getFolderDetails
                                    // fills the document.
                                    Poparent = (IEdmFolder5)m_Vault.GetObject(EdmObjectType.EdmObject_Folder, emResult.ID);
                                    Utilities.getFolderDetails(m_Vault, Poparent, ref doc);
                                    break;
                            }
                            // Hits of other object types leave doc null and are dropped.
                            if (doc != null)
                            {
                                IStructure strucResult = new CStructureClass();
                                strucResult.Name = "SearchResults";
                                // emResult.Version is passed to AddField as returned, while the
                                // object type is stored as the enum member's name.
                                strucResult.FieldCollection.AddField("Version", emResult.Version);
                                strucResult.FieldCollection.AddField("ObjectType", typ.ToString());
                                doc.ParameterList.StructureCollection.Add(strucResult);
                                if (pOutput.Children == null)
                                {
                                    pOutput.Children = new CXPlmDocumentCollectionClass();
                                }
                                pOutput.Children.Add(doc);
                            }
                            emResult = emSearch.GetNextResult();
                        }
                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
        }
        /// <summary>
        /// Execute a computed bill of material
        /// </summary>
        /// <param name="pInput">child documents were the model full names of files must defined</param>
        /// <returns>result parameterlist</returns>
        public IXPlmDocument PDMP_GET_COMPUTED_BOM(IXPlmDocument pInput)
        {
            // For each resolvable child, reads a computed BOM of its file through
            // IEdmFile7.GetComputedBOM, using the child's layout name, version and configuration.
            // CPDMPStructure.getComputedBomRows then turns the BOM rows and the column description
            // into a document, which is appended as one output child. Files whose conversion
            // returns null add nothing.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            try
            {
                System.Reflection.MethodBase method = null;
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                if (pInput != null && pInput.Children != null)
                {
                    Utilities.log(8, "", pInput);
                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        Utilities.log(9, "", child);

                        IParameterList pl = child.ParameterList;
                        string sModelFullname = pl.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                        string sFileID = pl.FieldCollection.getItemByName2(CGlobals.XPlmFileIDName);
                        string sFolderID = pl.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                        string sConfiguration = pl.FieldCollection.getItemByName2(CGlobals.XPlmConfigurationName);
                        string sVersion = pl.FieldCollection.getItemByName2(CGlobals.XPlmVersionName);
                        string sLayoutName = pl.FieldCollection.getItemByName2(CGlobals.XPlmLayoutName);

                        IEdmFolder5 PoFolder;
                        IEdmFile5 PoFile;
                        Utilities.getFileAndFolder(this.m_Vault, sFileID, sFolderID, sModelFullname, out PoFile, out PoFolder);
                        if (PoFile != null && PoFolder != null)
                        {
                            Utilities.log(9, "File and Folder were found");
                            // An empty Version becomes '0' before parsing. Other non-numeric text
                            // throws FormatException in Convert.ToInt32.
                            if (string.IsNullOrEmpty(sVersion))
                            {
                                sVersion = "0";
                            }

                            // The file object is cast to IEdmFile7 to reach GetComputedBOM. The
                            // last argument, 3, is passed as is.
                            IEdmBomView eBomView = ((IEdmFile7)PoFile).GetComputedBOM(sLayoutName, Convert.ToInt32(sVersion), sConfiguration, 3);
                            // The column description is read from the BOM view before its rows,
                            // and both are passed to getComputedBomRows.
                            IFieldCollectionTable tableDescription = Utilities.GetComputedBomColumns(eBomView);
                            Utilities.log(9, "BOM was provided");
                            object[] eBOMRows;
                            eBomView.GetRows(out eBOMRows);

                            IXPlmDocument poComputBom = new CXPlmDocumentClass();
                            CPDMPStructure structure = new CPDMPStructure(this.m_Vault, Utilities);
                            // The third argument is null, and the returned document becomes one
                            // output child.
                            IXPlmDocument poOutput = structure.getComputedBomRows(eBOMRows, tableDescription, null);
                            Utilities.log(9, "BOM was traversed");
                            if (poOutput != null)
                            {
                                if (pOutput.Children == null)
                                {
                                    pOutput.Children = new CXPlmDocumentCollectionClass();
                                }
                                pOutput.Children.Add(poOutput);

                            }
                        }
                    }
                }

                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }



        /// <summary>
        /// Marked obsolete. For each child that has children and resolves, first calls
        /// deleteAllCustomReferences for its file, then addCustomReferences with the child's
        /// children. Custom references are therefore cleared before the listed ones are added,
        /// rather than merged with existing ones. The output is always an empty document.
        /// </summary>
        [Obsolete("use PDMP_UPDATE_REFS_3 in future")]
        public IXPlmDocument PDMP_UPDATE_REFS_2(IXPlmDocument pInput)
        {
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            try
            {
                System.Reflection.MethodBase method = null;
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                if (pInput != null && pInput.Children != null)
                {
                    Utilities.log(8, "", pInput);
                    CPDMPStructure structure = new CPDMPStructure(this.m_Vault, Utilities);
                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        Utilities.log(9, "", child);
                        if (child.Children != null)
                        {
                            Utilities.log(9, "children exists");
                            string sModelFullname = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                            string sFileID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFileIDName);
                            string sFolderID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                            IEdmFolder5 PoFolder;
                            IEdmFile5 PoFile;

                            Utilities.getFileAndFolder(this.m_Vault, sFileID, sFolderID, sModelFullname, out PoFile, out PoFolder);
                            if (PoFile != null && PoFolder != null)
                            {
                                Utilities.log(9, "File and Folder were found");
                                structure.deleteAllCustomReferences(PoFile, PoFolder);
                                structure.addCustomReferences(this.m_Vault, PoFile, PoFolder, child.Children);
                            }
                        }
                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }

        /// <summary>
        /// Add the fileproperties of a batch listing to the parameter list
        /// </summary>
        /// <param name="pInput">child documents were the file model full names defined</param>
        /// <returns>result parameterlist</returns>
        public IXPlmDocument PDMP_GET_FILE_DETAILS_BULK(IXPlmDocument pInput)
        {
            // Fetches file details for many files in one IEdmBatchListing3 call. Each child is
            // added to the listing by path, or by numeric FileID when no path is given, with or
            // without a configuration, and with a file date chosen by the PDMWorksUsePDMTimestamp
            // setting. At the same time, an output child is made holding a copy of the child's
            // fields plus aFileDateTime. After CreateListEx and GetFiles, each listed file is
            // written into the output child at the same position by getFileAndFolderDetails.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            System.Reflection.MethodBase method = null;
            try
            {
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);

                if (pInput != null && pInput.Children != null)
                {
                    Utilities.log(8, "", pInput);

                    // The setting is compared case-insensitively. Only 'true' enables vault
                    // timestamps; any other or missing value uses the local file's last write
                    // time.
                    var pUsePDMTimestamp = CGlobals.Instance.XPlmUtility.GetProperty("PDMWorksUsePDMTimestamp");
                    Boolean UsePDMTimestamp = false;
                    if (!string.IsNullOrEmpty(pUsePDMTimestamp)){
                        if (pUsePDMTimestamp.ToLower() == "true")
                        {
                        UsePDMTimestamp = true;
                        }
                    }

                    IEdmBatchListing3 batlist = (IEdmBatchListing3)((IEdmVault7)this.m_Vault).CreateUtility(EdmUtility.EdmUtil_BatchListing);
                    string sVariables = "";
                    // Listing options come from the input, read against EdmCreateListExFlags.
                    Int32 iFlags = Utilities.combineDlgFlags(typeof(EdmCreateListExFlags), pInput);



                    if (pInput.ParameterList != null)
                    {
                        // Each field name of a VariableNames structure is appended after a
                        // newline. Names Description and Number give a newline, Description, a
                        // newline and Number, which CreateListEx receives as its variable list.
                        IStructure struct_Variables = pInput.ParameterList.getStructure("VariableNames");
                        if (struct_Variables != null && struct_Variables.FieldCollection.Count > 0)
                        {
                            foreach (IField f in struct_Variables.FieldCollection)
                            {
                                sVariables = sVariables + "\n" + f.Name;
                            }
                        }
                    }
                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        Utilities.log(9, "", child);

                        String sModelFullname = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                        String sFileID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFileIDName);
                        String sFolderID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                        String sConfigName = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmConfigurationName);

                        DateTime filedate;
                        // With vault timestamps, the date comes from the vault's local file date,
                        // or the current time when the file does not resolve. Without them, it
                        // comes from File.GetLastWriteTime of the local path, or the current time
                        // when no path is given.
                        if (UsePDMTimestamp)
                        {
                            IEdmFile5 poFile = null;
                            IEdmFolder5 poFolder = null;
                            // A failed lookup is only logged here. The child is still listed, with
                            // the current time as its date.
                            try
                            {
                                m_Utilities.getFileAndFolder(m_Vault, sFileID, sFolderID, sModelFullname, out poFile, out poFolder);
                            }
                            catch (Exception)
                            {
                                Utilities.log(10, "warning!!! getting file and folder fails, suppress exception");
                            }

                            if (poFile != null && poFolder != null)
                            {
                                // GetLocalFileDate receives the local parent folder with a
                                // trailing backslash, derived from the model path. For example,
                                // 'C:\Vault\Parts\a.prt' gives 'C:\Vault\Parts\'.
                                object ParentFolderPath = string.Format("{0}{1}", Path.GetDirectoryName(sModelFullname), "\\");
                                filedate = (DateTime)poFile.GetLocalFileDate(ref ParentFolderPath);
                            }
                            else
                            {
                                filedate = DateTime.Now;
                            }
                        }
                        else
                            filedate = string.IsNullOrEmpty(sModelFullname) ? DateTime.Now : System.IO.File.GetLastWriteTime(sModelFullname);

                        if (string.IsNullOrEmpty(sModelFullname))
                        {
                            // Without a path, FileID must be numeric text. Convert.ToInt32 gives 0
                            // for null and throws FormatException for other text.
                            Int32 fileID = Convert.ToInt32(sFileID);
                            // A configuration name selects AddFileCfg so the listing covers that
                            // configuration. Otherwise AddFile lists the file alone.
                            if (string.IsNullOrEmpty(sConfigName))
                            {
                                batlist.AddFile(fileID, filedate, 0, 0);
                            }
                            else
                            {
                                    batlist.AddFileCfg(fileID, filedate, 0, sConfigName, 0);
                            }
                            IXPlmDocument pChildOut = new CXPlmDocumentClass();
                            pChildOut.ParameterList = new CParameterListClass();
                            // Update copies the child's fields into the new output child. Output
                            // children are added in the same order files are added to the listing.
                            pChildOut.ParameterList.FieldCollection.Update(child.ParameterList.FieldCollection);
                            pChildOut.ParameterList.FieldCollection.AddField("aFileDateTime", filedate.ToString());
                            if (pOutput.Children == null)
                            {
                                pOutput.Children = new CXPlmDocumentCollectionClass();
                            }
                            pOutput.Children.Add(pChildOut);
                        }
                        else
                        {
                            // The path branch mirrors the ID branch, using the path overloads of
                            // AddFile and AddFileCfg.
                            if (string.IsNullOrEmpty(sConfigName))
                            {
                                batlist.AddFile(sModelFullname, filedate, 0, 0);
                            }
                            else
                            {
                                batlist.AddFileCfg(sModelFullname, filedate, 0, sConfigName, 0);
                            }
                            IXPlmDocument pChildOut = new CXPlmDocumentClass();
                            pChildOut.ParameterList = new CParameterListClass();
                            pChildOut.ParameterList.FieldCollection.Update(child.ParameterList.FieldCollection);
                            pChildOut.ParameterList.FieldCollection.AddField("aFileDateTime", filedate.ToString());
                            if (pOutput.Children == null)
                            {
                                pOutput.Children = new CXPlmDocumentCollectionClass();
                            }
                            pOutput.Children.Add(pChildOut);
                        }
                        Utilities.log(10, string.Format("add file '{0}' to listing", sModelFullname));
                    }
                    Utilities.log(9, "files were saved in Batchlisting");
                    EdmListCol[] ppoListCol = null;
                    try
                    {
                        // An exception from CreateListEx is logged with its details before being
                        // rethrown.
                        batlist.CreateListEx(sVariables, iFlags, ref ppoListCol, null);
                    }
                    catch (System.Exception ex)
                    {
                        Utilities.log(9, "Exception during the call of CreateListEx:");
                        Utilities.log(9, ex);
                        throw;
                    }

                    Utilities.log(9, "list of files are created");

                    EdmListFile[] pList = null;
                    batlist.GetFiles(ref pList);
                    Utilities.log(9, "files were retrieved");

                    // pOutput.Children is 1-based while the array starts at its lower bound, hence
                    // i + 1. With lower bound 0, listed file 0 fills output child 1. This pairing
                    // needs GetFiles to return one entry per added file, in the order added.
                    for (int i = pList.GetLowerBound(0), n = pList.Length; i < n; i++)

                    {
                        EdmListFile pFile = (EdmListFile)pList.GetValue(i);


                        IXPlmDocument pChildOut = pOutput.Children[i + 1];
                        // ppoListCol from CreateListEx describes the listing's columns for the
                        // details helper.
                        m_Utilities.getFileAndFolderDetails(m_Vault, ppoListCol, pFile, ref pChildOut);
                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }

        /// <summary>
        /// Get local versions of of files in the cache
        /// </summary>
        /// <param name="pInput">child documents were the model full names of files must defined</param>
        /// <returns>result parameterlist</returns>
        public IXPlmDocument PDMP_GET_LOCAL_VERSIONS(IXPlmDocument pInput)
        {
            // Reports local and latest version numbers for each child that has both FileID and
            // FolderID. The IDs go straight into an IEdmBatchGet without a vault lookup, the tree
            // is built with the fixed flag value 0x08, and GetFiles runs without a callback. Each
            // entry of the conflict, permission, pre-hook and downloaded result lists then becomes
            // an output child with IDs, path, version numbers and a combined Version text.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            try
            {
                System.Reflection.MethodBase method = null;
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                if (pInput != null && pInput.Children != null)
                {
                    Utilities.log(8, "", pInput);
                    IEdmVault7 poVault = this.m_Vault as IEdmVault7;
                    IEdmBatchGet BatchGet = (IEdmBatchGet)poVault.CreateUtility(EdmUtility.EdmUtil_BatchGet);
                    Boolean hasconfirmed = true; ;
                    // The flag is fixed here rather than combined from the input.
                    Int32 iFlag = 0x08;
                    string strCUIprogressBarTitle = null;
                    Boolean showDialog = false;
                    Utilities.prepareDialogProperties(pInput, out showDialog, out strCUIprogressBarTitle);
                    Int32 iParentWindow = m_Utilities.getParentWindowHandle(pInput);
                    List<EdmSelItem> selitems = null;
                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        Utilities.log(9, "", child);
                        string sFileID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFileIDName);
                        string sFolderID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                        // Children lacking either ID are skipped. Convert.ToInt32 throws
                        // FormatException for non-numeric IDs.
                        if ((!string.IsNullOrEmpty(sFileID)) && (!string.IsNullOrEmpty(sFolderID)))
                        {
                            EdmSelItem itemDoc = new EdmSelItem();
                            itemDoc.mlDocID = Convert.ToInt32(sFileID);
                            itemDoc.mlProjID = Convert.ToInt32(sFolderID);
                            if (selitems == null)
                            {
                                selitems = new List<EdmSelItem>();
                            }
                            selitems.Add(itemDoc);
                        }
                    }

                    // With nothing to select, the method returns the empty output early; the
                    // finally block still logs the end.
                    if (selitems == null)
                    {
                        return pOutput;
                    }
                    EdmSelItem[] selitemarray = selitems.ToArray();
                    // All selections go in with a single AddSelection call, the array passed by
                    // ref.
                    BatchGet.AddSelection((EdmVault5)poVault, ref selitemarray);
                    Utilities.log(9, "list of selection was created");
                    BatchGet.CreateTree(iParentWindow, iFlag);
                    Utilities.log(9, "tree was created");
                    if (showDialog)
                    {
                        hasconfirmed = BatchGet.ShowDlg(iParentWindow);
                    }
                    Utilities.log(9, "dialog was confirmed with '" + Convert.ToString(hasconfirmed) + "'");
                    if (hasconfirmed)
                    {
                        EdmGetFileListFlag[] getFileListFlags = { EdmGetFileListFlag.EdmGetFileListFlag_HasConflict, EdmGetFileListFlag.EdmGetFileListFlag_HasPermission, EdmGetFileListFlag.EdmGetFileListFlag_FailedDueToPreHook, EdmGetFileListFlag.EdmGetFileListFlag_Downloaded };
                        // GetFiles gets null as callback, so no progress is reported. The result
                        // lists are read right after.
                        BatchGet.GetFiles(iParentWindow, null);
                        Utilities.log(9, "files were gotten");
                      
                        foreach (EdmGetFileListFlag getFileListFlag in getFileListFlags)
                        {
                            // A file that appears in more than one list produces one output child
                            // per list it appears in.
                            IEdmSelectionList6 doclist = (IEdmSelectionList6)BatchGet.GetFileList((int)getFileListFlag);
                            IEdmPos5 pos = doclist.GetHeadPosition();
                            while (!pos.IsNull)
                            {
                                EdmSelectionObject doc;
                                doclist.GetNext2(pos, out doc);
                                IXPlmDocument model = new CXPlmDocumentClass();
                                model.ParameterList = new CParameterListClass();
                                // The IDs are added as the integers the selection object holds,
                                // while the version numbers are converted to text.
                                model.ParameterList.FieldCollection.AddField(CGlobals.XPlmFileIDName, doc.mlID);
                                model.ParameterList.FieldCollection.AddField(CGlobals.XPlmFolderIDName, doc.mlProjectID);
                                model.ParameterList.FieldCollection.AddField(CGlobals.XPlmModelFullNameName, doc.mbsPath);
                                model.ParameterList.FieldCollection.AddField("mbsPath", doc.mbsPath);
                                model.ParameterList.FieldCollection.AddField("mlGetVersion", Convert.ToString(doc.mlGetVersion));
                                model.ParameterList.FieldCollection.AddField("mlLatestVersion", Convert.ToString(doc.mlLatestVersion));
                                string localVersion = Convert.ToString(doc.mlLocalVersion);
                                model.ParameterList.FieldCollection.AddField("mlLocalVersion", localVersion);
                                // A local version of 0 or -1 is shown as '-'. For example, local 3
                                // and latest 5 give Version '3/5', and local 0 with latest 5 gives
                                // '-/5', while mlLocalVersion keeps the raw '0'.
                                if (localVersion == "0" || localVersion == "-1")
                                {
                                    localVersion = "-";
                                }
                                model.ParameterList.FieldCollection.AddField(CGlobals.XPlmVersionName, string.Format("{0}/{1}", localVersion, Convert.ToString(doc.mlLatestVersion)));
                                if (pOutput.Children == null)
                                {
                                    pOutput.Children = new CXPlmDocumentCollectionClass();
                                }
                                pOutput.Children.Add(model);
                            }
                        }
                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }
        /// <summary>
        /// Show property dialog of a file
        /// </summary>
        /// <param name="pInput">files can define only</param>
        /// <returns>empty</returns>
        public IXPlmDocument PDMP_SHOW_PROPERTYDIALOG(IXPlmDocument pInput)
        {
            // Collects the resolvable children's files and folders into two parallel lists, where
            // index i of both belongs to the same child, and opens one CFilePropertiesDlg for all
            // of them. The output is always an empty document. The dialog is built even when no
            // child resolved, in which case both lists are null.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            try
            {
                System.Reflection.MethodBase method = null;
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                if (pInput != null && pInput.Children != null)
                {
                    Utilities.log(8, "", pInput);
                    IEdmVault10 poVault = (IEdmVault10)m_Vault;
                    List<IEdmFile5> files = null;
                    List<IEdmFolder5> folders = null;
                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        Utilities.log(9, "", child);
                        string sModelFullname = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                        string sFileID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFileIDName);
                        string sFolderID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                        IEdmFolder5 PoFolder;
                        IEdmFile5 PoFile;
                        Utilities.getFileAndFolder(this.m_Vault, sFileID, sFolderID, sModelFullname, out PoFile, out PoFolder);
                        if (PoFile != null && PoFolder != null)
                        {
                            if (files == null)
                            {
                                files = new List<IEdmFile5>();
                            }
                            if (folders == null)
                            {
                                folders = new List<IEdmFolder5>();
                            }
                            files.Add(PoFile);
                            folders.Add(PoFolder);
                        }
                    }
                    // The fourth argument is an empty string.
                    CFilePropertiesDlg poFilePropertiesDlg = new CFilePropertiesDlg(m_Vault, files, folders, "");
                    poFilePropertiesDlg.ShowDialogEx();
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }

        /// <summary>
        /// Get files in the local cache
        /// </summary>
        /// <param name="pInput">child documents were the model full names of files and references can define only</param>
        /// <returns>result parameterlist</returns>
        public IXPlmDocument PDMP_GET_FILES_IN_LOCALCACHE(IXPlmDocument pInput)
        {
            // Gets resolvable files into the local cache through IEdmBatchGet. It acts only when a
            // vault is set and IsLoggedIn reports true. All resolvable children are added in a
            // single AddSelection, the tree is built with the fixed flag value 41, the dialog is
            // optional, and GetFiles runs with a progress callback. As in PDMP_CHECKOUT_FILES,
            // only the first resolvable child becomes an output child, and it receives the result
            // lists of the whole batch.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            CPDMPGetCallback getCallback = null;
            try
            {
                System.Reflection.MethodBase method = null;
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                if (this.m_Vault != null)
                {
                    // Without a login the method returns the empty output and touches nothing in
                    // the vault.
                    if (this.m_Vault.IsLoggedIn)
                    {
                        if (pInput != null && pInput.Children != null)
                        {
                            Utilities.log(8, "", pInput);
                            IXPlmDocument ModelDoc = null;
                            IEdmVault7 poVault = this.m_Vault as IEdmVault7;
                            IEdmBatchGet BatchGet = (IEdmBatchGet)poVault.CreateUtility(EdmUtility.EdmUtil_BatchGet);

                            // The flag is fixed here rather than combined from the input.
                            Int32 iFlag = 41;

                            List<EdmSelItem> selitems = null;
                            EdmSelItem[] selitemarray = null;
                            Boolean hasconfirmed = true;
                            string strCUIprogressBarTitle = null;
                            Boolean showDialog = false;
                            Utilities.prepareDialogProperties(pInput, out showDialog, out strCUIprogressBarTitle);
                            Int32 iParentWindow = m_Utilities.getParentWindowHandle(pInput);

                            foreach (IXPlmDocument child in pInput.Children)
                            {
                                Utilities.log(9, "", child);
                                string sModelFullname = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                                string sFileID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFileIDName);
                                string sFolderID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                                IEdmFolder5 PoFolder;
                                IEdmFile5 PoFile;
                                Utilities.getFileAndFolder(this.m_Vault, sFileID, sFolderID, sModelFullname, out PoFile, out PoFolder);
                                if (PoFile != null && PoFolder != null)
                                {
                                    if (ModelDoc == null)
                                    {
                                        ModelDoc = new CXPlmDocumentClass();
                                        ModelDoc.ParameterList = new CParameterListClass();
                                        ModelDoc.ParameterList.FieldCollection.AddField(CGlobals.XPlmModelFullNameName, sModelFullname);
                                        ModelDoc.ParameterList.FieldCollection.AddField(CGlobals.XPlmFileIDName, sFileID);
                                        ModelDoc.ParameterList.FieldCollection.AddField(CGlobals.XPlmFolderIDName, sFolderID);

                                        if (pOutput.Children == null)
                                        {
                                            pOutput.Children = new CXPlmDocumentCollectionClass();
                                        }
                                        pOutput.Children.Add(ModelDoc);


                                    }
                                    EdmSelItem itemDoc = new EdmSelItem();
                                    itemDoc.mlDocID = PoFile.ID;
                                    itemDoc.mlProjID = PoFolder.ID;
                                    if (selitems == null)
                                    {
                                        selitems = new List<EdmSelItem>();
                                    }
                                    selitems.Add(itemDoc);
                                }

                            }
                            // Without any resolvable child, nothing is sent to the vault and the
                            // output stays empty.
                            if (selitems != null)
                            {
                                selitemarray = selitems.ToArray();
                                BatchGet.AddSelection((EdmVault5)poVault, ref selitemarray);
                                Utilities.log(9, "list of files was created");
                                BatchGet.CreateTree(iParentWindow, iFlag);
                                Utilities.log(9, "tree was created");
                                if (showDialog)
                                {
                                    hasconfirmed = BatchGet.ShowDlg(iParentWindow);
                                }
                                Utilities.log(9, "dialog was confirmed with '" + hasconfirmed.ToString() + "'");
                                if (hasconfirmed)
                                {
                                    // The callback lives for GetFiles only and is destroyed in the
                                    // finally block.
                                    getCallback = new CPDMPGetCallback(EdmProgressType.EdmProgress_ExtBar, strCUIprogressBarTitle);
                                    BatchGet.GetFiles(iParentWindow, getCallback);
                                    Utilities.log(9, "files were gotten");
                                    EdmGetFileListFlag[] getFileListFlags = { EdmGetFileListFlag.EdmGetFileListFlag_Downloaded, EdmGetFileListFlag.EdmGetFileListFlag_FailedDueToPreHook, EdmGetFileListFlag.EdmGetFileListFlag_HasConflict, EdmGetFileListFlag.EdmGetFileListFlag_HasPermission };
                                    Utilities.getGetResults(BatchGet, getFileListFlags, ref ModelDoc);
                                }
                            }
                        }
                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally
            {
                if (getCallback != null)
                {
                    getCallback.Destroy();
                    getCallback = null;
                }
                Utilities.logEnd(7);
            }
        }

        /// <summary>
        /// Get the latest version of a file
        /// </summary>
        /// <param name="pInput">child documents were the model full names of a file and the target folder must defined</param>
        /// <returns>result parameterlist</returns>
        public IXPlmDocument PDMP_GET_VERSION_TREE(IXPlmDocument pInput)
        {
            // Handles each resolvable child with its own IEdmBatchGet for one specific version.
            // The version comes from the child or, when it is 0 or empty, from
            // Utilities.getLatestVersion. setItemDetails applies the child's settings to the tree
            // before the optional dialog. If getDetailsFromDialogFlag reports true, the tree
            // items' details are only read and appended to the output. Otherwise the file is
            // fetched, and an output child with its identifying fields receives the get results.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            pOutput.ParameterList = new CParameterListClass();
            CPDMPGetCallback getCallback = null;
            try
            {
                System.Reflection.MethodBase method = null;
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                IEdmVault8 poVault = (IEdmVault8)this.m_Vault;
                if (pInput != null && pInput.Children != null)
                {
                    Utilities.log(8, "", pInput);
                    Int32 iFlag = Utilities.combineDlgFlags(typeof(EdmGetCmdFlags), pInput);
                    Boolean hasconfirmed = true;
                    string strCUIprogressBarTitle = null;
                    Boolean showDialog = false;
                    Utilities.prepareDialogProperties(pInput, out showDialog, out strCUIprogressBarTitle);
                    Int32 iParentWindow = m_Utilities.getParentWindowHandle(pInput);
                    // The details switch is read once from the input and applies to every child.
                    Boolean getDetails = m_Utilities.getDetailsFromDialogFlag(pInput);
                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        Utilities.log(9, "", child);
                        string sModelFullname = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                        string sFileID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFileIDName);
                        string sFolderID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                        string sVersion = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmVersionName);
                        Int32 aFileVersionNo = 0;
                        // Non-numeric Version text throws FormatException. An empty value keeps 0,
                        // which triggers the latest-version lookup below.
                        if (!string.IsNullOrEmpty(sVersion))
                        {
                            aFileVersionNo = Convert.ToInt32(sVersion);
                        }

                        IEdmFolder5 PoFolder;
                        IEdmFile5 PoFile;
                        Utilities.getFileAndFolder(this.m_Vault, sFileID, sFolderID, sModelFullname, out PoFile, out PoFolder);
                        if (PoFile != null && PoFolder != null)
                        {
                            if (aFileVersionNo == 0)
                            {
                                aFileVersionNo = Utilities.getLatestVersion(poVault, PoFile, PoFolder);
                            }
                            IEdmBatchGet BatchGet = (IEdmBatchGet)poVault.CreateUtility(EdmUtility.EdmUtil_BatchGet);
                            // AddSelectionEx names the version to get, unlike AddSelection in the
                            // other get methods.
                            BatchGet.AddSelectionEx((EdmVault5)this.m_Vault, PoFile.ID, PoFolder.ID, aFileVersionNo);
                            Utilities.log(9, "list of files was created");
                            BatchGet.CreateTree(iParentWindow, iFlag);
                            Utilities.log(9, "tree was created");
                            // setItemDetails runs after CreateTree, since it sets details on the
                            // file items of the built tree.
                            Utilities.setItemDetails(EdmRefItemType.EdmRefItem_File, BatchGet, child);
                            Utilities.log(9, "details in dialog was set");
                            if (showDialog)
                            {
                                hasconfirmed = BatchGet.ShowDlg(iParentWindow);
                            }
                            Utilities.log(9, "dialog was confirmed with '" + Convert.ToString(hasconfirmed) + "'");
                            if (hasconfirmed)
                            {
                                if (getDetails)
                                {
                                    // In this branch GetFiles is not called, so no file is
                                    // fetched. The details of the tree's items are appended to the
                                    // output instead.
                                    IXPlmDocument details = Utilities.getItemDetails(EdmRefItemType.EdmRefItem_File, BatchGet);
                                    if (pOutput.Children == null)
                                    {
                                        pOutput.Children = new CXPlmDocumentCollectionClass();
                                    }
                                    foreach (IXPlmDocument detail in details.Children)
                                    {
                                        pOutput.Children.Add(detail);
                                    }
                                    Utilities.log(9, string.Format("details were gotten for {0} files", pOutput.Children?.Count));
                                }
                                else
                                {
                                    IXPlmDocument myfile = new CXPlmDocumentClass();
                                    myfile.ParameterList = new CParameterListClass();
                                    myfile.ParameterList.FieldCollection.AddField(CGlobals.XPlmModelFullNameName, sModelFullname);
                                    myfile.ParameterList.FieldCollection.AddField(CGlobals.XPlmFileIDName, sFileID);
                                    myfile.ParameterList.FieldCollection.AddField(CGlobals.XPlmFolderIDName, sFolderID);
                                    // Version echoes the input text, so an empty input stays empty
                                    // here even though the latest number was used for the get.
                                    myfile.ParameterList.FieldCollection.AddField(CGlobals.XPlmVersionName, sVersion);
                                    if (pOutput.Children == null)
                                    {
                                        pOutput.Children = new CXPlmDocumentCollectionClass();
                                    }
                                    pOutput.Children.Add(myfile);
                                    getCallback = new CPDMPGetCallback(EdmProgressType.EdmProgress_ExtBar, strCUIprogressBarTitle);
                                    BatchGet.GetFiles(iParentWindow, getCallback);
                                    Utilities.log(9, "files were gotten");
                                    EdmGetFileListFlag[] getFileListFlags = { EdmGetFileListFlag.EdmGetFileListFlag_Downloaded, EdmGetFileListFlag.EdmGetFileListFlag_FailedDueToPreHook, EdmGetFileListFlag.EdmGetFileListFlag_HasConflict, EdmGetFileListFlag.EdmGetFileListFlag_HasPermission };
                                    // getGetResults writes the four result lists into this child's
                                    // document by ref.
                                    Utilities.getGetResults(BatchGet, getFileListFlags, ref myfile);
                                }
                            }
                        }
                    }
                }
                return pOutput;

            }
            catch (System.Exception) { throw; }
            finally
            {
                if (getCallback != null)
                {
                    getCallback.Destroy();
                    getCallback = null;
                }
                Utilities.logEnd(7);
            }
        }


        /// <summary>
        /// Clear the local cache
        /// </summary>
        /// <param name="pInput">child documents were the model full names of files and folders can defined only</param>
        /// <returns>empty result parameterlist</returns>
        public IXPlmDocument PDMP_CLEAR_LOCAL_CACHE(IXPlmDocument pInput)
        {
            // Queues each child's ModelFullName into an IEdmClearLocalCache3 and commits once. An
            // existing local directory is added as a folder with true as second argument; any
            // other path is added as a file. The output parameter list stays empty.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            pOutput.ParameterList = new CParameterListClass();
            try
            {
                System.Reflection.MethodBase method = null;
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);

                IEdmVault8 poVault = (IEdmVault8)this.m_Vault;

                if (pInput != null && pInput.Children != null)
                {
                    Utilities.log(8, "", pInput);
                    IEdmClearLocalCache3 poClear = (IEdmClearLocalCache3)poVault.CreateUtility(EdmUtility.EdmUtil_ClearLocalCache);
                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        Utilities.log(9, "", child);
                        string sModelFullname = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                        // The choice between folder and file rests on the local file system, not
                        // on the vault.
                        if (Directory.Exists(sModelFullname))
                        {
                            poClear.AddFolder(sModelFullname, true);
                        }
                        else
                        {
                            poClear.AddFileByPath(sModelFullname);
                        }
                    }
                    Utilities.log(9, "list of files was created");
                    // CommitClear runs once, after every path is queued, with null as its
                    // argument.
                    poClear.CommitClear(null);
                    Utilities.log(9, "local cache was cleared");
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }
        /// <summary>
        /// Get the paths of the local vault views
        /// </summary>
        /// <param name="pInput">empty parameterlist</param>
        /// <returns>result parameterlist</returns>
        public IXPlmDocument PDMP_GET_VAULT_VIEWS(IXPlmDocument pInput)
        {
            // Lists the vault views through IEdmVault8.GetVaultViews and returns each view's path
            // in a Result structure, using the path as both field name and value. It is the one
            // method here that creates a vault object when m_Vault is null; that object stays in
            // m_Vault for later calls.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            pOutput.ParameterList = new CParameterListClass();
            try
            {
                System.Reflection.MethodBase method = null;
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                if (pInput != null)
                {

                    string sStructureName = "Result";
                    EdmViewInfo[] ppoViews = null;

                    if (m_Vault == null)
                    {
                        m_Vault = new EdmVault5Class();
                    }
                    ((IEdmVault8)m_Vault).GetVaultViews(out ppoViews, false);
                    // An empty array leaves the output without a Result structure.
                    if (ppoViews.Length > 0)
                    {
                        for (int j = 0; j < ppoViews.Length; j++)
                        {
                            string sViewPath = ((EdmViewInfo)ppoViews.GetValue(j)).mbsPath;
                            IStructure struct_Result = pOutput.ParameterList.getStructure(sStructureName);
                            // The structure is created for the first view only; later views find
                            // it through getStructure and add to it.
                            if (struct_Result == null)
                            {
                                struct_Result = new CStructureClass();
                                struct_Result.Name = sStructureName;
                                pOutput.ParameterList.StructureCollection.Add(struct_Result);
                            }
                            struct_Result.FieldCollection.AddField(sViewPath, sViewPath);
                        }
                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }

        /// <summary>
        /// Update the custom references based on the design tree and options
        /// </summary>
        /// <param name="pInput">child documents were the model full names of files and a bool flag must defined</param>
        /// <returns>empty</returns>
        public IXPlmDocument PDMP_UPDATE_REFS_3(IXPlmDocument pInput)
        {
            // Updates the reference trees of each child that has children and resolves, through
            // CPDMPStructure.update_Trees with the child's children, a shared path dictionary and
            // the DeleteVirtualDocs flag. A progress dialog is shown only when a progress bar
            // title is given, and it advances once per input child. The output is always an empty
            // document.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            try
            {
                System.Reflection.MethodBase method = null;
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                if (pInput != null && pInput.Children != null)
                {
                    Utilities.log(8, "", pInput);
                    string sFlagAsString;
                    Boolean bDeleteVirtualDocs = false;
                    sFlagAsString = pInput.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmDeleteVirtualDocsFlagName);
                    // Only 'true' and 'True' switch the flag on; 'TRUE' or '1' leave it false.
                    if (sFlagAsString == "true" || sFlagAsString == "True")
                    {
                        bDeleteVirtualDocs = true;
                    }
                    
                    CPDMPStructure structure = new CPDMPStructure(m_Vault, Utilities);
                    // The dictionary is filled across all children and passed by ref, so
                    // update_Trees sees the files resolved for earlier roots. Keys are lower-cased
                    // paths, and the first entry per path is kept.
                    Dictionary<string, KeyValuePair<IEdmFile5, IEdmFolder5>> filesByPath = null;
                    CXPlmProgressDlgClass progressbar = null;
                    var pProgressbarTitle = pInput.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmProgressbarTitleName);
                    if (!string.IsNullOrEmpty(pProgressbarTitle)) { 
                        progressbar = new CXPlmProgressDlgClass();
                        progressbar.SetCaption(pProgressbarTitle);
                        // The range is the number of input children. AddPos also runs for skipped
                        // children, so the bar reaches its end.
                        progressbar.SetRange(0, pInput.Children.Count);
                        progressbar.SetPos(0);
                        progressbar.Show(null);
                    }
                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        Utilities.log(9, "", child);
                        if (child.Children != null)
                        {
                            Utilities.log(9, "children exists");
                            string sModelFullname = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                            if (progressbar != null)
                            {
                                // The current child's path is shown as the progress text before
                                // its tree is processed.
                                progressbar.SetText(sModelFullname);
                            }
                            string sFileID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFileIDName);
                            string sFolderID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                            IEdmFolder5 PoFolder;
                            IEdmFile5 PoFile;

                            Utilities.getFileAndFolder(this.m_Vault, sFileID, sFolderID, sModelFullname, out PoFile, out PoFolder);
                            if (PoFile != null && PoFolder != null)
                            {
                                Utilities.log(9, "File and Folder were found");
                                if (!string.IsNullOrEmpty(sModelFullname))
                                {
                                    if(filesByPath == null)
                                    {
                                        filesByPath = new Dictionary<string, KeyValuePair<IEdmFile5, IEdmFolder5>>();
                                    }
                                    String pathKey = sModelFullname.ToLower();
                                    if (!filesByPath.ContainsKey(pathKey))
                                    {
                                        filesByPath.Add(pathKey, new KeyValuePair<IEdmFile5, IEdmFolder5>(PoFile, PoFolder));
                                    }
                                }

                                // filesByPath may still be null when no earlier child gave a path;
                                // it is passed by ref either way.
                                structure.update_Trees(m_Vault, PoFile, PoFolder, child.Children, ref filesByPath, bDeleteVirtualDocs);
                            }
                        }
                        if (progressbar != null)
                        {
                            progressbar.AddPos();
                        }
                    }
                    if (progressbar != null)
                    {
                        progressbar.Destroy();
                     }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }

        /// <summary>
        /// Change the states of the selected vault files
        /// </summary>
        /// <param name="pInput">child documents were the model full names of files must defined</param>
        /// <returns>result parameterlist</returns>
        public IXPlmDocument PDMP_CHANGE_STATES(IXPlmDocument pInput)
        {
            // Changes the workflow state of each child's file one file at a time. Each file gets a
            // new IEdmBatchChangeState4 and a CPDMPSelectionDlg listing its available transitions.
            // The chosen name goes to CreateTree, followed by the optional batch dialog and
            // ChangeState. Every child gets an output child with its path and resolved IDs, and
            // the results of the change are written into it through getChangeStateResults.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            try
            {
                System.Reflection.MethodBase method = null;
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                if (pInput != null && pInput.Children != null)
                {
                    Utilities.log(8, "", pInput);
                    string sIconFolder = CGlobals.Instance.XPlmUtility.GetProperty("GraphicsFolder");
                    // The icon path is built as in PDMP_SHOW_CARD and is empty when the file is
                    // missing.
                    string strIconPath = string.Format("{0}\\{1}\\3ds_Workflow_16x16.png", CGlobals.Instance.XPlmUtility.GetRootDir(), sIconFolder);
                    if (!System.IO.File.Exists(strIconPath))
                    {
                        strIconPath = "";
                    }
                    Utilities.log(9, string.Format("strIconPath = {0}", strIconPath));
                    Int32 iChangeStateFileListFlag = Utilities.combineDlgFlags(typeof(EdmChangeStateFileListFlag), pInput);

                    Boolean hasconfirmed = true;
                    string strCUIprogressBarTitle = null;
                    Boolean showDialog = false;
                    Utilities.prepareDialogProperties(pInput, out showDialog, out strCUIprogressBarTitle);
                    Int32 iParentWindow = m_Utilities.getParentWindowHandle(pInput);
                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        Utilities.log(9, "", child);
                        string sModelFullname = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                        string sFileID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFileIDName);
                        string sFolderID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);

                        IEdmFile5 poFile;
                        IEdmFolder5 poFolder;
                        Utilities.getFileAndFolder(this.m_Vault, sFileID, sFolderID, sModelFullname, out poFile, out poFolder);
                        IEdmBatchChangeState4 BatchChange = (IEdmBatchChangeState4)((IEdmVault7)this.m_Vault).CreateUtility(EdmUtility.EdmUtil_BatchChangeState);
                        // The file and folder IDs are read right after the lookup, so every child
                        // has to resolve.
                        BatchChange.AddFile(poFile.ID, poFolder.ID);

                        IXPlmDocument ModelDoc = new CXPlmDocumentClass();
                        ModelDoc.ParameterList = new CParameterListClass();
                        ModelDoc.ParameterList.FieldCollection.AddField(CGlobals.XPlmModelFullNameName, sModelFullname);
                        ModelDoc.ParameterList.FieldCollection.AddField(CGlobals.XPlmFileIDName, Convert.ToString(poFile.ID));
                        ModelDoc.ParameterList.FieldCollection.AddField(CGlobals.XPlmFolderIDName, Convert.ToString(poFolder.ID));

                        if (pOutput.Children == null)
                        {
                            pOutput.Children = new CXPlmDocumentCollectionClass();
                        }
                        pOutput.Children.Add(ModelDoc);

                        string stateName = null;
                        EdmChangeStateTransitionInfo[] ppoAvailTransitions = null;
                        BatchChange.GetAvailableTransitionList(out ppoAvailTransitions);

                        // One name per transition, in the order GetAvailableTransitionList returns
                        // them.
                        string[] names = new string[ppoAvailTransitions.Length];
                        for (Int32 i = 0; i < ppoAvailTransitions.Length; i++)
                        {
                            EdmChangeStateTransitionInfo pF = (EdmChangeStateTransitionInfo)ppoAvailTransitions.GetValue(i);
                            names[i] = pF.moName;


                        }

                        // The progress bar title doubles as the selection dialog's caption.
                        // Cancelling this dialog skips the file without error.
                        CPDMPSelectionDlg selectionDlg = new CPDMPSelectionDlg(strCUIprogressBarTitle, names, strIconPath);
                        if (selectionDlg.ShowDialog() == DialogResult.OK)
                        {
                            stateName = selectionDlg.SelectionResult;

                            // The batch comment is always set to empty text before the tree is
                            // built.
                            BatchChange.Comment ="";
                            Boolean showDlg = true;
                            // When CreateTree returns false, nothing more happens for this file.
                            if (BatchChange.CreateTree(stateName))
                            {
                                if (showDialog)
                                {
                                    showDlg = BatchChange.ShowDlg(iParentWindow);
                                }

                                // showDlg starts true, so without the batch dialog the change runs
                                // directly.
                                if (showDlg)
                                {
                                    // Null is passed as callback, so no progress is reported.
                                    BatchChange.ChangeState(iParentWindow, null);
                                    Utilities.log(9, "states were changed");
                                    EdmChangeStateFileListFlag[] changeFileListFlags = { EdmChangeStateFileListFlag.EdmChangeStateFileListFlag_Succeeded, EdmChangeStateFileListFlag.EdmChangeStateFileListFlag_HasConflict, EdmChangeStateFileListFlag.EdmChangeStateFileListFlag_HasPermission };
                                    // Three result lists are read and written into this file's
                                    // ModelDoc by ref.
                                    Utilities.getChangeStateResults(BatchChange, changeFileListFlags, ref ModelDoc);
                                }
                            }

                        }
                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }
        /// <summary>
        /// Get vault variables
        /// </summary>
        /// <param name="pInput">empty parameterlist</param>
        /// <returns>result parameterlist</returns>
        public IXPlmDocument PDMP_GET_VAULTVARIABLES(IXPlmDocument pInput)
        {
            // Lists every variable defined in the vault as a row of a PDMPVaultVariables table
            // with Name, Type, ID and Flags columns, all as text. Without a vault, the output has
            // no parameter list at all. There is no logStart/logEnd frame.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            try
            {
                if (this.m_Vault != null)
                {
                    ITable varTable = new CTableClass();
                    varTable.Name = "PDMPVaultVariables";
                    IParameterList pOut = new CParameterListClass();
                    pOut.TableCollection.Add(varTable);
                    pOutput.ParameterList = pOut;
                    IEdmVariableMgr5 varMgr = null;
                    // The vault object itself is cast to IEdmVariableMgr5 to reach the variable
                    // list.
                    varMgr = (IEdmVariableMgr5)this.m_Vault;
                    IEdmPos5 pos = null;
                    pos = varMgr.GetFirstVariablePosition();
                    // EPDM position walk: GetNextVariable returns the variable at pos and advances
                    // it until IsNull.
                    while (!pos.IsNull)
                    {
                        IFieldCollection row = new CFieldCollectionClass();
                        IEdmVariable5 variable = null;
                        variable = varMgr.GetNextVariable(pos);
                        row.AddField("Name", variable.Name);
                        // Type and Flags are stored through ToString, so the type appears under
                        // its enum member name and the flags as their numeric text.
                        row.AddField("Type", variable.VariableType.ToString());
                        row.AddField("ID", variable.ID.ToString());
                        row.AddField("Flags", variable.Flags.ToString());
                        varTable.Add(row);
                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
        }
        /// <summary>
        /// Get the PLM interface
        /// </summary>
        /// <param name="pInput">empty parameterlist</param>
        /// <returns>result parameterlist</returns>
        public IParameterList PDMP_GET_PLMINTERFACE(IParameterList pInput)
        {
            // Returns this module's m_PLMInterface object as the value of a GENERIC_PLM_INTERFACE
            // field; a null input yields an empty parameter list. It is the only operation here
            // that takes and returns an IParameterList instead of an IXPlmDocument. It logs an
            // exception before rethrowing it.
            System.Reflection.MethodBase method = null;
            try
            {
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);

                IParameterList pOutput = new CParameterListClass();
                if (pInput != null)
                {
                    pOutput.FieldCollection.AddField("GENERIC_PLM_INTERFACE", m_PLMInterface);
                }
                return pOutput;
            }
            catch (System.Exception ex) { Utilities.log(7, ex); throw; }
            finally { Utilities.logEnd(7); }
        }
        /// <summary>
        /// Create new serialnumbers
        /// </summary>
        /// <param name="pInput">child documents were the name of the serialnumber genarator defined</param>
        /// <returns>result parameter list</returns>
        public IXPlmDocument PDMP_CREATE_SERIALNUMBERS(IXPlmDocument pInput)
        {
            // Allocates one serial number per child from the generator named by the input's
            // SerialNumberName field. The name is checked against the vault's generator names
            // first with List.Contains, so the match is case-sensitive. An unknown name raises an
            // exception before any number is allocated. Each output child copies the child's
            // fields, structures and tables, and adds the allocated value as SerialNumber.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            System.Reflection.MethodBase method = null;
            try
            {
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                if (pInput != null && pInput.Children != null)
                {
                    string sSerialNumberName = pInput.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmSerialNumberNameName);

                    IEdmVault7 poVault = this.m_Vault as IEdmVault7;
                    IEdmSerNoGen7 genSerNo = (IEdmSerNoGen7)poVault.CreateUtility(EdmUtility.EdmUtil_SerNoGen);
                    string[] ppszSerialNumberNames = null;
                    genSerNo.GetSerialNumberNames(out ppszSerialNumberNames);
                    // GetSerialNumberNames fills the array by out parameter; the list wrapper only
                    // serves the Contains check.
                    List<string> sNames = new List<string>(ppszSerialNumberNames);
                    if (!sNames.Contains(sSerialNumberName))
                    {
                        throw new System.Exception("serialnumber generator '" + sSerialNumberName + "' does not exist in SOLIDWORKS PDM Administration");
                    }
                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        IXPlmDocument ModelDoc = null;
                        String aFileFullName = null;
                        Int32 iFileid = 0;
                        Int32 iFolderid = 0;
                        IEdmSerNoValue pSerialNumber = null;
                        aFileFullName = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                        // With a path, both IDs stay 0 and the path is passed. Without one, a
                        // single space is passed as path, and the IDs come from FileID and
                        // FolderID, each 0 when empty. For example, FileID '15', FolderID '3' and
                        // no path give path ' ', folder 3 and file 15.
                        if (String.IsNullOrEmpty(aFileFullName))
                        {
                            aFileFullName = " ";
                            String sFileID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFileIDName);
                            String sFolderID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                            if (!string.IsNullOrEmpty(sFileID))
                            {
                                iFileid = Convert.ToInt32(sFileID);
                            }
                            if (!string.IsNullOrEmpty(sFolderID))
                            {
                                iFolderid = Convert.ToInt32(sFolderID);
                            }
                        }
                        // A new value is allocated for every child, including children that name
                        // the same file.
                        pSerialNumber = genSerNo.AllocSerNoValue(sSerialNumberName, 0, aFileFullName, iFolderid, iFileid, 0, 0);

                        ModelDoc = new CXPlmDocumentClass();
                        if (pOutput.Children == null)
                        {
                            pOutput.Children = new CXPlmDocumentCollectionClass();
                        }
                        pOutput.Children.Add(ModelDoc);
                        ModelDoc.ParameterList = new CParameterListClass();
                        ModelDoc.ParameterList.FieldCollection.Update(child.ParameterList.FieldCollection);
                        ModelDoc.ParameterList.StructureCollection.Add2(child.ParameterList.StructureCollection);
                        ModelDoc.ParameterList.TableCollection.Add2(child.ParameterList.TableCollection);
                        // The value of the allocated serial number is added after the copied
                        // fields.
                        ModelDoc.ParameterList.FieldCollection.AddField(CGlobals.XPlmSerialNumberName, pSerialNumber.Value);
                    }
                }
                return pOutput;
            }
            catch (System.Exception ex)
            {
                Utilities.log(7, ex);
                throw;
            }
            finally
            {
                Utilities.logEnd(7);
            }
        }
        /// <summary>
        /// Rename files in the vault
        /// </summary>
        /// <param name="pInput">child documents were the model full names of files and the new names defined</param>
        /// <returns>result parameter list</returns>
        public IXPlmDocument PDMP_RENAME(IXPlmDocument pInput)
        {
            // Renames each resolved file to the child's NewName through IEdmFile6.RenameEx; only
            // the file, not the folder, has to resolve here. A resolved child gets an output child
            // with a copy of its fields, added before the rename runs. A failed rename adds its
            // exception message as errormessage instead of stopping the loop. Unresolved children
            // are left out of the output.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            System.Reflection.MethodBase method = null;
            try
            {
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);

                if (pInput != null && pInput.Children != null)
                {
                    if (m_Vault != null)
                    {
                        foreach (IXPlmDocument child in pInput.Children)
                        {
                            Utilities.log(9, "", child);
                            String sModelFullname = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                            String sFileID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFileIDName);
                            String sFolderID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                            String sNewName = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmNewName);
                            IEdmFile5 poFile;
                            IEdmFolder5 poFolder;
                            m_Utilities.getFileAndFolder(this.m_Vault, sFileID, sFolderID, sModelFullname, out poFile, out poFolder);
                            if (poFile != null)
                            {
                                // The file object is cast to IEdmFile6 to reach RenameEx.
                                IEdmFile6 ppoFile2 = (IEdmFile6)poFile;

                                IXPlmDocument ModelDoc = new CXPlmDocumentClass();
                                ModelDoc.ParameterList = new CParameterListClass();
                                ModelDoc.ParameterList.FieldCollection.Update(child.ParameterList.FieldCollection);

                                if (pOutput.Children == null)
                                {
                                    pOutput.Children = new CXPlmDocumentCollectionClass();
                                }
                                pOutput.Children.Add(ModelDoc);
                                // The per-file try/catch keeps one failing rename from stopping
                                // the rest. The outer catch only sees failures outside the rename
                                // call.
                                try
                                {
                                    ppoFile2.RenameEx(0, sNewName, 0);
                                }
                                catch (System.Exception eErr)
                                {
                                    ModelDoc.ParameterList.FieldCollection.AddField("errormessage", eErr.Message);
                                }
                            }
                        }
                    }
                }
                return pOutput;
            }
             
            catch (System.Exception Err)
            {
                Utilities.log(7, Err);
                throw;
            }
            finally
            {
                Utilities.logEnd(7);
            }
        }

        /// <summary>
        /// Delete files in the vault
        /// </summary>
        /// <param name="pInput">child documents were the model full names of files defined</param>
        /// <returns>result parameter list</returns>
        public IXPlmDocument PDMP_DELETE(IXPlmDocument pInput)
        {
            // Deletes each child whose file and folder both resolve, by calling DeleteFile on the
            // folder with the file ID and true as the last argument. Output children and per-file
            // errormessage fields work as in PDMP_RENAME. A missing vault or input is only logged,
            // and the empty output is returned.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            System.Reflection.MethodBase method = null;
            try
            {
                method = System.Reflection.MethodBase.GetCurrentMethod();

                Utilities.logStart(method, 7);

                if (pInput != null && pInput.Children != null)
                {
                    if (m_Vault != null)
                    {
                        foreach (IXPlmDocument child in pInput.Children)
                        {
                            Utilities.log(9, "", child);
                            String sModelFullname = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                            String sFileID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFileIDName);
                            String sFolderID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                            IEdmFile5 poFile;
                            IEdmFolder5 poFolder;
                            m_Utilities.getFileAndFolder(this.m_Vault, sFileID, sFolderID, sModelFullname, out poFile, out poFolder);
                            if (poFolder != null && poFile != null)
                            {
                                IXPlmDocument ModelDoc = new CXPlmDocumentClass();
                                ModelDoc.ParameterList = new CParameterListClass();
                                ModelDoc.ParameterList.FieldCollection.Update(child.ParameterList.FieldCollection);

                                if (pOutput.Children == null)
                                {
                                    pOutput.Children = new CXPlmDocumentCollectionClass();
                                }
                                pOutput.Children.Add(ModelDoc);
                                try
                                {
                                    // A delete failure is captured on this child's output
                                    // document, and the loop continues with the next child.
                                    poFolder.DeleteFile(0, poFile.ID, true);
                                }
                                catch (System.Exception eErr)
                                {
                                    ModelDoc.ParameterList.FieldCollection.AddField("errormessage", eErr.Message);
                                }

                            }
                        }
                    }
                    else
                    {
                        Utilities.log(9, "m_vault is not defined within PDMP Delete.");
                    }
                }
                else
                {
                    Utilities.log(9, "pInput of PDMP Delete is not defined.");
                }
                return pOutput;
            }
            catch (System.Exception Err)
            {
                Utilities.log(7, Err);
                throw;
            }
            finally
            {
                Utilities.logEnd(7);
            }
        }

        /// <summary>
        /// Create virtual documents inside the vault 
        /// </summary>
        /// <param name="pInput">child documents were a the file name and the target path defined</param>
        /// <returns>result parameter list</returns>
        public IXPlmDocument PDMP_CREATE_VIRTUALDOC(IXPlmDocument pInput)
        {
            // Creates file entries in one vault folder without local source files. The folder
            // comes from the input's TargetPath, and each child supplies a ModelFileName to which
            // the input's TargetExtension is appended. Results are written into the input
            // children, which are then assigned as the output children. When TargetPath is not a
            // vault folder, nothing is created and the output has no children.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            System.Reflection.MethodBase method = null;
            try
            {
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                if (pInput != null && pInput.Children != null)
                {
                    Utilities.log(8, "", pInput);
                    String sTargetPath = pInput.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmTargetPathName);
                    String sTargetExtension = pInput.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmTargetExtensionName);
                    IEdmFolder5 targetfolder = m_Vault.GetFolderFromPath(sTargetPath);
                    // Casting a null reference gives null, so an unknown path ends at the null
                    // check below rather than in an exception.
                    IEdmFolder8 targetFolder8 = (IEdmFolder8)targetfolder;

                    if (targetFolder8 != null)
                    {
                        foreach (IXPlmDocument child in pInput.Children)
                        {
                            Utilities.log(9, "", child);
                            string sModelFilename_src = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFileNameName);
                            // Example: TargetPath 'C:\Vault\Docs', ModelFileName 'Spec01' and
                            // TargetExtension 'xyz' give 'C:\Vault\Docs\Spec01.xyz'. The built
                            // name always contains at least the dot, so the check below is decided
                            // by the extension.
                            string sModelFullname = System.IO.Path.Combine(sTargetPath, sModelFilename_src);
                            sModelFullname = string.Format("{0}.{1}",sModelFullname,sTargetExtension);
                            if (!string.IsNullOrEmpty(sModelFullname) && !string.IsNullOrEmpty(sTargetExtension))
                            {
                                Int32 pFileid = 0;
                                Int32 iReturn = 0;
                                // Placeholder fields (IDs 0, Result 'not added', ResultID -1) are
                                // added first and replaced by Update2 once the result is known.
                                child.ParameterList.FieldCollection.AddField(CGlobals.XPlmModelFullNameName, sModelFullname);
                                child.ParameterList.FieldCollection.AddField(CGlobals.XPlmFileIDName, Convert.ToString(0));
                                child.ParameterList.FieldCollection.AddField(CGlobals.XPlmFolderIDName, Convert.ToString(0));
                                child.ParameterList.FieldCollection.AddField(CGlobals.XPlmResultName, "not added");
                                child.ParameterList.FieldCollection.AddField(CGlobals.XPlmResultIDName, "-1");
                                // An empty source path is passed. iReturn receives the result
                                // code, and the return value is the new file ID.
                                pFileid = targetFolder8.AddFile2(0, "", out iReturn, sModelFullname, 0);
                                IField iField = new CFieldClass();
                                iField.Name = CGlobals.XPlmFileIDName;
                                IField iField2 = new CFieldClass();
                                iField2.Name = CGlobals.XPlmFolderIDName;
                                IField iField3 = new CFieldClass();
                                iField3.Name = CGlobals.XPlmResultIDName;
                                IField iField4 = new CFieldClass();
                                iField4.Name = CGlobals.XPlmResultName;

                                // Success writes the new file ID, the target folder's ID, ResultID
                                // '0' and Result 'added'. A failure keeps the placeholder IDs,
                                // stores the code as ResultID, and stores the error description as
                                // Result; PDMP_ADD_FILE2 stores the error key instead.
                                if (iReturn == 0)
                                {
                                    iField.Value = Convert.ToString(pFileid);
                                    child.ParameterList.FieldCollection.Update2(iField);
                                    iField2.Value = Convert.ToString(targetfolder.ID);
                                    child.ParameterList.FieldCollection.Update2(iField2);
                                    iField3.Value = Convert.ToString(iReturn);
                                    child.ParameterList.FieldCollection.Update2(iField3);
                                    iField4.Value = "added";
                                    child.ParameterList.FieldCollection.Update2(iField4);
                                }
                                else
                                {
                                    iField3.Value = Convert.ToString(iReturn);
                                    child.ParameterList.FieldCollection.Update2(iField3);
                                    string oErrorDesc = null;
                                    string oErrorKey = null;
                                    m_Vault.GetErrorString(iReturn, out oErrorDesc, out oErrorKey);
                                    iField4.Value = oErrorDesc;
                                    child.ParameterList.FieldCollection.Update2(iField4);
                                }
                            }
                        }
                        // The input's child collection, now carrying the results, becomes the
                        // output children.
                        pOutput.Children = pInput.Children;
                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }
        /// <summary>
        /// Get where used
        /// </summary>
        /// <param name="pInput">child documents were the model full names of files and level of tree defined</param>
        /// <returns>result parameter list</returns>
        public IXPlmDocument PDMP_GET_WHEREUSED(IXPlmDocument pInput)
        {
            // Mirrors PDMP_GET_TREE but calls CPDMPStructure.getWhereUsed, always with the level
            // limit 999, since no Level field is read. Each input child yields one output child,
            // in order, filled only when its file resolves.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            System.Reflection.MethodBase method = null;
            try
            {
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                if (pInput != null && pInput.Children != null)
                {
                    Utilities.log(8, "", pInput);
                    Int32 iLevel = 999;
                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        Utilities.log(9, "", child);
                        IParameterList pl = child.ParameterList;
                        string sModelFullname = pl.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                        string sFileID = pl.FieldCollection.getItemByName2(CGlobals.XPlmFileIDName);
                        string sFolderID = pl.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                        IEdmFile5 PoFile;
                        IEdmFolder5 PoFolder;
                        Utilities.getFileAndFolder(this.m_Vault, sFileID, sFolderID, sModelFullname, out PoFile, out PoFolder);
                        IXPlmDocument pChild = new CXPlmDocumentClass();
                        if (pOutput.Children == null)
                        {
                            pOutput.Children = new CXPlmDocumentCollectionClass();
                        }
                        // Added before the lookup, so output positions match input positions even
                        // for unresolved children.
                        pOutput.Children.Add(pChild);
                        if (PoFile != null && PoFolder != null)
                        {
                            CPDMPStructure structure = new CPDMPStructure(this.m_Vault, Utilities);
                            object oFolderID = PoFolder.ID;
                            // The file's local version number is used, fetched with the folder ID
                            // boxed by ref.
                            structure.getWhereUsed(PoFile, PoFolder, PoFile.GetLocalVersionNo(ref oFolderID), 0, iLevel, ref pChild);
                        }

                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }
        /// <summary>
        /// Get rights of files
        /// </summary>
        /// <param name="pInput">child documents were the file name defined</param>
        /// <returns>result parameterlist</returns>
        public IXPlmDocument PDMP_GET_RIGHTS_FROM_FILES(IXPlmDocument pInput)
        {
            // Builds one output child per input child, in order. For resolvable files
            // Utilities.getFileRights fills it; otherwise it keeps an empty parameter list.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            System.Reflection.MethodBase method = null;
            try
            {
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);

                if (pInput != null && pInput.Children != null)
                {
                    Utilities.log(8, "", pInput);
                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        Utilities.log(9, "", child);

                        IParameterList pl = child.ParameterList;
                        string sModelFullname = pl.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                        string sFileID = pl.FieldCollection.getItemByName2(CGlobals.XPlmFileIDName);
                        string sFolderID = pl.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                        IEdmFolder5 PoFolder;
                        IEdmFile5 PoFile;
                        Utilities.getFileAndFolder(this.m_Vault, sFileID, sFolderID, sModelFullname, out PoFile, out PoFolder);
                        IXPlmDocument pChild = new CXPlmDocumentClass();
                        pChild.ParameterList = new CParameterListClass();
                        if (pOutput.Children == null)
                        {
                            pOutput.Children = new CXPlmDocumentCollectionClass();
                        }
                        // Adding before the lookup keeps output positions aligned with the input.
                        pOutput.Children.Add(pChild);
                        if (PoFile != null && PoFolder != null)
                        {
                            Utilities.getFileRights(PoFile, PoFolder, ref pChild);
                        }
                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }
        /// <summary>
        /// Add the addfileproperties to parameterlist  
        /// </summary>
        /// <param name="pInput">child documents were the file name an target path defined</param>
        /// <returns>result parameterlist</returns>
        public IXPlmDocument PDMP_GET_ADDFILE_DETAILS(IXPlmDocument pInput)
        {
            // Previews an add without committing it. Children are queued into an IEdmBatchAdd2 as
            // in PDMP_ADD_FILE2, but after the optional dialog only the tree's item details are
            // read with getItemDetails and merged into the output documents; CommitAdd is not
            // called. One output child is created per distinct lower-cased target path, holding
            // ModelFullName, TargetFullPath and placeholder IDs of 0.
            IXPlmDocument pOutput = new CXPlmDocumentClass();

            System.Reflection.MethodBase method = null;
            try
            {
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                if (pInput != null && pInput.Children != null)
                {
                    Utilities.log(8, "", pInput);
                    IEdmVault7 poVault = this.m_Vault as IEdmVault7;
                    IEdmBatchAdd2 BatchAdd = (IEdmBatchAdd2)poVault.CreateUtility(EdmUtility.EdmUtil_BatchAdd);
                    Dictionary<string, IXPlmDocument> targetPath_DocDic = null;
                    Boolean hasconfirmed = true; ;
                    Int32 iFlag = 0;
                    iFlag = Utilities.combineDlgFlags(typeof(EdmAddFileDlgFlag), pInput);

                    string strCUIprogressBarTitle = null;
                    Boolean showDialog = false;
                    Utilities.prepareDialogProperties(pInput, out showDialog, out strCUIprogressBarTitle);
                    Int32 iParentWindow = m_Utilities.getParentWindowHandle(pInput);

                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        Utilities.log(9, "", child);

                        String sModelFullname = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                        string sModelFileName = System.IO.Path.GetFileName(sModelFullname);
                        string sTargetPath = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmTargetPathName);
                        string sNewName = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmNewName);
                        string sTargetFullPath = "";
                        // Example: TargetPath 'C:\Vault\Parts', ModelFullName 'C:\temp\a.prt' and
                        // no NewName give TargetFullPath 'C:\Vault\Parts\a.prt'.
                        if (string.IsNullOrEmpty(sNewName))
                        {
                            sTargetFullPath = System.IO.Path.Combine(sTargetPath, sModelFileName);
                        }
                        else
                        {
                            sTargetFullPath = System.IO.Path.Combine(sTargetPath, sNewName);
                        }

                        if (targetPath_DocDic == null)
                        {
                            targetPath_DocDic = new Dictionary<string, IXPlmDocument>();
                        }
                        if (!targetPath_DocDic.ContainsKey(sTargetFullPath.ToLower()))
                        {
                            IXPlmDocument targetFile = new CXPlmDocumentClass();
                            targetFile.ParameterList = new CParameterListClass();
                            targetFile.ParameterList.FieldCollection.AddField(CGlobals.XPlmModelFullNameName, sModelFullname);
                            targetFile.ParameterList.FieldCollection.AddField(CGlobals.XPlmTargetFullPathName, sTargetFullPath);
                            targetFile.ParameterList.FieldCollection.AddField(CGlobals.XPlmFileIDName, Convert.ToString(0));
                            targetFile.ParameterList.FieldCollection.AddField(CGlobals.XPlmFolderIDName, Convert.ToString(0));
                            if (pOutput.Children == null)
                            {
                                pOutput.Children = new CXPlmDocumentCollectionClass();
                            }
                            pOutput.Children.Add(targetFile);
                            // the cXPlmDocument are added by reference value into pOutput.Children
                            //and can be updated later into the function
                            targetPath_DocDic.Add(sTargetFullPath.ToLower(), targetFile);
                        }
                        if (!string.IsNullOrEmpty(sModelFullname) && !string.IsNullOrEmpty(sTargetPath))
                        {
                            BatchAdd.AddFileFromPathToPath(sModelFullname, sTargetPath, 0, sNewName, 0);
                        }
                    }
                    if (showDialog)
                    {
                        hasconfirmed = BatchAdd.ShowDlg(iParentWindow, iFlag, CGlobals.Instance.XPlmUtility.GetMessage("PDMP0053"), CGlobals.Instance.XPlmUtility.GetMessage("PDMP0069"));
                    }
                    Utilities.log(9, "dialog was confirmed with '" + Convert.ToString(hasconfirmed) + "'");
                    if (hasconfirmed)
                    {
                        // Details come back per tree item and may include items that match no
                        // requested target.
                        IXPlmDocument details = Utilities.getItemDetails(EdmRefItemType.EdmRefItem_File, BatchAdd);

                        if (details != null && details.Children != null)
                        {
                            foreach (IXPlmDocument pDetailChild in details.Children)
                            {
                                string sPath = pDetailChild.ParameterList.FieldCollection.getItemByName2("Edmrip_FoundPath");
                                string sFilename = pDetailChild.ParameterList.FieldCollection.getItemByName2("Edmrip_FileName");

                                // A found path that is not a file is taken as a folder, and the
                                // file name is appended. For example, Edmrip_FoundPath
                                // 'C:\Vault\Parts' with Edmrip_FileName 'a.prt' gives the key
                                // 'c:\vault\parts\a.prt', while a found path
                                // 'C:\Vault\Parts\a.prt' is used as it is.
                                string sTargetFullpath = sPath;
                                if (!Utilities.isFile(sPath))
                                {
                                    sTargetFullpath = System.IO.Path.Combine(sPath, sFilename);
                                }
                                Utilities.log(9, string.Format("Returning Data is: {0} ", pDetailChild.ParameterList.toString()));
                                if (targetPath_DocDic.ContainsKey(sTargetFullpath.ToLower()))
                                {
                                    IXPlmDocument pTargetModel = targetPath_DocDic[sTargetFullpath.ToLower()];
                                    if (pTargetModel != null)
                                    {
                                        // Update merges all detail fields into the output child
                                        // for that target, next to its placeholder fields.
                                        pTargetModel.ParameterList.FieldCollection.Update(pDetailChild.ParameterList.FieldCollection);
                                    }
                                }
                                else
                                {
                                    // Items without a matching target are only logged.
                                    Utilities.log(9, string.Format("No data for \"{0}\" in  aTargetPath_DocDic ", sTargetFullpath));
                                }
                            }
                        }
                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }
        /// <summary>
        /// Show the card views of files
        /// </summary>
        /// <param name="pInput">child documents were the model full names of files and the card view parameters defined</param>
        /// <returns>empty result</returns>
        public IXPlmDocument PDMP_GET_CARDVIEWS(IXPlmDocument pInput)
        {
            // Opens a floating card view window for each resolvable child through
            // IEdmVault10.CreateCardViewEx2. Placement, card and owner come from the child's
            // mhParentWindow, mlCardID, mlX and mlY fields, and flags from the child's
            // EdmCardViewFlag fields; the update type comes from the input. Each card is focused,
            // updated and shown. The output is always an empty document.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            System.Reflection.MethodBase method = null;
            try
            {
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                if (pInput != null && pInput.Children != null)
                {
                    Utilities.log(8, "", pInput);
                    IEdmVault10 poVault = (IEdmVault10)m_Vault;
                    Int32 iUpdateFlag = Utilities.combineDlgFlags(typeof(EdmCardViewUpdateType), pInput);
                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        string sModelFullname = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                        string sFileID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFileIDName);
                        string sFolderID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                        string sParentWindow = child.ParameterList.FieldCollection.getItemByName2("mhParentWindow");
                        string sCardID = child.ParameterList.FieldCollection.getItemByName2("mlCardID");
                        string sX = child.ParameterList.FieldCollection.getItemByName2("mlX");
                        string sY = child.ParameterList.FieldCollection.getItemByName2("mlY");
                        Int32 iParentWindow;
                        // Missing or non-numeric values fall back to 0 through TryParse. For
                        // example, mlX '120' gives 120, while mlX 'left' or no field gives 0.
                        if (!Int32.TryParse(sParentWindow, out iParentWindow))
                        {
                            iParentWindow = 0;
                        }
                        Int32 iCardID;
                        if (!Int32.TryParse(sCardID, out iCardID))
                        {
                            iCardID = 0;
                        }
                        Int32 iX;
                        if (!Int32.TryParse(sX, out iX))
                        {
                            iX = 0;
                        }
                        Int32 iY;
                        if (!Int32.TryParse(sY, out iY))
                        {
                            iY = 0;
                        }
                        // Card flags are read from the child's own fields, so each card can be
                        // opened differently.
                        Int32 iFlag = Utilities.combineDlgFlags(typeof(EdmCardViewFlag), child.ParameterList.FieldCollection);
                        IEdmFolder5 PoFolder;
                        IEdmFile5 PoFile;
                        Utilities.getFileAndFolder(this.m_Vault, sFileID, sFolderID, sModelFullname, out PoFile, out PoFolder);
                        if (PoFile != null && PoFolder != null)
                        {
                            EdmCardViewParams cardViewParams = new EdmCardViewParams();
                            cardViewParams.mlFileID = PoFile.ID;
                            cardViewParams.mlFolderID = PoFolder.ID;
                            cardViewParams.mlCardID = iCardID;
                            cardViewParams.mlX = iX;
                            cardViewParams.mlY = iY;
                            cardViewParams.mhParentWindow = iParentWindow;
                            cardViewParams.mlEdmCardViewFlags = iFlag;
                            // The parameter struct is passed by ref and null is given as second
                            // argument.
                            IEdmCardView63 cardView = poVault.CreateCardViewEx2(ref cardViewParams, null);
                            // SetFocus and Update take their arguments as boxed objects by ref,
                            // hence the locals.
                            object oFocus = 0;
                            cardView.SetFocus(ref oFocus);
                            object oUpdate = null;
                            cardView.Update((EdmCardViewUpdateType)iUpdateFlag, ref oUpdate);
                            cardView.ShowWindow(true);
                        }
                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }
        /// <summary>
        /// Get the folder properties
        /// </summary>
        /// <param name="pInput">child documents were the folder model full names is defined</param>
        /// <returns>result parameterlist</returns>
        public IXPlmDocument PDMP_GET_FOLDER_DETAILS(IXPlmDocument pInput)
        {
            // For each child, returns an output child filled by getFolderDetails for the folder
            // found by FolderID or path. Any child that does not resolve aborts the whole call
            // with an exception, so no partial result is returned.
            IXPlmDocument pOutput = new CXPlmDocumentClass();

            System.Reflection.MethodBase method = null;
            try
            {
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                if (pInput != null && pInput.Children != null)
                {
                    Utilities.log(8, "", pInput);
                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        IParameterList pl = child.ParameterList;
                        string sModelFullname = pl.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                        string sFolderID = pl.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                        IEdmFolder5 PoFolder;
                        Utilities.getFolder(this.m_Vault, sFolderID, sModelFullname, out PoFolder);
                        if (PoFolder != null)
                        {
                            IXPlmDocument pChild = new CXPlmDocumentClass();
                            if (pOutput.Children == null)
                            {
                                pOutput.Children = new CXPlmDocumentCollectionClass();
                            }
                            pOutput.Children.Add(pChild);
                            pChild.ParameterList = new CParameterListClass();
                            Utilities.log(9, "Folder were found");
                            Utilities.getFolderDetails(m_Vault, PoFolder, ref pChild);
                        }
                        else
                        {
                            // The message names the folder ID when no path was given, and the path
                            // otherwise.
                            if (string.IsNullOrEmpty(sModelFullname))
                            {
                                throw new System.Exception(string.Format("{0} is not a correct folder id",sFolderID));
                            }

                            throw new System.Exception(string.Format("{0} is not a folder", sModelFullname));
                        }
                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }

        /// <summary>
        /// Set variables values into a folder
        /// </summary>
        /// <param name="pInput">child documents were the folder model full names and the variable names and definition defined in a structure</param>
        /// <returns>result parameterlist</returns>
        public IXPlmDocument PDMP_SET_FOLDER_VARIABLES(IXPlmDocument pInput)
        {
            // Writes variable values from each child into the folder found by FolderID or path,
            // using an empty configuration name. As in PDMP_GET_FOLDER_DETAILS, an unresolved
            // folder aborts the call, after earlier children have already been written.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            System.Reflection.MethodBase method = null;
            try
            {
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                if (pInput != null && pInput.Children != null)
                {
                    Utilities.log(8, "", pInput);

                    foreach (IXPlmDocument child in pInput.Children)
                    {

                        IParameterList pl = child.ParameterList;
                        string sModelFullname = pl.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                        string sFolderID = pl.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);

                        IEdmFolder5 PoFolder;
                        Utilities.getFolder(this.m_Vault, sFolderID, sModelFullname, out PoFolder);
                        if (PoFolder != null)
                        {
                            Utilities.log(9, "Folder were found");
                            string sConfiguration = "";
                            // The child document carries the variable definitions and values that
                            // setFolderVariables applies.
                            Utilities.setFolderVariables(PoFolder, sConfiguration, child);
                        }
                        else
                        {
                            if (string.IsNullOrEmpty(sModelFullname))
                            {
                                throw new System.Exception(string.Format("{0} is not a correct folder id", sFolderID));
                            }

                            throw new System.Exception(string.Format("{0} is not a folder", sModelFullname));
                        }                       

                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }
        /// <summary>
        /// Open a search tab of the PDM client to show a search result
        /// </summary>
        /// <param name="pInput">all parameters will be ignored</param>
        /// <returns>empty parameter list</returns>
        public IXPlmDocument PDMP_SHOW_SEARCHTOOL(IXPlmDocument pInput)
        {
            // Opens the search tool through IEdmSearch7.LaunchApp with fixed arguments,
            // Type.Missing among them. The input only has to be non-null, and the output is always
            // empty.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            System.Reflection.MethodBase method = null;
            try
            {
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                if (pInput != null)
                {
                    IEdmSearch7 search = (IEdmSearch7)this.m_Vault.CreateSearch();
                    search.LaunchApp(0, "0", System.Type.Missing, 0);
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }

        /// <summary>
        /// Show workgroup dictionary in the vault and adapt it
        /// </summary>
        /// <param name="pInput">child documents were the name of the dictionary defined</param>
        /// <returns>rsult parameter list</returns>
        public IXPlmDocument PDMP_DICTIONARY(IXPlmDocument pInput)
        {
            // Runs one dictionary action per child: Update, Read, DeleteKey or DeleteDictionary on
            // the vault dictionary named in the child, with numeric keys when the key type is
            // 'Long'. Each child yields an output child copying its fields, structures and tables,
            // plus ResultID and Result. The DictionaryEntries structure of that output child is
            // emptied and, when the action succeeded and the dictionary exists, refilled by
            // readDicEntries with the dictionary's current entries.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            System.Reflection.MethodBase method = null;
            try
            {
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                if (pInput != null && pInput.Children != null && pInput.Children.Count > 0)
                {
                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        Utilities.log(9, "pChild", child);
                        string sDictionaryName = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmDictionaryNameName);
                        string sActionName = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmDictionaryActionName);
                        String sKeyDataType = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmDictionaryKeyTypeName);
                        string sStructureName = CGlobals.XPlmDictionaryEntriesName;
                        IEdmDictionary5 poDictionary = null;
                        IStructure iInputStructure = null;
                        IStructure itargetStructure = null;
                        string sResultID = "0";
                        string sResultText = "";
                        Boolean isKeyLong = false;
                        // Only the exact text 'Long' selects numeric keys; 'long' or an empty
                        // value keeps string keys.
                        if(sKeyDataType == "Long")
                        {
                            isKeyLong = true;
                        }
                        // Without a dictionary name or an action, the child still gets an output
                        // child, with ResultID -1 and an explanatory Result.
                        if (!string.IsNullOrEmpty(sDictionaryName) && !string.IsNullOrEmpty(sActionName))
                        {
                            switch (sActionName)
                            {
                                case "Update":
                                    // Update is the only action that passes true to GetDictionary
                                    // and does not check the result for null.
                                    poDictionary = m_Vault.GetDictionary(sDictionaryName, true);
                                    iInputStructure = child.ParameterList.getStructure(sStructureName);
                                    m_Utilities.updateDicEntries(poDictionary, iInputStructure, isKeyLong);
                                    break;
                                case "Read":
                                    poDictionary = m_Vault.GetDictionary(sDictionaryName, false);
                                    if (null == poDictionary)
                                    {
                                        sResultID = "-1";
                                        sResultText = string.Format("Dic ('{0}') does not exist", sDictionaryName);
                                    }
                                    break;
                                case "DeleteKey":
                                    poDictionary = m_Vault.GetDictionary(sDictionaryName, false);
                                    if (null != poDictionary)
                                    {
                                        iInputStructure = child.ParameterList.getStructure(sStructureName);
                                        m_Utilities.removeDicEntries(poDictionary, iInputStructure, isKeyLong);
                                    }
                                    else
                                    {
                                        sResultID = "-1";
                                        sResultText = string.Format("Dic ('{0}') does not exist", sDictionaryName);
                                    }
                                    break;
                                case "DeleteDictionary":
                                    poDictionary = m_Vault.GetDictionary(sDictionaryName, false);
                                    if (null != poDictionary)
                                    {
                                        poDictionary.RemoveDictionary();
                                        // After removal the dictionary is fetched again. If that
                                        // returns null, no entries are read back.
                                        poDictionary = m_Vault.GetDictionary(sDictionaryName, false);// refresh poDictionary
                                    }
                                    else
                                    {
                                        sResultID = "-1";
                                        sResultText = string.Format("Dic ('{0}') does not exist", sDictionaryName);
                                    }
                                    break;
                                // An unknown action, such as 'Rename', only sets ResultID -1 and a
                                // message. The loop goes on with the next child.
                                default:
                                    sResultID = "-1";
                                    sResultText = string.Format("ActionName ('{0}') is not defined empty", sActionName);
                                    Utilities.log(9, sResultText);
                                    break;
                            }
                        }
                        else
                        {
                            sResultID = "-1";
                            sResultText = string.Format("DictionaryName ('{0}') or ActionName ('{1}') is empty", sDictionaryName, sActionName);
                            Utilities.log(9, sResultText);
                        }
                        IXPlmDocument pChild = new CXPlmDocumentClass();
                        if (pOutput.Children == null)
                        {
                            pOutput.Children = new CXPlmDocumentCollectionClass();
                        }
                        pOutput.Children.Add(pChild);
                        pChild.ParameterList = new CParameterListClass();
                        pChild.ParameterList.FieldCollection.Add2(child.ParameterList.FieldCollection);
                        pChild.ParameterList.StructureCollection.Add2(child.ParameterList.StructureCollection);
                        pChild.ParameterList.TableCollection.Add2(child.ParameterList.TableCollection);
                        // Entries copied from the input are replaced by an empty collection, so
                        // the returned entries come from the dictionary, not from the request.
                        itargetStructure = pChild.ParameterList.getStructure(CGlobals.XPlmDictionaryEntriesName);
                        if (itargetStructure == null)
                        {
                            itargetStructure = new CStructureClass();
                            itargetStructure.Name = CGlobals.XPlmDictionaryEntriesName;
                            pChild.ParameterList.StructureCollection.Add(itargetStructure);
                        }
                        else
                        {
                            itargetStructure.FieldCollection = new CFieldCollectionClass();
                        }
                        pChild.ParameterList.FieldCollection.AddField(CGlobals.XPlmResultIDName, sResultID);
                        pChild.ParameterList.FieldCollection.AddField(CGlobals.XPlmResultName, sResultText);

                        // Failed actions (ResultID -1) return an empty entry structure. For
                        // example, 'Read' on an existing dictionary returns all its entries, and
                        // 'DeleteKey' returns the entries left after removal.
                        if (poDictionary != null && sResultID == "0")
                        {
                            m_Utilities.readDicEntries(poDictionary, itargetStructure, isKeyLong);
                        }
                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }
        /// <summary>
        /// Create new folders in the vault
        /// </summary>
        /// <param name="pInput">child documents were the local folder path defined</param>
        /// <returns>result parameter list</returns>
        public IXPlmDocument PDMP_ADD_FOLDER(IXPlmDocument pInput)
        {
            // Makes sure each child's ModelFullName is a vault folder and returns its FolderID. A
            // path that exists locally must already belong to the vault. A path that does not
            // exist is created one level deep under its parent, which must resolve as a vault
            // folder. Any failure throws and ends the whole call; each success yields an output
            // child copying the input child's content with FolderID set.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            System.Reflection.MethodBase method = null;
            try
            {
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);
                if (pInput != null && pInput.Children != null && pInput.Children.Count > 0)
                {
                    foreach (IXPlmDocument child in pInput.Children)
                    {
                        Utilities.log(9, "pChild", child);
                        IEdmFolder5 parentFolder;
                        IEdmFolder5 newFolder = null;
                        string sOutPath = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                        // Example: 'C:\Vault\A\B' missing locally, with 'C:\Vault\A' resolving as
                        // a vault folder, creates B under A. If getFolder cannot resolve
                        // 'C:\Vault\A', the exception names that path and nothing is created.
                        if (!System.IO.Directory.Exists(sOutPath))
                        {
                            DirectoryInfo newfolderinfo = new DirectoryInfo(sOutPath);
                            DirectoryInfo parentfolderinfo = newfolderinfo.Parent;
                            m_Utilities.getFolder(m_Vault, "", newfolderinfo.Parent.FullName, out parentFolder);
                            if (parentFolder != null)
                            {
                                // AddFolder receives 0, the last path segment and null. A null
                                // result raises an exception.
                                newFolder = parentFolder.AddFolder(0, newfolderinfo.Name,null);
                                if (newFolder == null)
                                {
                                    throw new System.Exception(string.Format("add folder '{0}' to '{1}' fails", newfolderinfo.Name, parentfolderinfo.FullName));
                                }
                            }
                            else
                            {
                                throw new System.Exception(string.Format("parent folder '{0}' does not exist", parentfolderinfo.FullName));
                            }
                        }
                        else
                        {
                            // An existing local directory must be known to the vault; otherwise
                            // the call ends with an exception.
                            m_Utilities.getFolder(m_Vault, "", sOutPath, out newFolder);
                            if(newFolder == null)
                            {
                                throw new System.Exception(string.Format("folder '{0}' is outside of the vault", sOutPath));
                            }
                        }
                        IXPlmDocument ModelDoc = new CXPlmDocumentClass();
                        if (pOutput.Children == null)
                        {
                            pOutput.Children = new CXPlmDocumentCollectionClass();
                        }
                        pOutput.Children.Add(ModelDoc);
                        ModelDoc.ParameterList = new CParameterListClass();
                        ModelDoc.ParameterList.FieldCollection.Add2(child.ParameterList.FieldCollection);
                        ModelDoc.ParameterList.StructureCollection.Add2(child.ParameterList.StructureCollection);
                        ModelDoc.ParameterList.TableCollection.Add2(child.ParameterList.TableCollection);
                        // FolderID is written after the copy, so it carries the ID of the resolved
                        // or newly created folder.
                        IField ifieldfolderid = new CFieldClass();
                        ifieldfolderid.Name = CGlobals.XPlmFolderIDName;
                        ifieldfolderid.Value = Convert.ToString(newFolder.ID);
                        ModelDoc.ParameterList.FieldCollection.Update2(ifieldfolderid);
                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }
        /// <summary>
        /// Create CAD BOM based  on a file
        /// </summary>
        /// <param name="pInput">child documents were the refered file defined</param>
        /// <returns>result parameter list</returns>
        public IXPlmDocument PDMP_CREATE_CADBOM(IXPlmDocument pInput)
        {
            // Creates a derived BOM on each child's file. The vault's major version must be above
            // 29, the input must give a BOMName, and it may give a BOM table type and a column
            // definition structure. For each resolvable child, an empty BOM is created, numbered
            // from 1 in steps of 1, and bound to the file, configuration and sheet. CadBomBuilder
            // builds its columns from the definition and fills it from the child document, and
            // AddSWBom stores it on the file's local version.
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            System.Reflection.MethodBase method = null;
            try
            {
                method = System.Reflection.MethodBase.GetCurrentMethod();
                Utilities.logStart(method, 7);                
                if (pInput != null && pInput.ParameterList != null)
                {
                    int majorVersion = 0;
                    int minorVersion = 0;
                    m_Vault.GetVersion(ref majorVersion, ref minorVersion);
                    Utilities.log(7, "MajorVersion = " + majorVersion.ToString() + ", MinorVersion = " + minorVersion.ToString());                    
                    // With a major version of 29 or lower, only a log entry is written and the
                    // empty output is returned.
                    if (majorVersion > 29)
                    {
                        Utilities.log(7, "BOM update");

                        // The BOM manager comes from the vault cast to IEdmVault11.
                        IEdmBomMgr3 poBomMgrEx = (IEdmBomMgr3)((IEdmVault11)this.m_Vault).CreateUtility(EdmUtility.EdmUtil_BomMgr);
                        IEdmSWBom poSwBom;
                        Int32 iBomViewTable;
                        IStructure iColumnDefinition;
                        string sBomName;

                        iBomViewTable = 0;
                        iColumnDefinition = pInput.ParameterList.getStructure(CGlobals.XPlmColumnDefintionName);
                        sBomName = pInput.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmBOMNameName);
                        // A missing BOMName stops the call before any child is processed.
                        if (string.IsNullOrEmpty(sBomName))
                        {
                            throw new System.Exception("BOMName is empty. Please set the BOMName in the configuration.");
                        }
                        string sBomTableType = pInput.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmBOMTableTypeName);
                        // TableType defaults to 0. Non-numeric text throws FormatException.
                        if (!string.IsNullOrEmpty(sBomTableType))
                        {
                            iBomViewTable = Convert.ToInt32(sBomTableType);
                        }
                        if (pInput.Children != null && pInput.Children.Count > 0)
                        {
                            foreach (IXPlmDocument child in pInput.Children)
                            {
                                IEdmFile5 poFile = null;
                                IEdmFolder5 poFolder = null;
                                string sConfigName = "";
                                string sSheetName = "";
                                if (child.ParameterList != null)
                                {
                                    Utilities.log(9, "found root doc", child);
                                    string sRefDocFilename = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                                    string sFileID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFileIDName);
                                    string sFolderID = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmFolderIDName);
                                    sConfigName= child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmConfigurationName);
                                    sSheetName = child.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmSheetNameName);
                                    m_Utilities.getFileAndFolder(m_Vault, sFileID, sFolderID, sRefDocFilename, out poFile, out poFolder);
                                    object oFolderID = poFolder.ID;
                                    // At local version 1, a file that already has a derived BOM
                                    // stops the call with an exception. BOMs stored for earlier
                                    // children stay in place.
                                    if(poFile.GetLocalVersionNo(ref oFolderID)==1)
                                    {
                                        EdmBomInfo[] pBomDef;
                                        ((IEdmFile7)poFile).GetDerivedBOMs(out pBomDef);
                                        if(pBomDef != null && pBomDef.Length > 0)
                                        {
                                            throw new System.Exception("A DerivedBOM exists on file version 1. Please increase the file version for adding of the new DerivedBOM.");
                                        }
                                    }
                                }
                                if (poFile != null && poFolder != null)
                                {
                                    // A new builder is made for each file. Columns are created
                                    // before fillBOM fills the BOM from the child document,
                                    // starting with an empty string and 0.
                                    CadBomBuilder bomStructure = new CadBomBuilder(m_Vault, m_Utilities);
                                    poSwBom = poBomMgrEx.CreateEmptySWBom();
                                    poSwBom.IncrementNumber = 1;
                                    poSwBom.StartNumber = 1;
                                    poSwBom.Name = sBomName;
                                    poSwBom.RefDocID = poFile.ID;
                                    poSwBom.RefCfgs = sConfigName;
                                    poSwBom.SheetName = sSheetName;
                                    poSwBom.TableType = iBomViewTable;

                                    bomStructure.createBOMCols(ref poSwBom, iColumnDefinition);
                                    bomStructure.fillBOM(ref poSwBom, child, "", 0);
                                    object oLocalFolderID = poFolder.ID;
                                    // The BOM is stored under the file ID, folder ID and the local
                                    // version number, which is read again at this point.
                                    poBomMgrEx.AddSWBom(poFile.ID, poFolder.ID, poFile.GetLocalVersionNo(ref oLocalFolderID), (EdmSWBom)poSwBom);
                                }
                            }
                        }
                    }
                    else
                    {
                        Utilities.log(7, "no BOM update, PDM version is not supported");
                    }
                }
                return pOutput;
            }
            catch (System.Exception) { throw; }
            finally { Utilities.logEnd(7); }
        }
    }
}
