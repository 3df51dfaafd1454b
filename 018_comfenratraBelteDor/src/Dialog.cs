/*
 * Hosts the dialog through IDialog: the constructor hooks an assembly-resolve handler and creates
 * the shared Core, and invokeDialog runs the dialog and then restores the calling application's
 * window. A missing assembly is looked for first next to the executing assembly, then under
 * bin\x64 of the fenraTraRootDir environment variable. After a modal run the resolve handler is
 * removed again, so it no longer resolves assemblies for this instance.
 */
using System;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Interop;

using XPlmComDataTypes;
using System.Collections.Generic;
using XPlmComConnector;

namespace com.fenratra.BelteDor
{
    public partial class Dialog : IDialog
    {
        [DllImport("User32.dll")]
        static public extern IntPtr GetForegroundWindow();
        [DllImport("User32.dll", SetLastError = true)]
        static extern uint GetWindowThreadProcessId(IntPtr hWnd, out uint processId);
        /// <summary>
        /// Raises the given window to the top of the Z order; called in the finally block of
        /// invokeDialog.
        /// </summary>
        [DllImport("User32.dll")]
        public static extern bool BringWindowToTop(IntPtr hWnd);

        public DialogMode DialogMode { get; set; }
        public IXPlmGenericPlmInterface PlmConnector { get; set; }
        public List<IXPlmCommonCADAdapter> CommonCADAdapter { get; set; }

        Core DCore;

        private MainDialog mainDialog;
        private bool isModalWindow = true;

        #region constructor

        public Dialog()
        {
            // Registered before Core is created, so assemblies missed while Core is being built
            // can already be resolved from the plugin or installation folder.
            AppDomain.CurrentDomain.AssemblyResolve += CurrentDomain_AssemblyResolve;
            this.CommonCADAdapter = new List<IXPlmCommonCADAdapter>();
            this.DCore = new Core();
        }

        private Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            try
            {
                // If there is a resource-file in the command, the assemlby should not be loaded via this event
                DCore?.Log?.WriteInfo("Missed assembly: " + args?.Name);

                // Names containing "resource", checked case-insensitively, are answered with null
                // so that resource lookups are not served from a file.
                if (args?.Name.ToLower().Contains("resource") == true)
                {
                    DCore?.Log?.WriteInfo("Resources are not loaded via assembly resolve event.");
                    return null;
                }
                // Try to save it resolve from the plugin directory
                string assemblyPath = Assembly.GetExecutingAssembly().Location;

                var assemblyDirectory = System.IO.Path.GetDirectoryName(assemblyPath);

                // AssemblyName reduces a full display name such as "Foo, Culture=neutral" to its
                // simple name, so the file searched for is Foo.dll.
                var assemblyName = new AssemblyName(args.Name);
                var filePath = System.IO.Path.Combine(assemblyDirectory, assemblyName.Name + ".dll");

                if (!File.Exists(filePath))
                {
                    // else try to find it in the installatiion root folder
                    var installationpath = System.Environment.GetEnvironmentVariable("fenraTraRootDir") + "\\bin\\x64";
                    // If fenraTraRootDir is unset, the concatenation yields the relative path
                    // \bin\x64.
                    filePath = installationpath + "\\" + assemblyName.Name + ".dll";

                    if (!File.Exists(filePath))
                    {
                        DCore?.Log?.WriteWarning("Missed assembly not found under the execution directory " + assemblyDirectory + " or in the FenraTraRootDir " + installationpath);
                        return null;
                    }
                }
                DCore?.Log?.WriteInfo("Missed assembly found and loaded from path: " + filePath);
                // LoadFile loads from the exact path found; any exception on the way is logged and
                // also answered with null.
                return Assembly.LoadFile(filePath);
            }
            catch (Exception ex)
            {
                DCore?.Log?.WriteError(ex.ToString());
                return null;
            }
        }
        #endregion constructor
        public object GetBelteDorControl(string invokerTag)
        {
            // Null when the main dialog or its presenter has not been created yet.
            return mainDialog?.TreePresenter?.GetTLV(invokerTag);
        }

        public void invokeDialog(ref IXPlmDocument pInput,
                                 ref IXPlmDocument pOutput)
        {
            try
            {
                handleInvoke(ref pInput, ref pOutput);

                // Only a modal run detaches the resolve handler and forces a collection; a
                // non-modal run keeps both.
                if (this.isModalWindow)
                {
                    AppDomain.CurrentDomain.AssemblyResolve -= CurrentDomain_AssemblyResolve;
                    GC.Collect();
                }
            }
            catch (Exception Exp)
            {
                this.DCore.Log?.WriteError(Exp.ToString());
            }
            finally
            {
                // Runs even after a failure, so the splash screen is asked to hide in every case.
                this.DCore.SplashScreen?.Show(false /* waitfor*/, false /* forceclose*/, false /* Show*/);

                // Bring the invoking App to top after Dialog was closed
                if (this.isModalWindow && this.DCore.InvocatorWNDHandle != IntPtr.Zero)
                {
                    BringWindowToTop(this.DCore.InvocatorWNDHandle);
                }
            }
        }
    }
}
