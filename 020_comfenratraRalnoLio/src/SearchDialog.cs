/*
 * Builds the search dialog's core and a container holding its configuration, output document and
 * connectors, then shows MainDialog modally on an STA thread. That is the caller's own thread when
 * it is STA, else a new thread that the call waits for. A splash screen is shown while the window
 * builds and hidden once its content has rendered, and again when showing ends. An exception
 * raised while showing is logged and kept, then thrown again on the calling thread after the
 * window is gone, so it reaches the caller rather than ending the helper thread.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;
using com.fenratra.RalnoLio.Utils;
using com.fenratra.RalnoLio.ViewModels;
using XPlmComConnector;
using XPlmComDataTypes;

namespace com.fenratra.RalnoLio
{
    /// <summary>
    /// Opens the search dialog (created by its ProgId). pInput.ParameterList is the dialog's configuration; the
    /// loaded items and the load options are written into pOutput (TabViewModel.LoadItems). The window is shown
    /// modally, on an STA thread of its own when the caller's thread is MTA.
    /// </summary>
    [ComVisible(true)]
    [ProgId("RalnoLio.SearchDialog")]
    [ClassInterface(ClassInterfaceType.None)]
    public class SearchDialog : IDotNetSearchDialog
    {
        public IXPlmGenericPlmInterface PlmConnector { get; set; }

        public IXPlmGenericSearchInterface PlmSearchConnector { get; set; }

        public void invokeDialog(ref IXPlmDocument pInput, ref IXPlmDocument pOutput)
        {
            // A missing input gives an empty parameter list, so the core and the views read an
            // empty configuration instead of null.
            IParameterList config = pInput?.ParameterList ?? new CParameterListClass();
            // pOutput is passed by ref, so a document created here is the one the caller gets
            // back, filled with the loaded items.
            if (pOutput == null)
            {
                pOutput = new CXPlmDocumentClass();
            }

            var core = new Core(config);
            MainDialog.Core = core;
            // When GetRootDir gives null, the path becomes the relative folder "graphics".
            MainDialog.GraphicsDir = Path.Combine(core.XPlmUtils.GetRootDir() ?? string.Empty, "graphics");

            var container = new Container();
            container.Register(ContainerKey.Core, core);
            container.Register(ContainerKey.Config, config);
            container.Register(ContainerKey.Output, pOutput);
            container.Register(ContainerKey.PLMConnector, PlmConnector);
            container.Register(ContainerKey.SearchConnector, PlmSearchConnector);

            // Show may set this on the helper thread; the Join below finishes before it is read
            // here.
            Exception failure = null;
            void Show()
            {
                try
                {
                    core.ShowSplashScreen(true);
                    var dialog = new MainDialog(new MainViewModel(container));
                    dialog.ContentRendered += (sender, e) => core.ShowSplashScreen(false);
                    dialog.ShowDialog();
                }
                catch (Exception e)
                {
                    core.Log?.WriteError(e.ToString());
                    failure = e;
                }
                finally
                {
                    // This also hides the splash screen when the window failed before it rendered,
                    // because ContentRendered then never fires.
                    core.ShowSplashScreen(false);
                }
            }

            // WPF windows need an STA thread, so an MTA caller's thread cannot show the dialog
            // itself.
            if (Thread.CurrentThread.GetApartmentState() == ApartmentState.STA)
            {
                Show();
            }
            else
            {
                var thread = new Thread(Show);
                thread.SetApartmentState(ApartmentState.STA);
                thread.Start();
                // Join blocks the caller until the dialog closes, so invokeDialog stays modal and
                // pOutput is filled when it returns.
                thread.Join();
            }

            if (failure != null)
            {
                throw failure;
            }
        }
    }
}
