// Stand-in for SOLIDWORKS PDM's EPDM.Interop.epdm (not the real product): the interfaces that
// 012_PDMPConnector and 014_PDMPAddin call, shaped after their calls. Implemented in Vault.cs and Utilities.cs.
using System;

namespace EPDM.Interop.epdm
{
    /// <summary>
    /// These are plain C# interfaces without the ComImport, Guid and InterfaceType attributes of
    /// the real EPDM.Interop.epdm types, so no real PDM COM object can be cast to them.
    /// </summary>
    public interface IEdmPos5 { bool IsNull { get; } }

    public interface IEdmObject5
    {
        int ID { get; }
        string Name { get; }
        EdmObjectType ObjectType { get; }
        IEdmVault5 Vault { get; }
    }

    public interface IEdmUser5 : IEdmObject5 { }
    public interface IEdmState5 : IEdmObject5 { }
    public interface IEdmUserMgr5 { IEdmUser5 GetLoggedInUser(); }

    public interface IEdmStrLst5
    {
        int Count { get; }
        IEdmPos5 GetHeadPosition();
        string GetNext(IEdmPos5 poPos);
    }

    /// <summary>
    /// The real IEdmVault5 also has members not declared here, such as RootFolderPath and
    /// RootFolderID.
    /// </summary>
    public interface IEdmVault5
    {
        string Name { get; }
        bool IsLoggedIn { get; }
        IEdmFolder5 RootFolder { get; }
        void Login(string bsUserName, string bsPassword, string bsVaultName);
        void LoginAuto(string bsVaultName, int hParentWnd);
        string GetVaultNameFromPath(string bsPath);
        IEdmFile5 GetFileFromPath(string bsPath, out IEdmFolder5 ppoRetParentFolder);
        IEdmFolder5 GetFolderFromPath(string bsPath);
        IEdmObject5 GetObject(EdmObjectType eType, int lObjectID);
        IEdmFolder5 BrowseForFolder(int hParentWnd, string bsCaption);
        IEdmStrLst5 BrowseForFile(int hParentWnd, int lEdmBrowseFlags, string bsFilter, string bsDefaultExtension, string bsDefaultFileName, string bsDefaultFolder, string bsCaption);
        IEdmSearch5 CreateSearch();
        IEdmDictionary5 GetDictionary(string bsName, bool bCreateIfNotFound);
        void GetErrorString(int hCode, out string pbsDescription, out string pbsKey);
        void GetVersion(ref int plMajor, ref int plMinor);
        EdmMBoxResult MsgBox(int hParentWnd, string bsMessage, EdmMBoxType eType, string bsCaption);
    }
    public interface IEdmVault6 : IEdmVault5 { }
    public interface IEdmVault7 : IEdmVault6 { object CreateUtility(EdmUtility eType); }
    public interface IEdmVault8 : IEdmVault7 { void GetVaultViews(out EdmViewInfo[] ppoViews, bool bOnlyLoggedIn); }
    public interface IEdmVault9 : IEdmVault8 { }
    public interface IEdmVault10 : IEdmVault9 { IEdmCardView63 CreateCardViewEx2(ref EdmCardViewParams poParams, object poCallback); }
    public interface IEdmVault11 : IEdmVault10 { }
    /// <summary>The vault's coclass interface.</summary>
    public interface EdmVault5 : IEdmVault11 { }

    public interface IEdmFolder5 : IEdmObject5
    {
        string LocalPath { get; }
        IEdmFolder5 ParentFolder { get; }
        IEdmFolder5 AddFolder(int hParentWnd, string bsFolderName, object poCallback);
        void DeleteFile(int hParentWnd, int lFileID, bool bDeleteLocalCopy);
        IEdmCard5 GetCard(string bsExtension);
        bool HasRightsEx(int lEdmRightFlags, int lFileID);
        IEdmPos5 GetFirstFilePosition();
        IEdmFile5 GetNextFile(IEdmPos5 poPos);
        IEdmPos5 GetFirstSubFolderPosition();
        IEdmFolder5 GetNextSubFolder(IEdmPos5 poPos);
    }
    public interface IEdmFolder6 : IEdmFolder5 { }
    public interface IEdmFolder7 : IEdmFolder6 { }
    public interface IEdmFolder8 : IEdmFolder7
    {
        /// <summary>Adds bsSrcPath (or, when it is empty, a file without content named bsNewName) to this folder; returns the file ID.</summary>
        int AddFile2(int hParentWnd, string bsSrcPath, out int plEdmAddErrorCode, string bsNewName, int lEdmAddFlags);
    }

    /// <summary>
    /// The real IEdmFile5 also declares GetFileCopy and other members. Here a file offers only
    /// these, and GetFileCopy appears only on IEdmEnumeratorVersion5.
    /// </summary>
    public interface IEdmFile5 : IEdmObject5
    {
        string CurrentRevision { get; }
        IEdmState5 CurrentState { get; }
        int CurrentVersion { get; }
        bool IsLocked { get; }
        string LockPath { get; }
        IEdmUser5 LockedByUser { get; }
        int LockedByUserID { get; }
        IEdmFolder5 LockedInFolder { get; }
        int LockedInFolderID { get; }
        string LockedOnComputer { get; }
        IEdmEnumeratorVariable5 GetEnumeratorVariable(string bsCompoundDocPath);
        DateTime GetLocalFileDate(ref object poPathOrFolderID);
        string GetLocalPath(int lFolderID);
        string GetLocalRevisionName(ref object poPathOrFolderID);
        int GetLocalVersionNo(ref object poPathOrFolderID);
        void LockFile(int lFolderID, int hParentWnd, int lEdmLockFlags);
        void UnlockFile(int hParentWnd, string bsComment, int lEdmUnlockFlags);
        void UndoLockFile(int hParentWnd, bool bRollbackLocalFile);
        IEdmReference5 GetReferenceTree(int lParentFolderID, int lVersion);
    }
    public interface IEdmFile6 : IEdmFile5 { void RenameEx(int hParentWnd, string bsNewName, int lEdmRenameFlags); }
    public interface IEdmFile7 : IEdmFile6
    {
        IEdmBomView GetComputedBOM(object oBomLayoutNameOrID, int lVersionNo, string bsConfiguration, int lEdmBomFlags);
        void GetDerivedBOMs(out EdmBomInfo[] ppoDerivedBOMs);
    }

    public interface IEdmEnumeratorVersion5
    {
        int VersionCount { get; }
        void GetFileCopy(int hParentWnd, ref object poVersionNo, ref object poPathOrFolderID, int lEdmGetFlags, string bsNewName);
    }

    public interface IEdmEnumeratorVariable5
    {
        bool GetVar(string bsVarName, string bsCfgName, out object poRetValue);
        void SetVar(string bsVarName, string bsCfgName, ref object poValue, bool bOnlyIfPartOfCard);
        void Flush();
    }
    public interface IEdmEnumeratorVariable8 : IEdmEnumeratorVariable5 { void CloseFile(bool bFlush); }

    public interface IEdmCard5 : IEdmObject5
    {
        IEdmPos5 GetFirstControlPosition();
        IEdmCardControl5 GetNextControl(IEdmPos5 poPos);
    }
    public interface IEdmCardControl5 { int ID { get; } string Name { get; } int VariableID { get; } }
    public interface IEdmCardControl6 : IEdmCardControl5 { EdmCtrlType ControlType { get; } }

    public interface IEdmVariableMgr5
    {
        IEdmPos5 GetFirstVariablePosition();
        IEdmVariable5 GetNextVariable(IEdmPos5 poPos);
        /// <summary>poNameOrID: the variable's name or ID.</summary>
        IEdmVariable5 GetVariable(ref object poNameOrID);
    }
    public interface IEdmVariable5
    {
        int ID { get; }
        string Name { get; }
        int Flags { get; }
        EdmVariableType VariableType { get; }
        IEdmPos5 GetFirstAttributePosition(string bsExtension);
        IEdmAttribute5 GetNextAttribute(IEdmPos5 poPos);
    }
    public interface IEdmAttribute5 { string BlockName { get; } string Name { get; } string Extensions { get; } }

    public interface IEdmDictionary5
    {
        IEdmPos5 StringGetFirstPosition();
        void StringGetNextAssoc(IEdmPos5 poPos, out string pbsKey, out string pbsValue);
        bool StringGetAt(string bsKey, out string pbsValue);
        void StringSetAt(string bsKey, string bsValue);
        void StringRemoveAt(string bsKey);
        IEdmPos5 LongGetFirstPosition();
        void LongGetNextAssoc(IEdmPos5 poPos, out int plKey, out string pbsValue);
        void LongSetAt(int lKey, string bsValue);
        void LongRemoveAt(int lKey);
        void RemoveDictionary();
    }

    public interface IEdmSearchResult5 : IEdmObject5
    {
        int ParentFolderID { get; }
        int Version { get; }
        string Path { get; }
    }
    public interface IEdmSearch5
    {
        void SetToken(EdmSearchToken eToken, object oValue);
        IEdmSearchResult5 GetFirstResult();
        IEdmSearchResult5 GetNextResult();
    }
    public interface IEdmSearch6 : IEdmSearch5 { }
    public interface IEdmSearch7 : IEdmSearch6 { void LaunchApp(int hParentWnd, string bsSearchName, object oResults, int lFlags); }

    public interface IEdmRefItem
    {
        void GetProperty(EdmRefItemProperty eProperty, out object poValue);
        void SetProperty(EdmRefItemProperty eProperty, object oValue);
    }
    public interface IEdmRefItemContainer { void GetItems(EdmRefItemType eType, out object[] ppoItems); }

    public interface IEdmSelectionList5 { int Count { get; } IEdmPos5 GetHeadPosition(); }
    public interface IEdmSelectionList6 : IEdmSelectionList5 { void GetNext2(IEdmPos5 poPos, out EdmSelectionObject poSel); }

    public interface IEdmBatchGet : IEdmRefItemContainer
    {
        void AddSelection(EdmVault5 poVault, ref EdmSelItem[] ppoSelection);
        void AddSelectionEx(EdmVault5 poVault, int lFileID, int lFolderID, object oVersionOrRevision);
        void CreateTree(int hParentWnd, int lEdmGetCmdFlags);
        bool ShowDlg(int hParentWnd);
        void GetFiles(int hParentWnd, object poCallback);
        IEdmSelectionList5 GetFileList(int lEdmGetFileListFlags);
    }
    public interface IEdmBatchUnlock : IEdmRefItemContainer
    {
        string Comment { get; set; }
        void AddSelection(EdmVault5 poVault, ref EdmSelItem[] ppoSelection);
        void CreateTree(int hParentWnd, int lEdmUnlockBuildTreeFlags, object poCallback);
        bool ShowDlg(int hParentWnd);
        void UnlockFiles(int hParentWnd, object poCallback);
        IEdmSelectionList5 GetFileList(int lEdmUnlockFileListFlags);
    }
    public interface IEdmBatchUnlock2 : IEdmBatchUnlock { }

    public interface IEdmBatchAdd : IEdmRefItemContainer
    {
        void AddFileFromPathToPath(string bsSrcPath, string bsDestFolder, int lEdmAddFlags, string bsNewName, int lParam);
        bool ShowDlg(int hParentWnd, int lEdmAddFileDlgFlags, string bsCaption, string bsText);
        /// <summary>Returns the number of files added; each file's result code is in its EdmFileInfo.mhResult.</summary>
        int CommitAdd(int hParentWnd, ref EdmFileInfo[] ppoAddedFiles, int lEdmAddFlags, object poCallback);
    }
    public interface IEdmBatchAdd2 : IEdmBatchAdd { }

    public interface IEdmAddCustomRefs
    {
        /// <summary>Lists the custom references of a parent file; CreateReferences replaces the parent's custom references by this list.</summary>
        void AddReferencesPath2(int lParentFileID, ref string[] ppoPaths, ref int[] ppoQuantities);
        void AddReferencesClipboard(int lParentFileID);
        void CreateTree(int lEdmCreateReferenceFlags);
        bool ShowDlg(int hParentWnd);
        bool CreateReferences();
        void ShowEditReferencesDlg(ref int[] ppoFileIDs, int hParentWnd);
    }
    public interface IEdmAddCustomRefs2 : IEdmAddCustomRefs { }

    public interface IEdmBatchListing
    {
        void AddFile(int lFileID, DateTime oDate, int lParam);
        void AddFile(string bsPath, DateTime oDate, int lParam);
        void CreateList(string bsColumns, ref EdmListCol[] ppoColumns);
        void GetFiles(ref EdmListFile[] ppoFiles);
    }
    public interface IEdmBatchListing2 : IEdmBatchListing
    {
        void AddFileCfg(int lFileID, DateTime oDate, int lParam, string bsConfiguration, int lEdmListCfgFlags);
        void AddFileCfg(string bsPath, DateTime oDate, int lParam, string bsConfiguration, int lEdmListCfgFlags);
        void CreateListEx(string bsColumns, int lEdmCreateListExFlags, ref EdmListCol[] ppoColumns, object poCallback);
    }
    public interface IEdmBatchListing3 : IEdmBatchListing2
    {
        void AddFile(int lFileID, DateTime oDate, int lParam, int lFlags);
        void AddFile(string bsPath, DateTime oDate, int lParam, int lFlags);
    }

    public interface IEdmClearLocalCache
    {
        void AddFolder(string bsFolderPath, bool bRecursive);
        void AddFileByPath(string bsPath);
        void CommitClear(object poCallback);
    }
    public interface IEdmClearLocalCache3 : IEdmClearLocalCache { }

    public interface IEdmBatchChangeState
    {
        string Comment { get; set; }
        void AddFile(int lFileID, int lFolderID);
        void GetAvailableTransitionList(out EdmChangeStateTransitionInfo[] ppoTransitions);
        bool CreateTree(string bsTransitionName);
        bool ShowDlg(int hParentWnd);
        void ChangeState(int hParentWnd, object poCallback);
        IEdmSelectionList5 GetFileList(int lEdmChangeStateFileListFlags);
    }
    public interface IEdmBatchChangeState4 : IEdmBatchChangeState { }

    public interface IEdmSerNoValue { string Value { get; } int Counter { get; } }
    public interface IEdmSerNoGen7
    {
        void GetSerialNumberNames(out string[] ppoNames);
        IEdmSerNoValue AllocSerNoValue(string bsSerNoName, int hParentWnd, string bsPath, int lFolderID, int lFileID, int lCfgID, int lVarID);
    }

    public interface IEdmHistory
    {
        void AddFile(int lFileID);
        void GetHistory(ref EdmHistoryItem[] ppoItems, int lEdmHistoryType);
    }

    public interface IEdmSWBom
    {
        int IncrementNumber { get; set; }
        int StartNumber { get; set; }
        string Name { get; set; }
        int RefDocID { get; set; }
        string RefCfgs { get; set; }
        string SheetName { get; set; }
        int TableType { get; set; }
        /// <summary>Adds a column; returns its index.</summary>
        int AddColumn(string bsCaption, int lVariableID);
        /// <summary>Adds a row of cell values, one per column.</summary>
        void AddRow(object[] poCells);
    }
    /// <summary>The CAD BOM's coclass interface.</summary>
    public interface EdmSWBom : IEdmSWBom { }
    public interface IEdmBomMgr3
    {
        IEdmSWBom CreateEmptySWBom();
        void AddSWBom(int lFileID, int lFolderID, int lVersion, EdmSWBom poBom);
    }

    public interface IEdmBomCell
    {
        int GetTreeLevel();
        string GetPathName();
        int GetItemID();
        void GetVar(int lColumnID, EdmBomColumnType eType, out object poValue, out object poComputedValue, out string pbsConfiguration, out bool pbReadOnly);
    }
    public interface IEdmBomView
    {
        void GetColumns(out EdmBomColumn[] ppoColumns);
        /// <summary>Rows are IEdmBomCell objects.</summary>
        void GetRows(out object[] ppoRows);
    }

    public interface IEdmCardView63
    {
        void SetFocus(ref object poControl);
        void Update(EdmCardViewUpdateType eType, ref object poData);
        void ShowWindow(bool bShow);
    }

    public interface IEdmReference5
    {
        string Name { get; }
        string FoundPath { get; }
        IEdmFile5 File { get; }
        IEdmFolder5 Folder { get; }
        IEdmPos5 GetFirstChildPosition(ref string pbsProjectName, bool bTop, bool bRecursive, int lEdmRefFlags);
        IEdmReference5 GetNextChild(IEdmPos5 poPos);
        IEdmPos5 GetFirstParentPosition(int lVersion, bool bRecursive);
        IEdmReference5 GetNextParent(IEdmPos5 poPos);
    }
    public interface IEdmReference10 : IEdmReference5
    {
        string ReferencedAs { get; }
        string RefConfiguration { get; }
        int VersionLocal { get; }
        int VersionRef { get; }
        int RefCount { get; }
        int Level { get; }
    }

    // add-in side
    public interface IEdmCmdMgr5
    {
        void AddCmd(int lCmdID, string bsMenuString, int lEdmMenuFlags, string bsStatusBarHelp, string bsToolbarToolTip, int lToolbarButtonIndex, int lToolbarImageID);
        void AddHook(EdmCmdType eCmdType, int lEdmHookFlags = 0);
    }
    public interface IEdmAddIn5
    {
        void GetAddInInfo(ref EdmAddInInfo poInfo, IEdmVault5 poVault, IEdmCmdMgr5 poCmdMgr);
        void OnCmd(ref EdmCmd poCmd, ref EdmCmdData[] ppoData);
    }
    public interface IEdmTaskProperties
    {
        int TaskFlags { get; set; }
        object GetValEx(string bsValName);
        void SetValEx(string bsValName, object oValue);
        void SetMenuCmds(EdmTaskMenuCmd[] ppoCmds);
        void SetSetupPages(EdmTaskSetupPage[] ppoPages);
    }
    /// <summary>
    /// The real IEdmTaskInstance has more members than GetValEx and SetStatus, such as
    /// SetProgressRange and SetProgressPos.
    /// </summary>
    public interface IEdmTaskInstance
    {
        object GetValEx(string bsValName);
        void SetStatus(EdmTaskStatus eStatus, int lProgressPos, string bsStatusText, object oNotificationAttachments, string bsExtraNotificationText);
    }
}
