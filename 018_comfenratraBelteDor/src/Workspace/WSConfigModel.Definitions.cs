using XPlmComConnector;
using XPlmComDataTypes;

namespace com.fenratra.BelteDor.Workspace
{
    // Reading XPlmWorkspaceConfiguration.xml (transaction Settings under <root>/xml, written by SaveWorkspaceDefinition).
    public partial class WSConfigModel
    {
        /// <summary>The parameter list of transaction Settings, read anew from the file; null when it is missing.</summary>
        public static IParameterList LoadWorkspaceDefinition()
        {
            IXPlmUtilities util = new CXPlmUtilitiesClass();
            util.ReadXmlConfigurationFiles();
            return util.GetXmlParameterList(WorkspaceConfiguartionXML, WorkspacesTransaction, null);
        }

        /// <summary>Table Workspaces (one row per workspace); logMissing writes an error when there is none.</summary>
        public static ITable GetWorkspacesDefinition(bool logMissing)
        {
            ITable workspaces = LoadWorkspaceDefinition()?.getTable(WorkspacesTable);
            if (workspaces == null && logMissing)
                WorkspaceUC.DCore?.Log?.WriteError("Table " + WorkspacesTable + " not found in " + WorkspaceConfiguartionXML + ", transaction " + WorkspacesTransaction + ".");
            return workspaces;
        }

        /// <summary>Table CAXTypes (one row per CAX type, its name in the row's attribute Name).</summary>
        public static ITable GetCAXTypeDefinition()
        {
            return LoadWorkspaceDefinition()?.getTable(CAXTypesTable);
        }
    }
}
