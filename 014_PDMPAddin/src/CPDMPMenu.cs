/*
 * Holds one menu or task entry read from an add-in XML file. It has one field per recognised
 * attribute, plus the element tag as MenuType and the file's ScriptEngine ProgId. The parsers set
 * the values one by one. Unset integers stay 0 and unset strings stay null, so a missing cmdID
 * cannot be told apart from cmdID 0.
 */
using EPDM.Interop.epdm;
using XPlmComDataTypes;
using XPlmComConnector;
using System.Runtime.ExceptionServices;
using System.Windows.Forms;
using WelriVik;

namespace PDMPAddin
{
    public class CPDMPMenu
    {
        private string m_menuType;
        private string m_callback;
        private int m_cmdID;
        private string m_menuString;
        private int m_pdmpMenuFlags;
        private string m_statusBarHelp;
        private string m_toolbarToolTip;
        private int m_toolbarButtonIndex;
        private int m_toolbarImageID;
        private string m_user;
        private string m_scriptEngine;

        /// <summary>
        /// Tag name of the XML element. It stays null when the element had no attributes, since the
        /// parsers set it only inside the attribute loop.
        /// </summary>
        public string MenuType
        {
            get { return m_menuType; }
            set { m_menuType = value; }
        }

        public string Callback
        {
            get { return m_callback; }
            set { m_callback = value; }
        }

        public int CmdID
        {
            get { return m_cmdID; }
            set { m_cmdID = value; }
        }

        public string MenuString
        {
            get { return m_menuString; }
            set { m_menuString = value; }
        }

        public int PDMPMenuFlags
        {
            get { return m_pdmpMenuFlags; }
            set { m_pdmpMenuFlags = value; }
        }

        public string StatusBarHelp
        {
            get { return m_statusBarHelp; }
            set { m_statusBarHelp = value; }
        }

        public string ToolbarToolTip
        {
            get { return m_toolbarToolTip; }
            set { m_toolbarToolTip = value; }
        }

        public int ToolbarButtonIndex
        {
            get { return m_toolbarButtonIndex; }
            set { m_toolbarButtonIndex = value; }
        }

        public int ToolbarImageID
        {
            get { return m_toolbarImageID; }
            set { m_toolbarImageID = value; }
        }

        public string User
        {
            get { return m_user; }
            set { m_user = value; }
        }

        /// <summary>
        /// ProgId from the file's ScriptEngine element, or null when that file has none.
        /// </summary>
        public string ScriptEngine
        {
            get { return m_scriptEngine; }
            set { m_scriptEngine = value; }
        }
    }
}
