/*
 * Holds the field names the PDM function module reads from and writes to its documents, and one
 * shared instance that reads the suite's XML configuration and sets up the connector's log. The
 * instance is built on the first read of Instance. CPDMPStructure takes its error messages, such
 * as PDMP0055, from its XPlmUtility.
 */
using WelriVik;
using XPlmComConnector;
using XPlmComDataTypes;

namespace PDMPConnector
{
    /// <summary>
    /// The names that the PDM function module reads and writes in the documents it is given, and the
    /// shared utilities (configuration, messages) and log of the connector.
    /// </summary>
    public sealed class CGlobals
    {
        /// <summary>
        /// CPDMPConnector reads this field to choose the PDMP_* method to run; the match on the
        /// method name ignores case, so pdmp_connect selects PDMP_CONNECT.
        /// </summary>
        public const string XPlmFunctionName = "Function";
        /// <summary>
        /// ModelFullName, FileID and FolderID together let CPDMPStructure resolve a child document
        /// to its vault file and folder; ModelFullName, lower-cased, is also the key of the files
        /// found while updating trees.
        /// </summary>
        public const string XPlmModelFullNameName = "ModelFullName";
        public const string XPlmFileIDName = "FileID";
        public const string XPlmFolderIDName = "FolderID";
        public const string XPlmConfigurationName = "Configuration";
        public const string XPlmSheetNameName = "SheetName";
        public const string XPlmVersionName = "Version";
        public const string XPlmTargetPathName = "TargetPath";
        public const string XPlmNewName = "NewName";
        public const string XPlmResultName = "Result";
        public const string XPlmResultIDName = "ResultID";
        public const string XPlmSourceFullNameName = "SourceFullName";
        /// <summary>
        /// PDMP_CONNECT logs into the vault named here first, before falling back to the vault of
        /// ModelFullName or the first vault view.
        /// </summary>
        public const string XPlmVaultNameName = "VaultName";
        public const string XPlmVariableSetName = "VariableSet";
        public const string XPlmDictionaryEntriesName = "DictionaryEntries";
        public const string XPlmDictionaryNameName = "DictionaryName";
        public const string XPlmDictionaryActionName = "DictionaryAction";
        public const string XPlmDictionaryKeyTypeName = "DictionaryKeyType";
        public const string XPlmPdmpConnectorLogTagName = "PDMPConnector";
        public const string XPlmProgressbarTitleName = "ProgressbarTitle";
        public const string XPlmShowDlgName = "ShowDlg";
        public const string XPlmParentWindowHandleName = "ParentWindowHandle";
        public const string XPlmMetaDataDefinitionStructureName = "MetaDataDefinition";
        public const string XPlmTwinCollectionFieldName = "TwinCollection";
        public const string XPlmCommentName = "Comment";
        /// <summary>
        /// CPDMPStructure reads this for each child when it lists custom references; an empty or
        /// missing value counts as 1.
        /// </summary>
        public const string XPlmQuantityName = "Quantity";
        public const string XPlmDefaultFolderName = "DefaultFolder";
        public const string XPlmDefaultExtensionName = "DefaultExtension";
        public const string XPlmDefaultFileNameName = "DefaultFileName";
        public const string XPlmFilterName = "Filter";
        public const string XPlmTokensName = "Tokens";
        public const string XPlmSearchParameterName = "SearchParameter";
        public const string XPlmLayoutName = "LayoutName";
        public const string XPlmSerialNumberNameName = "SerialNumberName";
        public const string XPlmSerialNumberName = "SerialNumber";
        public const string XPlmModelFileNameName = "ModelFileName";
        public const string XPlmTargetExtensionName = "TargetExtension";
        public const string XPlmTargetFullPathName = "TargetFullPath";
        public const string XPlmRightStructureName = "Rights";
        public const string XPlmAttributeTablePrefixName = "Attributes_";
        public const string XPlmEDMRefItems = "EDMRefItems";
        /// <summary>
        /// Passed to GetCard in place of a file extension when CFileCardDlg shows the card of a
        /// folder.
        /// </summary>
        public const string XPlmFolderExtension = "";
        public const string XPlmGetDetailsFromDialog = "GetDetailsFromDialog";
        public const string XPlmDeleteVirtualDocsFlagName = "DeleteVirtualDocsFlag";
        public const string XPlmColumnDefintionName = "ColumnDefinition";
        public const string XPlmBOMNameName = "BOMName";
        public const string XPlmBOMTableTypeName = "BOMTableType";

        /// <summary>
        /// Null until the first read of Instance, which builds the object; every later read returns
        /// that same object.
        /// </summary>
        private static CGlobals s_Instance;

        public static CGlobals Instance
        {
            get
            {
                if (s_Instance == null)
                {
                    s_Instance = new CGlobals();
                }
                return s_Instance;
            }
        }

        /// <summary>Configuration (plm.xml) and messages (messages.xml) of the suite's root folder.</summary>
        public IXPlmUtilities XPlmUtility { get; }

        /// <summary>The log: it joins the process's shared log when the caller has set one up, else it stays disabled.</summary>
        public LogManager ComLog { get; }

        /// <summary>
        /// Private, so Instance is the only way to obtain the object.
        /// </summary>
        private CGlobals()
        {
            XPlmUtility = new CXPlmUtilitiesClass();
            // The configuration and message files are read here, before any caller can ask
            // XPlmUtility for a message.
            XPlmUtility.ReadXmlConfigurationFiles();
            ComLog = new LogManager();
            // The connector's log tag is passed as both arguments of RegisterName, before Create2
            // builds the log.
            ComLog.RegisterName(XPlmPdmpConnectorLogTagName, XPlmPdmpConnectorLogTagName);
            // Create2 gets a field collection holding only UseSingletonLog, set to true.
            IFieldCollection logDefinition = new CFieldCollectionClass();
            logDefinition.AddField("UseSingletonLog", "true");
            ComLog.Create2(logDefinition);
        }
    }
}
