/*
 * A WPF status bar that shows a count text, a progress bar and a path text, filled through setters
 * that may be called from any thread. Each setter wraps its change in OnUI, which applies it at
 * once on the control's own thread or queues it there, and logs a failure through the core's log.
 * The bar appears on the first value that is drawn, and End collapses it again.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Threading;
using XPlmComDataTypes;

namespace com.fenratra.BelteDor.Progressbar
{
    /// <summary>
    /// The status bar below a tree list view: the current step (SetPath), a progress bar and the counts
    /// (SetCount). Option UpdateProgressBarIntervall (the field handed in) redraws the bar only every n-th value.
    /// Callable from any thread.
    /// </summary>
    public class FenraTraStatusBar : StatusBar
    {
        private readonly Core dCore;
        private readonly int updateInterval = 1;
        private readonly TextBlock pathText = new TextBlock();
        private readonly TextBlock countText = new TextBlock();
        private readonly System.Windows.Controls.ProgressBar progress = new System.Windows.Controls.ProgressBar { Width = 200, Height = 14, Visibility = Visibility.Collapsed };

        public FenraTraStatusBar(Core core, IField updateProgressBarIntervall)
        {
            dCore = core;
            // Only a positive whole number is taken; a missing field, other text or zero keeps 1,
            // so every value is drawn.
            if (int.TryParse(updateProgressBarIntervall?.StringValue, out int interval) && interval > 0)
                updateInterval = interval;

            Items.Add(new StatusBarItem { Content = countText });
            Items.Add(new Separator());
            Items.Add(new StatusBarItem { Content = progress });
            Items.Add(new StatusBarItem { Content = pathText });
        }

        public void SetValue(double value)
        {
            // With interval 5, value 7 gives 7 % 5 = 2 and is dropped, while value 10 is drawn;
            // the fraction of the value is cut off before the test.
            if (updateInterval > 1 && ((long)value % updateInterval) != 0)
                return;
            OnUI(() => { progress.Visibility = Visibility.Visible; progress.Value = value; });
        }

        public void SetMaximum(double value) => OnUI(() => progress.Maximum = value);

        public void SetMinimum(double value) => OnUI(() => progress.Minimum = value);

        public void SetPath(string text) => OnUI(() => pathText.Text = text);

        public void SetCount(string text) => OnUI(() => countText.Text = text);

        /// <summary>Hides the bar once the work is done.</summary>
        public void End()
        {
            OnUI(() =>
            {
                progress.Value = progress.Minimum;
                progress.Visibility = Visibility.Collapsed;
            });
        }

        private void OnUI(Action action)
        {
            try
            {
                // The work is queued at Background priority, so the redraw waits behind input and
                // rendering work.
                if (Dispatcher.CheckAccess())
                    action();
                else
                    Dispatcher.BeginInvoke(action, DispatcherPriority.Background);
            }
            catch (Exception ex)
            {
                dCore?.Log?.WriteError(ex.ToString());
            }
        }
    }
}
