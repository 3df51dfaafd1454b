// Stand-in for SOLIDWORKS PDM's EPDM.Interop.epdm (not the real product): the enums and structs that
// 012_PDMPConnector and 014_PDMPAddin use. Flag values are the stand-in's own.
using System;

namespace EPDM.Interop.epdm
{
    /// <summary>
    /// Declares only data types with no behavior: enums, and structs whose members are all public
    /// fields, so an unset struct holds zero, null or an enum value of 0 in each field. Enum
    /// members without an explicit value count on from the one before, so EdmUtil_BatchAdd is 2 and
    /// EdmCmd_Menu is 1. The [Flags] enums combine by bitwise OR, as EdmMbt_YesNo |
    /// EdmMbt_Icon_Question gives 36.
    /// </summary>
    public enum EdmObjectType { EdmObject_Unknown = 0, EdmObject_File = 1, EdmObject_Folder = 2, EdmObject_User = 3, EdmObject_State = 4, EdmObject_Variable = 5 }

    public enum EdmUtility
    {
        EdmUtil_AddCustomRefs = 1, EdmUtil_BatchAdd, EdmUtil_BatchChangeState, EdmUtil_BatchGet, EdmUtil_BatchList,
        EdmUtil_BatchListing, EdmUtil_BatchUnlock, EdmUtil_BomMgr, EdmUtil_ClearLocalCache, EdmUtil_SerNoGen, EdmUtil_History
    }

    public enum EdmProgressType { EdmProgress_Nothing = 0, EdmProgress_ExtBar = 1, EdmProgress_Dialog = 2 }
    public enum EdmRefItemType { EdmRefItem_File = 1, EdmRefItem_All = 2 }

    public enum EdmRefItemProperty
    {
        Edmrip_FileID = 1, Edmrip_FileName = 2, Edmrip_FoundPath = 3, Edmrip_FolderID = 4, Edmrip_VersionLatest = 5,
        Edmrip_VersionLocal = 6, Edmrip_VersionGet = 7, Edmrip_LockUser = 8,
        Edmrip_CheckGet = 20, Edmrip_CheckLock = 21, Edmrip_CheckUnlock = 22, Edmrip_CheckUndoLock = 23,
        Edmrip_CheckKeepLocked = 24, Edmrip_CheckRemoveLocalCopy = 25, Edmrip_CheckHasBlockingWarning = 26, Edmrip_CheckAdd = 29
    }

    public enum EdmSearchToken
    {
        Edmstok_StartFolderID = 1, Edmstok_AllVersions, Edmstok_FindFiles, Edmstok_FindFolders, Edmstok_Recursive, Edmstok_Name
    }

    [Flags]
    public enum EdmGetFileListFlag
    {
        Egflf_GetLocked = 1, Egflf_GetRetrieved = 2, Egflf_GetFailed = 4, Egflf_GetUnprocessed = 8,
        EdmGetFileListFlag_Downloaded = 16, EdmGetFileListFlag_FailedDueToPreHook = 32,
        EdmGetFileListFlag_HasConflict = 64, EdmGetFileListFlag_HasPermission = 128
    }

    [Flags]
    public enum EdmUnlockFileListFlag
    {
        Euflf_GetUnlocked = 1, Euflf_GetUndoLocked = 2, Euflf_GetUnprocessed = 4, Euflf_GetKeptLocked = 8,
        EdmUnlockFileListFlag_FailedDueToPreHook = 16, EdmUnlockFileListFlag_HasConflict = 32, EdmUnlockFileListFlag_HasPermission = 64
    }

    [Flags]
    public enum EdmChangeStateFileListFlag
    {
        EdmChangeStateFileListFlag_Succeeded = 1, EdmChangeStateFileListFlag_Failed = 2,
        EdmChangeStateFileListFlag_HasConflict = 4, EdmChangeStateFileListFlag_HasPermission = 8
    }

    [Flags]
    public enum EdmMBoxType
    {
        EdmMbt_OKOnly = 0, EdmMbt_OKCancel = 1, EdmMbt_YesNo = 4,
        EdmMbt_Icon_Error = 16, EdmMbt_Icon_Question = 32, EdmMbt_Icon_Warning = 48, EdmMbt_Icon_Information = 64
    }
    public enum EdmMBoxResult { EdmMbr_OK = 1, EdmMbr_Cancel = 2, EdmMbr_Yes = 6, EdmMbr_No = 7 }

    public enum EdmTaskStatus { EdmTaskStat_Unknown = 0, EdmTaskStat_Running = 1, EdmTaskStat_DoneOK = 2, EdmTaskS_Failed = 3, EdmTaskStat_DoneCancelled = 4 }

    public enum EdmCmdType
    {
        EdmCmd_Unknown = 0, EdmCmd_Menu, EdmCmd_CardButton, EdmCmd_CardInput, EdmCmd_CardListSrc, EdmCmd_InstallAddIn, EdmCmd_UninstallAddIn,
        EdmCmd_SerialNo, EdmCmd_SearchResultsDoubleClicked,
        EdmCmd_PreAdd, EdmCmd_PostAdd, EdmCmd_PreAddFolder, EdmCmd_PostAddFolder, EdmCmd_PreCopy, EdmCmd_PostCopy,
        EdmCmd_PreCopyFolder, EdmCmd_PostCopyFolder, EdmCmd_PreDelete, EdmCmd_PostDelete, EdmCmd_PreDeleteFolder, EdmCmd_PostDeleteFolder,
        EdmCmd_PreGet, EdmCmd_PostGet, EdmCmd_PreLabel, EdmCmd_PostLabel, EdmCmd_PreLabelAddItem, EdmCmd_PostLabelAddItem,
        EdmCmd_PreLabelDelete, EdmCmd_PostLabelDelete, EdmCmd_PreLabelModify, EdmCmd_PostLabelModify, EdmCmd_PreLock, EdmCmd_PostLock,
        EdmCmd_PreMove, EdmCmd_PostMove, EdmCmd_PreMoveFolder, EdmCmd_PostMoveFolder, EdmCmd_PreRename, EdmCmd_PostRename,
        EdmCmd_PreRenameFolder, EdmCmd_PostRenameFolder, EdmCmd_PreShare, EdmCmd_PostShare, EdmCmd_PreState, EdmCmd_PostState,
        EdmCmd_PreUndoLock, EdmCmd_PostUndoLock, EdmCmd_PreUnlock, EdmCmd_PostUnlock,
        EdmCmd_PostNotifyCheckIn, EdmCmd_PostNotifyCheckIn2, EdmCmd_PostNotifyCheckIn3, EdmCmd_PostNotifyCheckIn4, EdmCmd_PostNotifyCheckIn5,
        EdmCmd_TaskDetails, EdmCmd_TaskLaunch, EdmCmd_TaskLaunchButton, EdmCmd_TaskRun, EdmCmd_TaskSetup, EdmCmd_TaskSetupButton,
        EdmCmd_EndCheckOutIterative, EdmCmd_Esl_EndCreateNewFile, EdmCmd_Esl_FileSaveAs, EdmCmd_PreCreateMakoFile,
        EdmCmd_PreFilenameChanged, EdmCmd_PreFilenameChangedIterative, EdmCmd_PreGetDeleted, EdmCmd_PreGetFromArchive,
        EdmCmd_PreGetWhereUsed, EdmCmd_PreMakePdf, EdmCmd_PreMakePdfIterative, EdmCmd_PreMoveFilesBack, EdmCmd_PreMoveFilesBackIterative,
        EdmCmd_PreMoveFilesTo, EdmCmd_PreMoveFilesToIterative, EdmCmd_PreReadWrite, EdmCmd_PreUndoCheckOut, EdmCmd_PreUndoCheckOutIterative,
        EdmCmd_PreUpdatePcon, EdmCmd_PreUpdatePconIterative, EdmCmd_PreViewTransform, EdmCmd_PreWhoUsedIterative
    }

    /// <summary>Batch get: Egcf_Lock checks the files out after getting them.</summary>
    [Flags]
    public enum EdmGetCmdFlags
    {
        Egcf_Nothing = 0, Egcf_AsBuilt = 1, Egcf_Lock = 2, Egcf_SkipOpenFileChecks = 4, Egcf_IncludeAutoCacheFiles = 8,
        Egcf_RefreshFileListing = 16, Egcf_SkipUnlockedWritable = 32, Egcf_SkipReferences = 64
    }

    /// <summary>Batch check-in: UndoLockDefault undoes the check-out, KeepLockedDefault keeps the files checked out.</summary>
    [Flags]
    public enum EdmUnlockBuildTreeFlags
    {
        Eubtf_Nothing = 0, Eubtf_ShowCloseAfterCheckinOption = 1, Eubtf_UndoLockDefault = 2, Eubtf_MayUndoLock = 4,
        Eubtf_KeepLockedDefault = 8, Eubtf_MayKeepLocked = 16, Eubtf_RemoveLocalCopyDefault = 32, Eubtf_SkipReferences = 64
    }

    [Flags]
    public enum EdmAddFileDlgFlag { Eafd_Nothing = 0, Eafd_ShowCheckIn = 1, Eafd_ShowCard = 2, Eafd_NoRefs = 4 }
    [Flags]
    public enum EdmCardViewFlag { EdmCvf_Normal = 0, EdmCvf_ReadOnly = 1, EdmCvf_Simple = 2, EdmCvf_NoToolbar = 4 }
    public enum EdmCardViewUpdateType { EdmCvut_Nothing = 0, EdmCvut_FileChanged = 1, EdmCvut_ConfigurationChanged = 2, EdmCvut_VersionChanged = 4 }
    [Flags]
    public enum EdmBrowseFlag { EdmBws_Nothing = 0, EdmBws_ForOpen = 1, EdmBws_ForSave = 2, EdmBws_PermitMultipleSel = 4, EdmBws_PermitLocalFiles = 8 }
    [Flags]
    public enum EdmHistoryType { Edmhist_Nothing = 0, Edmhist_FileVersion = 1, Edmhist_FileState = 2, Edmhist_FileRevision = 4 }
    [Flags]
    public enum EdmGetFlag { EdmGet_Nothing = 0, EdmGet_MakeReadOnly = 1, EdmGet_Refs = 2, EdmGet_RefsOverwriteLocked = 4 }
    [Flags]
    public enum EdmCreateListExFlags { Ecle_Nothing = 0, Ecle_UseAllConfigurations = 1, Ecle_UseFileCfgName = 2 }

    [Flags]
    public enum EdmRightFlags
    {
        EdmRight_Read = 1, EdmRight_Lock = 2, EdmRight_Add = 4, EdmRight_Delete = 8, EdmRight_Rename = 16,
        EdmRight_Share = 32, EdmRight_ReadLatest = 64, EdmRight_ChangeCard = 128
    }

    public enum EdmCtrlType { EdmCtrl_Unknown = 0, EdmCtrl_Edit = 1, EdmCtrl_Combo = 2, EdmCtrl_CheckBox = 3, EdmCtrl_Date = 4 }
    public enum EdmVariableType { EdmVarType_None = 0, EdmVarType_Text = 1, EdmVarType_Int = 2, EdmVarType_Float = 3, EdmVarType_Date = 4, EdmVarType_Bool = 5 }
    public enum EdmBomColumnType { EdmBomCol_Variable = 0, EdmBomCol_Name = 1, EdmBomCol_Quantity = 2, EdmBomCol_Configuration = 3, EdmBomCol_Version = 4, EdmBomCol_State = 5 }

    public struct EdmSelItem { public int mlDocID; public int mlProjID; }
    public struct EdmSelItem2 { public int mlID; public int mlParentID; public EdmObjectType meType; public int mlVersion; }
    public struct EdmFileInfo { public string mbsPath; public int mhResult; public int mlFileID; public int mlFolderID; }
    public struct EdmListCol { public string mbsCaption; public int mlColumnID; }
    public struct EdmListState { public int mlStateID; public string mbsStateName; }
    public struct EdmListFile
    {
        public int mlFileID; public int mlFolderID; public string mbsFilename; public string mbsLockComputer; public string mbsLockPath;
        public string mbsLockUser; public string mbsRevisionName; public int mlLatestVersion; public int mlLocalVersion;
        public object moColumnData; public EdmListState moCurrentState; public int mlParam;
    }
    public struct EdmHistoryItem
    {
        public EdmHistoryType meType; public int mlObjectID; public int mlVersion; public string mbsObjectName;
        public string mbsUserName; public string mbsComment; public DateTime moDate; public string mbsData;
    }
    public struct EdmSelectionObject
    {
        public string mbsPath; public int mlID; public int mlProjectID; public int mlGetVersion; public int mlLatestVersion; public int mlLocalVersion;
    }
    public struct EdmViewInfo { public string mbsVaultName; public string mbsPath; }
    public struct EdmChangeStateTransitionInfo { public string moName; public string mbsToStateName; public int mlTransitionID; }
    public struct EdmCardViewParams
    {
        public int mlFileID; public int mlFolderID; public int mlCardID; public int mlX; public int mlY; public int mhParentWindow; public int mlEdmCardViewFlags;
    }
    public struct EdmBomInfo { public int mlBomID; public string mbsBomName; public int mlFileID; public int mlVersion; }
    public struct EdmBomColumn
    {
        public int mlColumnID; public int mlVariableID; public int mlVariableType; public int mlFlags; public EdmBomColumnType meType;
        public string mbsCaption; public int mlWidth;
    }
    public struct EdmAddInInfo
    {
        public string mbsAddInName; public string mbsCompany; public string mbsDescription; public int mlAddInVersion;
        public int mlRequiredVersionMajor; public int mlRequiredVersionMinor;
    }
    public struct EdmCmd
    {
        public EdmCmdType meCmdType; public int mlCmdID; public int mlParentWnd; public string mbsComment;
        public object mpoExtra; public IEdmVault5 mpoVault; public int mbCancel;
    }
    public struct EdmCmdData
    {
        public int mlObjectID1; public int mlObjectID2; public int mlObjectID3; public int mlObjectID4;
        public string mbsStrData1; public string mbsStrData2; public string mbsStrData3;
        public int mlLongData1; public int mlLongData2; public int mlLongData3; public object mpoExtra;
    }
    public struct EdmTaskMenuCmd { public string mbsMenuString; public int mlCmdID; public int mlEdmMenuFlags; public string mbsStatusBarHelp; }
    public struct EdmTaskSetupPage { public string mbsPageName; public int mlPageHwnd; public object mpoPageImpl; }
}
