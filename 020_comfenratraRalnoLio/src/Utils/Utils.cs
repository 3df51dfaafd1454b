/*
 * Holds per-dialog session state built from the incoming configuration and runs configured script
 * macros for named events. The Core constructor fixes the startup order: it reads the XML
 * configuration files, sets data type names, creates the log, builds MainOptions and derives
 * StorageFilePrefix. HandleEvent looks up an event's method table and calls HandleUserExit for
 * each method. HandleUserExit runs one macro and turns the RETURN structure left in the output
 * document into true or false. ShowSplashScreen runs a splash window on its own UI thread and
 * later shuts that thread's dispatcher down, and MeasureStringHelper measures text width in a
 * control's font.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Threading;
using System.Threading;
using com.fenratra.BelteDor.UserControls.XPlmSplashScreen;
using com.fenratra.RalnoLio.Models;

namespace com.fenratra.RalnoLio.Utils
{
    public class Core
    {
        public IntPtr ParentWndHwd { get; set; } = IntPtr.Zero;

        /// <summary>
        /// Null when the configuration names no log file. Every use goes through ?., so logging is
        /// then skipped.
        /// </summary>
        internal WelriVik.LogWrapper Log { get; set; }

        public XPlmComConnector.IXPlmUtilities XPlmUtils { get; set; }

        internal string PLMUser { get; set; }

        public MainOptions MainOptions { get; set; }

        /// <summary>
        /// Written on the splash thread and read on the calling thread. The wait in
        /// ShowSplashScreen orders these two accesses.
        /// </summary>
        private XPlmSplashScreen SplashScreen;

        public string StorageFilePrefix { get; private set; }

        public DataTypeNames DataTypeNames;

        public Core(XPlmComDataTypes.IParameterList config)
        {

            // Create a new instance of XPLM COM Utility class
            XPlmUtils = new XPlmComConnector.CXPlmUtilitiesClass();
            XPlmUtils.ReadXmlConfigurationFiles();

            // Get the data type names from config
            SetDataTypeNames(config);

            // Create a log handler
            SetLog(config);

            // Read config into MainOptions
            MainOptions = ConfigResolver.GetMainOptions(config, this);

            // Create a prefix for this dialog call to store and read dialog parameter files
            var transactionId = config?.Attributes?.getItemByName2("transaction");
            // Null attributes make both parts empty. For transaction "42" and source
            // C:\in\order.xml the prefix is "XPlm_42_order", and with neither attribute it is
            // "XPlm__".
            var sourceFileName = Path.GetFileNameWithoutExtension(config?.Attributes?.getItemByName2("source"));
            StorageFilePrefix = "XPlm_" + transactionId + "_" + sourceFileName;
        }

        private void SetLog(XPlmComDataTypes.IParameterList config)
        {
            // LogFile is read from the "Options" structure. A missing or blank value returns
            // before Log is created, leaving it null.
            var logFile = config.getFieldFromStructureCollection("LogFile", "Options");

            if (string.IsNullOrWhiteSpace(logFile?.StringValue))
                return;

            // Create field collection for log object
            var logFieldCollection = new XPlmComDataTypes.CFieldCollectionClass();

            // Add file destination
            logFieldCollection.AddField("File", logFile.StringValue);

            // Add log level
            var logLevel = logFile.Attributes?.getItemByName("LogLevel");
            // The LogLevel and Type attributes fall back to "1" and "SharedAppendTextLog" when
            // absent.
            var logLevelValue = logLevel?.StringValue ?? "1";
            logFieldCollection.AddField("LogLevel", logLevelValue);

            // Add type
            var type = logFile.Attributes?.getItemByName("Type");
            var typeString = type?.StringValue ?? "SharedAppendTextLog";
            logFieldCollection.AddField("Type", typeString);

            // Add title
            var title = Assembly.GetExecutingAssembly().GetName().Name;
            // Title and version come from the executing assembly, not from the configuration.
            logFieldCollection.AddField("Title", title);

            // Add version
            var version = Assembly.GetExecutingAssembly().GetName().Version.ToString();
            logFieldCollection.AddField("Version", version);

            this.Log = new WelriVik.LogWrapper();
            this.Log?.Create(logFieldCollection);
            this.Log?.WriteInfo("Log created.", null);
        }

        /// <summary>
        /// Called before SetLog, so Log is still null while this runs.
        /// </summary>
        private void SetDataTypeNames(XPlmComDataTypes.IParameterList config)
        {
            try
            {
                // Set default values for datatype names
                DataTypeNames.StructureName_MetaData = "MetaData";
                DataTypeNames.StructureName_Collaboration = "XPlmCollaboration";
                DataTypeNames.StructureName_InvokeEvents = "InvokeEvents";
                DataTypeNames.FieldName_Selected = "IsSelected";

                // Defaults are set first, so a missing DataTypeNames structure, or one that names
                // only some fields, keeps them.
                var dataTypeNames = config?.getStructure("DataTypeNames")?.FieldCollection;

                if (dataTypeNames == null)
                    return;

                // Get all the fields from the DataTypeNames class
                var fields = typeof(DataTypeNames).GetFields(BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance);

                // Reflection's SetValue works on an object. Boxing once gives it a single instance
                // to change, which is copied back below; this matters if DataTypeNames is a value
                // type.
                object boxedDataTypeNames = DataTypeNames;
                // Set all the values where config has the same name
                foreach (XPlmComDataTypes.IField dataTypeName in dataTypeNames)
                {
                    // A config field name must match a field name exactly, including case, and
                    // names with no matching field are ignored. Values are set as strings, so a
                    // field of another type throws and lands in the catch.
                    var dataTypeNameField = fields.FirstOrDefault(x => x.Name == dataTypeName.Name);

                    dataTypeNameField?.SetValue(boxedDataTypeNames, dataTypeName.StringValue);
                }

                DataTypeNames = (DataTypeNames)boxedDataTypeNames;
            }
            catch (Exception exception)
            {
                this.Log?.WriteError(exception.ToString());
            }
        }

        /// <summary>
        /// Returns false only when a method aborts or fails. A missing event file, event definition
        /// or Methods table counts as success and is only logged.
        /// </summary>
        public bool HandleEvent(string eventName, XPlmComDataTypes.IXPlmDocument pInput, XPlmComDataTypes.IXPlmDocument pOutput)
        {
            try
            {
                this.Log?.Enter(nameof(HandleEvent));

                if (MainOptions.EventTransactionFileObject == null)
                {
                    this.Log?.WriteInfo("Missing EventTransactionFile -> Event: " + eventName + " ignored");
                    return true;
                }

                var eventDef = this.XPlmUtils.GetXmlParameterList1(MainOptions.EventTransactionFileObject, eventName, null);
                if (eventDef == null)
                {
                    this.Log?.WriteInfo("EventTransaction: " + eventName + " not found.");
                    return true;
                }

                var methods = eventDef.getTable("Methods");
                if (methods == null)
                {
                    this.Log?.WriteInfo("Table 'Methods' not found.");
                    return true;
                }

                var executionStatus = true;
                foreach (XPlmComDataTypes.IFieldCollection method in methods.FieldCollectionTable)
                {
                    var scriptEngine = method.getItemByName2("scriptengine");
                    var methodName = method.getItemByName2("methodName");
                    var automate = method.getItemByName2("automate");
                    var question = method.getItemByName2("question");

                    // Values other than "0", "1" and "2" run nothing. executionStatus then keeps
                    // its previous value, which is true because the loop returns at the first
                    // false.
                    switch (automate)
                    {
                        case "0":
                            // Skip
                            continue;
                        case "1":
                            {
                                // Always.
                                executionStatus = this.HandleUserExit(scriptEngine, methodName, pInput, pOutput);
                                break;
                            }
                        // Answering No skips the method, just as "0" would.
                        case "2":
                            {
                                // Ask
                                if (System.Windows.MessageBox.Show(question, "Question", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question) != System.Windows.MessageBoxResult.Yes)
                                {
                                    continue;
                                }
                                executionStatus = this.HandleUserExit(scriptEngine, methodName, pInput, pOutput);
                                break;
                            }
                    }
                    // The first method that returns false stops the remaining methods from
                    // running.
                    if (!executionStatus)
                    {
                        return false;
                    }
                }
                return true;

            }
            catch (Exception ex)
            {
                var text = "ScriptEngineError " + ex.ToString();
                this.Log?.WriteError("HandleEvent " + eventName + ": " + text);
                return false;
            }
            finally
            {
                // Leave runs on every return path, pairing with Enter above.
                this.Log?.Leave();
            }
        }

        /// <summary>
        /// Runs one macro and reads its result from a RETURN structure in pOutput. TYPE "A" returns
        /// false, and "E" throws into the outer catch, so it also returns false. "W", "I", "S" or
        /// any other value returns true.
        /// </summary>
        internal bool HandleUserExit(string scriptEngine, string methodName, XPlmComDataTypes.IXPlmDocument pInput, XPlmComDataTypes.IXPlmDocument pOutput)
        {
            try
            {
                this.Log?.Enter(nameof(HandleUserExit));

                if (pOutput.ParameterList == null)
                {
                    pOutput.ParameterList = new XPlmComDataTypes.CParameterListClass();
                }

                // Removing any earlier RETURN first keeps a result left by a previous method from
                // being read for this one.
                pOutput.ParameterList.StructureCollection.RemoveByName("RETURN");

                XPlmComDataTypes.IStructure newStruct = new XPlmComDataTypes.CStructureClass();
                newStruct.Name = "RETURN";
                pOutput.ParameterList.StructureCollection.Add(newStruct);

                // Seeded with TYPE "S" and an empty MESSAGE, so a macro that sets neither counts
                // as success.
                XPlmComDataTypes.IField typeField = new XPlmComDataTypes.CFieldClass();
                typeField.Name = "TYPE";
                typeField.Value = "S";
                newStruct.FieldCollection.Add(typeField);
                XPlmComDataTypes.IField messageField = new XPlmComDataTypes.CFieldClass();
                messageField.Name = "MESSAGE";
                messageField.Value = "";
                newStruct.FieldCollection.Add(messageField);

                try
                {
                    this.XPlmUtils.RunMacro2(scriptEngine, methodName, ref pInput, ref pOutput);
                }
                catch (Exception e)
                {
                    // A macro that throws is treated as an abort carrying the exception text.
                    messageField.Value = e.ToString();
                    typeField.Value = "A";
                }

                if (!string.IsNullOrWhiteSpace(messageField.StringValue))
                {
                    this.Log?.WriteInfo(messageField.StringValue);
                }

                switch (typeField.StringValue)
                {
                    case "E":
                        {
                            throw new Exception(messageField.StringValue);
                        }
                    case "A":
                        {
                            this.Log?.WriteInfo("User exit Abort: " + messageField.StringValue);
                            return false;
                        }
                    case "W":
                        {
                            this.Log?.WriteWarning("User exit Warning: " + messageField.StringValue);
                            return true;
                        }
                    case "I":
                        {
                            this.Log?.WriteInfo("User exit Information: " + messageField.StringValue);
                            return true;
                        }
                    case "S":
                    default:
                        {
                            this.Log?.WriteInfo("User exit " + methodName + " successful.");
                            return true;
                        }
                }
            }
            catch (Exception e)
            {
                this.Log?.WriteError(e.ToString());
                return false;
            }
            finally
            {
                this.Log?.Leave();
            }
        }

        /// <summary>
        /// Does nothing unless EnableSplashScreen is set. true shows the splash and false hides it.
        /// </summary>
        public void ShowSplashScreen(bool status)
        {
            if (!MainOptions.EnableSplashScreen) return;

            if (status)
            {
                var splashReady = new ManualResetEventSlim(false);
                // The splash gets its own STA thread and dispatcher, so it keeps painting while
                // the calling thread is busy.
                var newWindowThread = new Thread(new ThreadStart(() =>
                {
                    // Installs a dispatcher context so awaited work started on this thread resumes
                    // on it.
                    SynchronizationContext.SetSynchronizationContext(new DispatcherSynchronizationContext(Dispatcher.CurrentDispatcher));

                    var splash = new XPlmSplashScreen();
                    SplashScreen = splash;
                    splashReady.Set();
                    splash.Show();
                    System.Windows.Threading.Dispatcher.Run();
                }));

                newWindowThread.SetApartmentState(ApartmentState.STA);
                // A background thread does not keep the process alive if the splash is never
                // hidden.
                newWindowThread.IsBackground = true;
                newWindowThread.Start();
                // Blocks until the splash object exists, so SplashScreen is set when this returns
                // and a later hide call can reach it.
                splashReady.Wait();
            }
            else
            {
                // Shutting down the splash thread's dispatcher ends Dispatcher.Run there, which
                // lets that thread finish. The shutdown is queued because this code runs on a
                // different thread.
                SplashScreen?.Dispatcher.BeginInvokeShutdown(DispatcherPriority.Background);
                SplashScreen = null;
            }
        }
    }

    public static class MeasureStringHelper
    {
        /// <summary>
        /// Returns the unwrapped width of the text in device-independent units, laid out with the
        /// control's font family, style, weight, stretch and size. The brush has no effect on the
        /// width.
        /// </summary>
        public static double GetStringWidth(string text, Control control)
        {
            var formattedText = new FormattedText(text, System.Globalization.CultureInfo.CurrentCulture,
                FlowDirection.LeftToRight,
                new Typeface(control.FontFamily, control.FontStyle, control.FontWeight, control.FontStretch),
                control.FontSize, Brushes.Black);

            return formattedText.Width;
        }
    }
}
