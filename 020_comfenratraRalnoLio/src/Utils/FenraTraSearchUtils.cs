/*
 * Declares ContainerKey, eight members valued 0 to 7, and DataTypeNames, a struct holding three
 * assembly-internal string constants and six public string fields.
 */
using System.Windows;
using com.fenratra.RalnoLio.Models;
using com.fenratra.RalnoLio.ViewModels;

namespace com.fenratra.RalnoLio.Utils
{
    public enum ContainerKey
    {
        Core,
        UserProfile,
        Config,
        Output,
        PLMConnector,
        SearchConnector,
        ViewModelProvider,
        PopupController
    };

    public struct DataTypeNames
    {
        /// <summary>
        /// Constants belong to the type, so each copy reads them unchanged.
        /// </summary>
        internal const string DialogTabs = "DialogTabs";
        internal const string PredefinedSearches = "Searches";
        internal const string Options = "Options";

        /// <summary>
        /// These fields are null in a default instance until assigned.
        /// </summary>
        public string StructureName_MetaData;
        public string StructureName_Collaboration;
        public string StructureName_InvokeEvents;
        public string FieldName_PLM_FileName;
        public string FieldName_PLM_ModelFullName;

        public string FieldName_Selected;
    }
}
