/*
 * Wraps one LogManager behind a fixed tag, so the add-in can write nested enter and leave records,
 * info lines, parameter lists and errors. The constructor loads the XML configuration and checks
 * whether the manager is already enabled. If it is not, and EnablePDMPLogging is true, it sets up
 * a log from the PDMPLogFile, PDMPLogLevel, PDMPLogIncludeDate and PDMPLogType properties. Every
 * write method checks Enabled first and does nothing when it is false.
 */
using System;
using System.CodeDom;
using System.Reflection;
using XPlmComConnector;
using XPlmComDataTypes;
using WelriVik;

namespace PDMPAddin

{
    public class CPDMPLogging
    {

        private LogManager m_comLog = null;

        //Here we define logging blocks for XPlmPdmpAddin
        //An object variable instead of a const, so that calling levels can access it.
        private String XPlmPdmpAddinLogTagName = "SOLIDWORKSPDMAddin";


        /// <summary>
        /// The configuration files are read before any property is queried. An already enabled
        /// LogManager is kept as it is, so the logging properties are not read and no new log is
        /// created.
        /// </summary>
        public CPDMPLogging()
        {
            CXPlmUtilities oXPlmUtilities = new CXPlmUtilitiesClass();
            oXPlmUtilities.ReadXmlConfigurationFiles();

            m_comLog = new LogManager();
            if (m_comLog.Enabled) //If a log has been established before, we refrain from re-setup a new log.
            {
                return;
            }

            // Convert turns a null flag into false and a null level into 0. A non-numeric
            // PDMPLogLevel throws FormatException even when logging is disabled.
            Boolean bEnablePDMPLogging = Convert.ToBoolean(oXPlmUtilities.GetProperty("EnablePDMPLogging"));
            string sPDMPLogFile = oXPlmUtilities.GetProperty("PDMPLogFile");
            int iPDMPLogLevel = Convert.ToInt32(oXPlmUtilities.GetProperty("PDMPLogLevel"));
            string sPDMPLogIncludeDate = oXPlmUtilities.GetProperty("PDMPLogIncludeDate");
            string sPDMPLogType = oXPlmUtilities.GetProperty("PDMPLogType");

            if (bEnablePDMPLogging)
            {
                // With logging enabled but no file name, the constructor returns without creating
                // a log.
                if (string.IsNullOrEmpty(sPDMPLogFile))
                {
                    return;
                }
                if (string.IsNullOrEmpty(sPDMPLogType))
                {
                    sPDMPLogType = "SharedXMLAppendLog";// default 
                }

                IFieldCollection fieldCol = new CFieldCollectionClass();
                fieldCol.AddField("File", sPDMPLogFile);
                fieldCol.AddField("Type", sPDMPLogType);
                fieldCol.AddField("LogLevel", iPDMPLogLevel);
                fieldCol.AddField("IncludeDate", sPDMPLogIncludeDate);
                fieldCol.AddField("Title", System.Reflection.Assembly.GetExecutingAssembly().FullName);
                fieldCol.AddField("UseSingletonLog", "true");
                m_comLog.RegisterName(XPlmPdmpAddinLogTagName, XPlmPdmpAddinLogTagName);
                m_comLog.Create2(fieldCol);
            }
        }

        /// <summary>
        /// Opens a nested block named after the method. Each call needs a matching logEnd, which
        /// the utility methods guarantee by calling logEnd in finally.
        /// </summary>
        public void logStart(MethodBase aMethodBase, int currentLogLevel)
        {
            if (m_comLog.Enabled)
            {
                m_comLog.Enter(XPlmPdmpAddinLogTagName, currentLogLevel, aMethodBase.Name);
            }
        }

        public void logEnd(int currentLogLevel)
        {
            if (m_comLog.Enabled)
            {
                m_comLog.Leave(XPlmPdmpAddinLogTagName, currentLogLevel);
            }
        }

        public void log(int currentLogLevel, string LogMessage)
        {
            if (m_comLog.Enabled)
            {
                m_comLog.WriteInfo(XPlmPdmpAddinLogTagName, currentLogLevel, LogMessage);
            }
        }

        public void log(int currentLogLevel, IXPlmDocument XPlmDoc)
        {
            if (m_comLog.Enabled)
            {
                m_comLog.WriteParameterList(XPlmPdmpAddinLogTagName, currentLogLevel, XPlmDoc.ParameterList, true);
            }
        }

        public void log(int currentLogLevel, IParameterList XPlmParam)
        {
            if (m_comLog.Enabled)
            {
                m_comLog.WriteParameterList(XPlmPdmpAddinLogTagName, currentLogLevel, XPlmParam, true);
            }
        }

        public void log(int currentLogLevel, Exception ex)
        {
            if (m_comLog.Enabled)
            {
                m_comLog.WriteError(XPlmPdmpAddinLogTagName, currentLogLevel, ex.ToString());
            }
        }
    }
}
