using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using System.Windows.Interop;
using System.Security.Cryptography.X509Certificates;
using System.Net.Security;

using System.Net;
using System.Web;

using com.fenratra.BelteDor.UserControls;

using XPlmComDataTypes;
using XPlmComConnector;
using WelriVik;
using XPlmComService;

namespace VallaRo
{
    class LicenseSession
    {
        Stopwatch m_watch = new Stopwatch();
        string m_ident;

        public void Check(string key)
        {
            if (m_watch.IsRunning == false)
            {
                ILicenceServer licenceServer = new CLicenceServerClass();
                licenceServer.CheckAndRefreshLicence(key, ref m_ident);

                m_watch.Start();
            }
            else if (m_watch.Elapsed.TotalSeconds >= 10 * 60)
            {
                ILicenceServer licenceServer = new CLicenceServerClass();
                licenceServer.CheckAndRefreshLicence(key, ref m_ident);

                m_watch.Restart();
            }
        }
    }

    public class FenraTraConnector
    {
        #region Win32 API

        /// <summary>
        /// Retrieves the handle to the foreground window
        /// </summary>
        /// <returns></returns>
        [DllImport("user32.dll", EntryPoint = "GetForegroundWindow")]
        public static extern IntPtr GetForegroundWindow();

        [DllImport("User32.dll", SetLastError = true)]
        static private extern uint GetWindowThreadProcessId(IntPtr hWnd, out uint processId);

        /// <summary>
        /// Brings the window into foreground
        /// </summary>
        /// <param name="hWnd"></param>
        /// <returns></returns>
        [DllImport("user32.dll", EntryPoint = "BringWindowToTop")]
        public static extern bool BringWindowToTop(IntPtr hWnd);

        #endregion

        #region Properties

        internal LicenseSession LicenseSession { get; set; } = new LicenseSession();

        FenraTraLoginWindow LoginWND { get; set; }

        IXPlmDocument ConnectResult { get; set; }

        protected string LicenseKey { get; set; } = string.Empty;

        bool isLogging = false;
        /// <summary>
        /// Determines whether logging is active
        /// </summary>
        protected bool IsLogging
        {
            get { return isLogging; }
            set
            {
                isLogging = value;
                if (value)
                    Log = new LogWrapper() { Tag = "BREST" };
                else
                    Log = null;

                Log?.LogManager.RunAsSlave();
                Log?.WriteInfo("Initialized");

                CreateWebUtilities();
            }
        }

        /// <summary>
        /// The connected WelriVik instance
        /// </summary>
        protected LogWrapper Log { get; set; }

        protected string LoggingTag
        {
            set
            {
                if (Log != null)
                    Log.Tag = value;
            }
        }

        private bool LogCreatedByMyself = false;
        /// <summary>
        /// Determines whether server certificates are validated; false ignores SSL certification errors
        /// </summary>
        protected bool IsSSLValidation { get; set; } = true;

        /// <summary>
        /// Information about a considered webrequest
        /// </summary>
        protected internal FenraTraWebRequest FenraTraWebRequest { get; set; }

        /// <summary>
        /// Instance of a FenraTraConnector utility class
        /// </summary>
        protected internal IXPlmUtilities FenraTraUtils { get; set; }

        /// <summary>
        /// Instance of a FenraTraWebUtilities utility class
        /// </summary>
        protected internal FenraTraWebUtilities FenraTraWebUtils { get; set; }

        #endregion

        #region Events

        /// <summary>
        /// Raised from a function to update a progress bar attached to the global singleton Auto-Logger
        /// </summary>
        public event EventHandler<int> ProgressBarNotify;

        #endregion

        /// <summary>
        /// Create a instance of FenraTraWebConnector.
        /// This base class must be instanced from any derived connector class.
        /// The basic initialization (create FenraTraComConnector object and initialize logging) is made by the constructor of this base class.
        /// </summary>
        public FenraTraConnector()
        {
            FenraTraUtils = new CXPlmUtilitiesClass();
            FenraTraUtils.ReadXmlConfigurationFiles();

            Log = new LogWrapper() { Tag = "BREST" };
            Log.LogManager.RunAsSlave();
            Log?.WriteInfo("Initialized and Attached");

            CreateWebUtilities();
        }

        /// <summary>
        /// Dispose function called by GC to release ressources
        /// </summary>
        ~FenraTraConnector()
        {
            if (LogCreatedByMyself)
                Log?.Close();
        }

        /// <summary>
        /// Run the WebRequest attached in pInput parameter.
        /// The code to create the WebRequest definition must be implemented in the derived connector class.
        /// </summary>
        /// <param name="pInput">IXPlmDocument input data according to the specified format</param>
        /// <returns>IXPlmDocument input data according to the specified format</returns>
        public IXPlmDocument Invoke(IXPlmDocument pInput)
        {
            var functionName = string.Empty;
            if (!string.IsNullOrEmpty(LicenseKey))
                LicenseSession.Check(LicenseKey);

            try
            {
                if (pInput == null)
                    throw new FenraTraException($"Invoke - Input not set. Invoke canceled.") { ExceptionLevel = 10 };

                var pFenraTraHeader = pInput.ParameterList.getStructure("FenraTraHeader");
                if (pFenraTraHeader == null)
                    throw new FenraTraException($"Invoke - FenraTraHeader not set. Invoke canceled.") { ExceptionLevel = 10 };

                functionName = pFenraTraHeader.FieldCollection.getItemByName2("functionmodule");
                if (string.IsNullOrWhiteSpace(functionName))
                    throw new FenraTraException($"Invoke - functionmodule not set. Invoke canceled.") { ExceptionLevel = 10 };

                if (pFenraTraHeader.FieldCollection.getItemByName2("IsWebRequest").ToLower() != "false")
                    FenraTraWebRequest = GetFenraTraWebRequest(pInput);

                Log?.WriteInfo($"FunctionCall:{functionName} @ {Assembly.GetExecutingAssembly().Location}");
                Log?.WriteDebug("", pInput);

                if (FenraTraWebRequest != null)
                {
                    FenraTraWebRequest.IsSSLValidation = IsSSLValidation;
                    FenraTraWebRequest.Log = Log;
                }

                var method = GetType().GetMethod(functionName, BindingFlags.NonPublic | BindingFlags.Instance);
                if (method == null)
                    throw new FenraTraException($"Invoke - FunctionModule {functionName} not found. Invoke canceled.") { ExceptionLevel = 10 };

                return (IXPlmDocument)method.Invoke(this, new object[] { pInput });
            }
            catch (Exception e)
            {
                Log?.WriteError($"FunctionCall: {functionName} - {e.ToString()}");

                if (e.InnerException != null)
                    throw new Exception($"Error FunctionCall:{functionName} - {e.InnerException.Message}");
                else
                    throw new Exception($"Error FunctionCall:{functionName} - {e.ToString()}");
            }
        }

        /// <summary>
        /// Parse the input parameter and get specific information about the webrequest definition and values of substitution variables.
        /// This method is a template and if it is not suitable for a derived connector, the function can be overridden and customized.
        /// </summary>
        /// <param name="pInput">IXPlmDocument input data according to the specified format</param>
        /// <returns>Information about a webrequest defined in input parameter</returns>
        public FenraTraWebRequest GetFenraTraWebRequest(IXPlmDocument pInput)
        {
            return FenraTraWebUtils.GetFenraTraWebRequest(pInput);
        }

        /// <summary>
        /// Return the login data searched in the solution specific login parameter xml file.
        /// </summary>
        /// <param name="pInput">IXPlmDocument input data according to the specified format</param>
        /// <returns>Login data according to the specified format - In case of an error a structure and the document itself is returned.</returns>
        protected IXPlmDocument GetLoginParameter(IXPlmDocument pInput)
        {
            string logonParameterXmlFile = pInput.ParameterList.getStructure("FenraTraHeader").FieldCollection.getItemByName2("LogonParameterXML").ToUpper();

            if (!File.Exists(FenraTraUtils.GetRootDir() + @"\xml\" + logonParameterXmlFile))
                throw new FenraTraException($"GetLoginParameter - Unable to find '{logonParameterXmlFile}'. Invoke canceled.") { ExceptionLevel = 10 };

            string logonParameterLocationUri = Path.Combine(FenraTraUtils.GetRootDir(), "xml", logonParameterXmlFile);
            string computerUserName = Environment.UserName;
            string computerName = Environment.MachineName;

            var lpXml = FenraTraUtils.DOMParse(logonParameterLocationUri);
            if (lpXml == null)
                throw new FenraTraException($"GetLoginParameter - Unable to parse LogonParameter.xml. Invoke canceled.") { ExceptionLevel = 10 };

            string xPath = $"LogonParameter/logon[COMPUTERNAME={XPathLiteral(computerName)}][COMPUTERUSER={XPathLiteral(computerUserName)}]";
            IFieldCollectionTable fCol = FenraTraUtils.DOMNodeGetChilds_(lpXml, xPath);
            if (fCol == null)
            {
                xPath = $"LogonParameter/logon[COMPUTERNAME='default'][COMPUTERUSER='default']";
                fCol = FenraTraUtils.DOMNodeGetChilds_(lpXml, xPath);
            }

            if (fCol == null)
                throw new FenraTraException($"GetLoginParameter - No personalized or single default configuration set. Invoke canceled.") { ExceptionLevel = 10 };

            ITable table = new CTableClass() { Name = "LoginParameter", FieldCollectionTable = fCol };

            IXPlmDocument result = new CXPlmDocumentClass()
            {
                ParameterList = new CParameterListClass()
            };

            result.ParameterList.TableCollection.Add(table);

            return result;
        }

        /// <summary>
        /// Builds an XPath string literal for the given value, also when it contains quotes.
        /// </summary>
        private static string XPathLiteral(string value)
        {
            if (value == null)
                value = string.Empty;
            if (!value.Contains("'"))
                return "'" + value + "'";
            if (!value.Contains("\""))
                return "\"" + value + "\"";
            return "concat('" + value.Replace("'", "',\"'\",'") + "')";
        }

        /// <summary>
        /// Opens the login window in a separated using the definitions from transaction 'Login'.
        /// If the user is successfully logged in, the result is stored internally in the singleton FenraTraComConnector object.
        /// </summary>
        /// <param name="pInput">IXPlmDocument input data according to the specified format</param>
        /// <returns>IXPlmDocument input data according to the specified format</returns>
        protected IXPlmDocument ConnectDialog(IXPlmDocument pInput)
        {
            IntPtr handle = GetForegroundWindow();
            LoginWND = new FenraTraLoginWindow();
            LoginWND.Try2ConnectNotify += ConnectDialog_Try2ConnectNotify;
            LoginWND.Initialize(pInput);

            var foregroundProcessId = (uint)0;
            GetWindowThreadProcessId(handle, out foregroundProcessId);
            var foregroundProcess = Process.GetProcessById((int)foregroundProcessId);

            var helper = new WindowInteropHelper(LoginWND.WND);
            helper.EnsureHandle();

            var loginProcessId = (uint)0;
            GetWindowThreadProcessId(helper.Handle, out loginProcessId);
            var loginProcess = Process.GetProcessById((int)loginProcessId);

            helper.Owner = handle;
            LoginWND.WND.ShowDialog();

            if (handle != IntPtr.Zero)
                BringWindowToTop(handle);

            if (Convert.ToBoolean(LoginWND.WND.DialogResult))
                return ConnectResult;
            else
                return null;
        }

        /// <summary>
        /// Establish a connect with username and password as authentication info using basic auth.
        /// The base method raises an exception and must be implemented in the derived Connector class. 
        /// </summary>
        /// <param name="pInput">IXPlmDocument input data according to the specified format</param>
        /// <returns>IXPlmDocument input data according to the specified format</returns>
        protected virtual IXPlmDocument ConnectBasicAuth(IXPlmDocument pInput)
        {
            throw new FenraTraException($"ConnectBasicAuth - Implement Method in derived Connector Class!") { ExceptionLevel = 10 };
        }

        /// <summary>
        /// Establish a connect with a token (string) or API-Key (string).
        /// The base method raises an exception and must be implemented in the derived Connector class. 
        /// </summary>
        /// <param name="pInput">IXPlmDocument input data according to the specified format</param>
        /// <returns>IXPlmDocument input data according to the specified format</returns>
        protected virtual IXPlmDocument ConnectToken(IXPlmDocument pInput)
        {
            throw new FenraTraException($"ConnectToken - Implement Method in derived Connector Class!") { ExceptionLevel = 10 };
        }

        /// <summary>
        /// Establish a connect with a cookie (string).
        /// The base method raises an exception and must be implemented in the derived Connector class. 
        /// </summary>
        /// <param name="pInput">IXPlmDocument input data according to the specified format</param>
        /// <returns>IXPlmDocument input data according to the specified format</returns>
        protected virtual IXPlmDocument ConnectCookie(IXPlmDocument pInput)
        {
            throw new FenraTraException($"ConnectCookie - Implement Method in derived Connector Class!") { ExceptionLevel = 10 };
        }

        /// <summary>
        /// Establish a connect with username and password as authentication info using basic auth and returns a token (string).
        /// The base method raises an exception and must be implemented in the derived Connector class. 
        /// </summary>
        /// <param name="pInput">IXPlmDocument input data according to the specified format</param>
        /// <returns>IXPlmDocument input data according to the specified format</returns>
        protected virtual IXPlmDocument ConnectBasicAuthToken(IXPlmDocument pInput)
        {
            throw new FenraTraException($"ConnectBasicAuthToken - Implement Method in derived Connector Class!") { ExceptionLevel = 10 };
        }

        /// <summary>
        /// Terminate the connect with backend system if the backend supports this based upon session identitifier (like a token).
        /// The base method raises an exception and must be implemented in the derived Connector class. 
        /// </summary>
        /// <param name="pInput">IXPlmDocument input data according to the specified format</param>
        /// <returns>IXPlmDocument input data according to the specified format</returns>
        protected virtual IXPlmDocument Disconnect(IXPlmDocument pInput)
        {
            throw new FenraTraException($"Disconnect - Implement Method in derived Connector Class!") { ExceptionLevel = 10 };
        }

        /// <summary>
        /// Generic handling of request payload.
        /// The only prerequisite is a WebRequest definition prepared in the singleton FenraTraWebConnector object.
        /// </summary>
        /// <param name="pInput">IXPlmDocument input data according to the specified format</param>
        /// <returns>IXPlmDocument input data according to the specified format</returns>
        protected virtual IXPlmDocument GenericInvocation(IXPlmDocument pInput)
        {
            Log?.WriteInfo(nameof(GenericInvocation));

            if (pInput.Children == null)
                throw new FenraTraException($"GenericInvocation: No children attached.") { ExceptionLevel = 10 };

            if (pInput.Children.Count == 0)
                return pInput;

            if (FenraTraWebRequest.IsBulkSupport)
            {
                var bulkPackages = new List<IXPlmDocument>();
                if (FenraTraWebRequest.BulkPackageSize == 0)
                    FenraTraWebRequest.BulkPackageSize = pInput.Children.Count;

                var bCount = 0;
                bulkPackages.Add(new CXPlmDocumentClass() { Children = new CXPlmDocumentCollectionClass() });
                foreach (var child in pInput.Children)
                {
                    if (bCount == FenraTraWebRequest.BulkPackageSize)
                    {
                        bulkPackages.Add(new CXPlmDocumentClass() { Children = new CXPlmDocumentCollectionClass() });
                        bCount = 0;
                    }

                    bCount++;
                    bulkPackages[bulkPackages.Count - 1].Children.Add(child);
                }
                FenraTraWebRequest.URL = FenraTraWebUtils.GetCombinedRequestURL(FenraTraWebRequest, pInput.Children[1]);
                foreach (var package in bulkPackages)
                {
                    FenraTraWebRequest.Payload = FenraTraWebUtils.GetBulkPayload(FenraTraWebRequest, package.Children);

                    var response = FenraTraWebRequest.InvokeRequest();
                    FenraTraWebUtils.GetBulkResponseByDefinition(FenraTraWebRequest, response.ResponseString, package.Children);

                    foreach (var child in package.Children)
                    {
                        FenraTraWebUtils.GetResponseHeaders(response, child);
                        FenraTraWebUtils.GetResponseCookies(response, child);

                        if (FenraTraWebRequest.IsRawResponse)
                            FenraTraWebUtils.GetRawResponse(response, child);
                    }
                }
            }
            else
            {
                var progress = 0;

                foreach (var child in pInput.Children)
                {
                    FenraTraWebRequest.URL = FenraTraWebUtils.GetCombinedRequestURL(FenraTraWebRequest, child);
                    FenraTraWebRequest.Payload = FenraTraWebUtils.GetPayload(FenraTraWebRequest, child);

                    var response = FenraTraWebRequest.InvokeRequest();
                    FenraTraWebUtils.GetResponseByDefinition(FenraTraWebRequest, response.ResponseString, child);
                    FenraTraWebUtils.GetResponseHeaders(response, child);
                    FenraTraWebUtils.GetResponseCookies(response, child);

                    if (FenraTraWebRequest.IsRawResponse)
                        FenraTraWebUtils.GetRawResponse(response, child);

                    this.ProgressBarNotify?.Invoke(this, progress);
                    progress++;
                }
            }

            return pInput;
        }

        #region Local Functions (Events)

        /// <summary>
        /// Event function called from login window after login button is pressed by user.
        /// The input parameter is the data entered in the login window.
        /// </summary>
        /// <param name="sender">ParameterList according to the specified format</param>
        /// <param name="e">ParameterList according to the specified format</param>
        protected virtual async void ConnectDialog_Try2ConnectNotify(object sender, IXPlmDocument e)
        {
            var connectTransaction = ((FenraTraLoginWindow)sender).FenraTraHeader.FieldCollection.getItemByName2("ConnectTransaction");
            if (string.IsNullOrWhiteSpace(connectTransaction))
                throw new FenraTraException($"ConnectDialog_Try2ConnectNotify: Unable to find Property 'ConnectTransaction' in Transaction 'ConnectDialog'.") { ExceptionLevel = 10 };

            var xml = $"<FenraTra><Transaction><Aliasname>DUMMY</Aliasname><Import>{connectTransaction}</Import></Transaction></FenraTra>";

            var pList = FenraTraUtils.GetXmlParameterListFromXMLString(xml, "DUMMY");
            var fenraTraHeader = pList.getStructure("FenraTraHeader");
            if (fenraTraHeader == null)
                throw new FenraTraException($"ConnectDialog_Try2ConnectNotify: Unable to find Structure 'FenraTraHeader'.") { ExceptionLevel = 10 };

            foreach (IField enteredField in e.ParameterList.FieldCollection)
            {
                foreach (IField headerField in fenraTraHeader.FieldCollection)
                {
                    if (headerField.Name.ToLower() == enteredField.Name.ToLower())
                    {
                        headerField.Value = enteredField.Value;
                        break;
                    }
                }
            }

            var connectInput = new CXPlmDocumentClass()
            {
                ParameterList = pList
            };

            IXPlmDocument connectResult = null;

            var functionName = fenraTraHeader.FieldCollection.getItemByName2("functionmodule");
            if (string.IsNullOrWhiteSpace(functionName))
                throw new FenraTraException($"ConnectDialog_Try2ConnectNotify: Unable to parse Property 'functionmodule' in embedded Transaction 'ConnectTransactionTransaction'.") { ExceptionLevel = 10 };

            var info = GetType().GetMethod(functionName, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.DeclaredOnly);
            if (info == null)
                throw new FenraTraException($"ConnectDialog_Try2ConnectNotify: FunctionModule {functionName} not found. Invoke canceled.") { ExceptionLevel = 10 };

            try
            {
                await Task.Run(() => connectResult = (IXPlmDocument)info.Invoke(this, new object[] { connectInput }));
            }
            catch (Exception ex)
            {
                Log?.WriteError($"ConnectDialog_Try2ConnectNotify: {functionName} - {(ex.InnerException ?? ex).Message}");
                return;
            }

            if (connectResult == null)
                return;

            bool success = false;

            if (bool.TryParse(connectResult.ParameterList.FieldCollection.getItemByName2("SUCCESS"), out success))
            {
                if (success)
                {
                    this.ConnectResult = connectResult;
                    ((FenraTraLoginWindow)sender).WND.DialogResult = true;
                }
            }
        }

        protected bool AcceptAllCertifications(object sender, X509Certificate certification, X509Chain chain, SslPolicyErrors sslPolicyErrors)
        {
            return true;
        }

        #endregion

        #region Private Functions

        /// <summary>
        /// Create the instance of the WebUtilities based upon definitions in ini-file that can be overwritten in derived classes.
        /// </summary>
        protected virtual void CreateWebUtilities()
        {
            FenraTraWebUtils = new FenraTraWebUtilities()
            {
                Log = this.Log
            };
        }
        #endregion

        protected virtual void RaiseProgressBarNotify(object sender, int progress)
        {
            ProgressBarNotify?.Invoke(sender, progress);
        }
        protected void SetWelriVik(string logFile, string logTag = "REST_UNKNOWN", string logType = @"SimpleXMLAppendLog", string logLevel = "100")
        {
            if (string.IsNullOrWhiteSpace(logFile))
            {
                Log = null;
                return;
            }

            Log?.WriteInfo($"Log messages are forwarded to '{logFile}'");

            Log = new LogWrapper() { Tag = logTag };
            IFieldCollection fCol = new CFieldCollectionClass();
            fCol.AddField("File", logFile);
            fCol.AddField("Type", logType);
            fCol.AddField("LogLevel", logLevel);
            fCol.AddField("UseSingletonLog", false.ToString());
            Log.Create(fCol);

            Log?.WriteInfo($"Initialized and Create New");

            LogCreatedByMyself = true;
            CreateWebUtilities();
        }
    }

    public class FenraTraGenericWebConnector : CXPlmGenericPlmInterface, IXPlmGenericPlmInterface
    {
        #region Crosscutting Functions: Connect, Disconnect & Session Handler

        #region Properties
        private IXPlmDocument SessionParameter { get; set; }

        private string TransactionXml = null;

        private FenraTraConnector WebConnector { get; set; }
        #endregion
        public FenraTraGenericWebConnector()
        {
            WebConnector = new FenraTraConnector();
        }

        public void AddSessionParameter(IXPlmDocument pInput)
        {
            if (pInput != null)
            {
                this.SessionParameter = pInput;
                this.TransactionXml = pInput.ParameterList.FieldCollection.getItemByName2("Transaction");
                IField connectorField = pInput.ParameterList.FieldCollection.getItemByName("WebConnector");
                if (connectorField != null)
                    WebConnector = (FenraTraConnector)connectorField.Value;
            }
        }
        public IXPlmDocument GetSessionParameter()
        {
            return SessionParameter;
        }

        public IXPlmDocument IsConnected(IXPlmDocument pInput)
        {
            return new CXPlmDocumentClass() { ParameterList = new CParameterListClass() };
        }

        public IXPlmDocument Connect(IXPlmDocument pInput)
        {
            return WebConnector.Invoke(pInput);
        }

        public IXPlmDocument Disconnect(IXPlmDocument pInput)
        {
            return WebConnector.Invoke(pInput);
        }


         public IXPlmDocument DisplayObject(IXPlmDocument pInput)
         { return WebConnector.Invoke(pInput); }

         public IXPlmDocument CheckIn(IXPlmDocument pInput)
         { return WebConnector.Invoke(pInput); }

         public IXPlmDocument CheckOut(IXPlmDocument pInput)
         { return WebConnector.Invoke(pInput); }

         public IXPlmDocument CopyObject(IXPlmDocument pInput)
         { return WebConnector.Invoke(pInput); }

         public IXPlmDocument CreateObject(IXPlmDocument pInput)
         { return WebConnector.Invoke(pInput); }

         public IXPlmDocument GetMetaData(IXPlmDocument pInput)
         { return WebConnector.Invoke(pInput); }

         public IXPlmDocument ReviseObject(IXPlmDocument pInput)
         { return WebConnector.Invoke(pInput); }

         public IXPlmDocument LockObject(IXPlmDocument pInput)
         { return WebConnector.Invoke(pInput); }

         public IXPlmDocument UnlockObject(IXPlmDocument pInput)
         { return WebConnector.Invoke(pInput); }

        public IXPlmDocument GetUser()
        {
            return null;
        }
        #endregion
    }

    public class FenraTraWebAPIRequest
	{
		public static IParameterList RunMacro(string url, IParameterList pInput)
		{
            return new CXPlmUtilitiesClass().GetXmlParameterListFromXMLString(RunMacro(url, pInput.toXMLString()));
		}

		public static string RunMacro(string url, string xmlInput)
		{
			if (!url.EndsWith("/runmacro", StringComparison.InvariantCultureIgnoreCase))
			{
				if (url.EndsWith("/"))
					url += "runmacro";
				else
					url += "/runmacro";
			}

			return SendStringRequest(url, xmlInput);
		}

        public static IXPlmDocument RunMacro2(string url, IXPlmDocument pInput)
        {
            return new CXPlmUtilitiesClass().GetXmlFenraTraDocumentFromString(RunMacro2(url, pInput.toXMLString(-1)));
        }

        public static string RunMacro2(string url, string xmlInput)
        {
            if (!url.EndsWith("/runmacro2", StringComparison.InvariantCultureIgnoreCase))
            {
                if (url.EndsWith("/"))
                    url += "runmacro2";
                else
                    url += "/runmacro2";
            }

            return SendStringRequest(url, xmlInput);
        }

        static string SendStringRequest(string url, string xmlInput)
        {
            var request = new FenraTraWebRequest()
            {
                HTTPMethod = "POST",
                URL = url,
                Payload = xmlInput,
                FenraTraPayloadType = FenraTraWebPayloadType.XML,
                IsRawResponse = true
            };

            var response = request.InvokeRequest();
            return response.ResponseString;
        }
    }

    public class FenraTraException : Exception
    {
        #region Properties

        public int ExceptionLevel;
        #endregion

        public FenraTraException() : base()
        {
        }

        public FenraTraException(string message) : base(message)
        {
        }

        public FenraTraException(string message, Exception inner) : base(message, inner)
        {
        }
    }
}
