using System.Threading;
using System.Windows.Threading;

namespace com.fenratra.BelteDor.UserControls.FenraTraSplashScreen
{
    /// <summary>
    /// Opens and closes the splash window (XPlmSplashScreen) of a dialog on a thread of its own. Calls nest:
    /// Show(true, ...) opens (or keeps open) and counts, Show(false, ...) counts down and closes at zero.
    /// forceclose makes the next closing call close at once whatever the count; show waits until the window
    /// is up, for work that then blocks the dialog's thread.
    /// </summary>
    public class FenraTraSplashScreenController
    {
        private readonly object sync = new object();
        private XPlmSplashScreen.XPlmSplashScreen window;
        private int openCount;
        private bool closeAtOnce;

        public void Show(bool waitfor, bool forceclose = false, bool show = false)
        {
            lock (sync)
            {
                if (waitfor)
                {
                    openCount++;
                    closeAtOnce |= forceclose;
                    if (window == null)
                        Open(show);
                    return;
                }
                openCount--;
                if (openCount <= 0 || forceclose || closeAtOnce)
                    Close();
            }
        }

        public void SetText(string text)
        {
            lock (sync)
            {
                window?.SetText(text);
            }
        }

        private void Open(bool waitUntilShown)
        {
            ManualResetEvent shown = new ManualResetEvent(false);
            Thread thread = new Thread(() =>
            {
                SynchronizationContext.SetSynchronizationContext(new DispatcherSynchronizationContext(Dispatcher.CurrentDispatcher));
                var splash = new XPlmSplashScreen.XPlmSplashScreen();
                window = splash;
                splash.Show();
                shown.Set();
                Dispatcher.Run();
            });
            thread.SetApartmentState(ApartmentState.STA);
            thread.IsBackground = true;
            thread.Start();
            // The window field is set on the new thread; wait for it at least briefly in every case.
            shown.WaitOne(waitUntilShown ? Timeout.Infinite : 2000);
        }

        private void Close()
        {
            openCount = 0;
            closeAtOnce = false;
            window?.Dispatcher.BeginInvokeShutdown(DispatcherPriority.Background);
            window = null;
        }
    }
}
