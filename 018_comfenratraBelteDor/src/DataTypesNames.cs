/*
 * Bundles table, structure and field names as public string fields of one struct, so they can be
 * passed around together as a single value.
 */
namespace com.fenratra.BelteDor
{
    /// <summary>
    /// Every field is a string without an initializer, so a default or parameterless-constructed
    /// instance holds null in each field until it is assigned. Being a struct, it is copied on
    /// assignment and when passed by value, so setting a field on a copy leaves the original
    /// unchanged.
    /// </summary>
    public struct DataTypesNames
    {
        /// <summary>
        /// The three context-menu item table names differ only in their suffix, each being a
        /// separate field that must be set on its own.
        /// </summary>
        public string TableName_ContextMenuItems_TreeListView;
        public string TableName_ContextMenuItems_WorkspaceCTRL;
        public string TableName_ContextMenuItems_WorkspaceDirectoriesCTRL;
        //StructureNames
        public string StructureName_MetaData;
        public string StructureName_Collaboration;
        public string StructureName_Options;
        //For Additional CheckIn InfoViewer
        public string StructureName_CheckInstructions;
        //For FilterType Images
        public string StructureName_FileExtensionImages;
        public string StructureName_GlobalHideFilters;
        public string StructureName_RETURN;
        public string StructureName_FileExtension;
        //Metadata
        public string FieldName_CLB_ModelStamp;
        public string FieldName_CLB_TimeStamp;
        public string FieldName_FILE_ModelStamp;
        public string FieldName_PLM_TimeStamp;
        public string FieldName_LockedBy;
        public string FieldName_UserName;
        public string FieldName_UnlockOnSave;
        public string FieldName_IsCurrentCheckAttribute;
        public string FieldName_GetAccessCheckAttribute;
        public string FieldName_ModelAccess;
        public string FieldName_ModelModified;
        public string FieldName_ModelModifiedWorkspace;
        public string FieldName_SetWorkspaceModifiedOnRefresh;
        public string FieldName_PreviewBitmap;
        public string FieldName_ModelFullName;
        public string FieldName_ModelName;
        public string FieldName_DialogRowData;
        public string FieldName_TwinCollection;
        public string FieldName_ModifyFather;
        public string FieldName_ComponentName;
        public string FieldName_ShowInWorkspace;
        public string FieldName_HasCollaborationOverrideFlag;
        //For ContextMenu -> Callback
        public string FieldName_ColumnsRowID;
        public string FieldName_CallbackParameter;
        public string FieldName_FileExtension;
        //For WorkSpaceCTRL
        public string FieldName_WorkSpaceItem;
        //For ProgressBar
        public string FieldName_ProgressBar;
        //For Cad Identifyer
        public string FieldName_CadIdentifier;
        //For PropertyGrid width and Position
        public string FieldName_PropertyGridWidth;
        public string FieldName_PropertyGridPosition;
        //For Editable Attributes
        public string FieldName_NoEdit;
        /// <summary>
        /// Although it is a structure name, StructureName_NoEdit sits next to FieldName_NoEdit
        /// under the editable-attributes heading.
        /// </summary>
        public string StructureName_NoEdit;
    }
}
