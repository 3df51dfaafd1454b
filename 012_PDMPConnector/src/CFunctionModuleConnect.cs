using System;
using System.IO;
using EPDM.Interop.epdm;
using XPlmComDataTypes;

namespace PDMPConnector
{
    public partial class CFunctionModule
    {
        /// <summary>The vault that PDMP_CONNECT logged into (null before and after PDMP_DISCONNECT).</summary>
        internal IEdmVault5 Vault
        {
            get { return m_Vault; }
        }

        /// <summary>
        /// Log into a vault: the one named in the field VaultName, else the one holding the ModelFullName,
        /// else the first vault view of this computer. A vault that is logged in already is kept.
        /// </summary>
        /// <param name="pInput">VaultName or ModelFullName may be given, and ParentWindowHandle</param>
        /// <returns>fields Vault, VaultFullPath, User and UserFullName</returns>
        public IXPlmDocument PDMP_CONNECT(IXPlmDocument pInput)
        {
            IXPlmDocument pOutput = new CXPlmDocumentClass();
            try
            {
                Utilities.logStart(System.Reflection.MethodBase.GetCurrentMethod(), 7);
                IEdmVault5 vault = m_Vault ?? new EdmVault5Class();
                string sVaultName = null;
                if (pInput != null && pInput.ParameterList != null)
                {
                    sVaultName = pInput.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmVaultNameName);
                    string sModelFullname = pInput.ParameterList.FieldCollection.getItemByName2(CGlobals.XPlmModelFullNameName);
                    if (string.IsNullOrEmpty(sVaultName) && !string.IsNullOrEmpty(sModelFullname))
                    {
                        sVaultName = vault.GetVaultNameFromPath(sModelFullname);
                    }
                }
                if (string.IsNullOrEmpty(sVaultName) && vault.IsLoggedIn)
                {
                    sVaultName = vault.Name;
                }
                if (string.IsNullOrEmpty(sVaultName))
                {
                    EdmViewInfo[] views;
                    ((IEdmVault8)vault).GetVaultViews(out views, false);
                    if (views == null || views.Length == 0)
                    {
                        throw new Exception("no vault view exists on this computer");
                    }
                    sVaultName = views[0].mbsVaultName;
                }
                if (!vault.IsLoggedIn || !string.Equals(vault.Name, sVaultName, StringComparison.OrdinalIgnoreCase))
                {
                    vault.LoginAuto(sVaultName, m_Utilities.getParentWindowHandle(pInput));
                }
                Utilities.log(8, "logged into vault " + vault.Name);
                m_Vault = vault;
                m_Vaultname = vault.Name;
                m_User = ((IEdmUserMgr5)vault).GetLoggedInUser();

                pOutput.ParameterList.FieldCollection.AddField("Vault", m_Vaultname);
                pOutput.ParameterList.FieldCollection.AddField("VaultFullPath", vault.RootFolder.LocalPath);
                pOutput.ParameterList.FieldCollection.AddField("User", m_User == null ? "" : m_User.Name);
                pOutput.ParameterList.FieldCollection.AddField("UserFullName", m_User == null ? "" : m_User.Name);
                return pOutput;
            }
            finally { Utilities.logEnd(7); }
        }
    }
}
