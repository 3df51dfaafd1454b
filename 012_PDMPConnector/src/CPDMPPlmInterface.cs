using XPlmComConnector;
using XPlmComDataTypes;

namespace PDMPConnector
{
    /// <summary>The PDM vault as the suite's dialogs reach a PLM system: each method runs the matching PDMP_* job.</summary>
    public class CPDMPPlmInterface : IXPlmGenericPlmInterface
    {
        private readonly CFunctionModule m_FunctionModule;

        public CPDMPPlmInterface(CFunctionModule functionModule)
        {
            m_FunctionModule = functionModule;
        }

        /// <summary>Field IsConnected: whether a vault is logged in.</summary>
        public IXPlmDocument IsConnected(IXPlmDocument pInput)
        {
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            pOutput.ParameterList.FieldCollection.AddField("IsConnected", m_FunctionModule.Vault != null && m_FunctionModule.Vault.IsLoggedIn ? "true" : "false");
            return pOutput;
        }

        public IXPlmDocument Connect(IXPlmDocument pInput) => m_FunctionModule.PDMP_CONNECT(pInput);
        public IXPlmDocument Disconnect(IXPlmDocument pInput) => m_FunctionModule.PDMP_DISCONNECT(pInput);
        public IXPlmDocument DisplayObject(IXPlmDocument pInput) => m_FunctionModule.PDMP_SHOW_CARD(pInput);
        public IXPlmDocument CheckIn(IXPlmDocument pInput) => m_FunctionModule.PDMP_CHECKIN_FILES(pInput);
        public IXPlmDocument CheckOut(IXPlmDocument pInput) => m_FunctionModule.PDMP_CHECKOUT_FILES(pInput);
        /// <summary>A copy of a version of a file (fields Version, TargetPath, NewName of each child).</summary>
        public IXPlmDocument CopyObject(IXPlmDocument pInput) => m_FunctionModule.PDMP_GET_VERSION(pInput);
        public IXPlmDocument CreateObject(IXPlmDocument pInput) => m_FunctionModule.PDMP_ADD_FILE2(pInput);
        public IXPlmDocument GetMetaData(IXPlmDocument pInput) => m_FunctionModule.PDMP_GET_METADATA(pInput);
        /// <summary>A workflow transition of the files.</summary>
        public IXPlmDocument ReviseObject(IXPlmDocument pInput) => m_FunctionModule.PDMP_CHANGE_STATES(pInput);
        public IXPlmDocument LockObject(IXPlmDocument pInput) => m_FunctionModule.PDMP_CHECKOUT_FILES(pInput);
        /// <summary>Check-in, or undo of the check-out when the flags of the input say so.</summary>
        public IXPlmDocument UnlockObject(IXPlmDocument pInput) => m_FunctionModule.PDMP_CHECKIN_FILES(pInput);

        /// <summary>Field User: the logged-in user's name.</summary>
        public IXPlmDocument GetUser()
        {
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            pOutput.ParameterList.FieldCollection.AddField("User", m_FunctionModule.User == null ? "" : m_FunctionModule.User.Name);
            return pOutput;
        }
    }
}
