/*
 * Drives a small WinForms progress window for COM callers. The setters write into the view model,
 * whose PropertyChanged event redraws the window through UpdateWindow; the caption lives outside
 * the model, so SetCaption redraws by itself. The window is made lazily on the first Show and
 * lives until Destroy. Calls made before it exists only change state, which Show then applies.
 * Hide keeps the window for a later Show, while Destroy drops it so the next Show builds a new
 * one.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using XPlmDialogs;

namespace XPlmComDialogs
{
    /// <summary>
    /// Progress dialog that the connectors create at run time: a modeless WinForms window with a text and a
    /// progress bar, drawn from the progress view model. It never blocks the caller; every change pumps the
    /// window's messages. Where no display can be had, it keeps its state without a window.
    /// </summary>
    [ComVisible(true)]
    [Guid("AAD0B721-EF97-49B2-8E0A-EDE768078CA5")]
    [ClassInterface(ClassInterfaceType.None)]
    public class CXPlmProgressDlgClass : IXPlmProgressDialog
    {
        private readonly XPlmProgressDialogViewModel model = new XPlmProgressDialogViewModel();
        private string caption = "";
        private IntPtr parentWindowHandle = IntPtr.Zero;
        private Form window;
        private Label textLabel;
        private ProgressBar progressBar;

        public CXPlmProgressDlgClass()
        {
            // Every property the model reports as changed redraws the whole window; before the
            // window exists UpdateWindow returns at once.
            model.PropertyChanged += (sender, e) => UpdateWindow();
        }

        public void SetCaption(string caption)
        {
            this.caption = caption ?? "";
            UpdateWindow();
        }

        public void SetRange(int start, int end)
        {
            // The two assignments raise two redraws, so for a moment the minimum can be above the
            // maximum; UpdateWindow orders them so the bar never gets a reversed range.
            model.MinRange = start;
            model.MaxRange = end;
        }

        public void SetPos(int pos)
        {
            model.Position = pos;
        }

        public void AddPos()
        {
            // The increment goes through the model, so it is drawn like any other position change.
            model.Position = model.Position + 1;
        }

        public void Show()
        {
            Show(null);
        }

        /// <summary>Shows the dialog modeless, owned by owner when that is a window.</summary>
        public void Show(object owner)
        {
            // When no window can be made, the call returns quietly and the state is kept.
            if (window == null && !CreateWindow()) return;
            IWin32Window ownerWindow = owner as IWin32Window;
            // The stored handle is used only when the caller passes no window; it is wrapped so
            // WinForms can take it as an owner.
            if (ownerWindow == null && parentWindowHandle != IntPtr.Zero) ownerWindow = new ParentWindow(parentWindowHandle);
            // A window that is already visible is not shown again, so an owner passed at that
            // point is not applied.
            if (!window.Visible) window.Show(ownerWindow);
            UpdateWindow();
        }

        public void Hide()
        {
            window?.Hide();
            PumpMessage();
        }

        public void Destroy()
        {
            if (window == null) return;
            window.Close();
            window.Dispose();
            window = null;
            PumpMessage();
        }

        public void SetText(string text)
        {
            model.ProgressBarText = text;
        }

        public void PumpMessage()
        {
            // DoEvents handles pending messages so the window repaints while the caller keeps
            // working on this thread; without a window there is nothing to pump.
            if (window != null) Application.DoEvents();
        }

        public void IsIndeterminate(bool isIndeterminate)
        {
            model.IsIndeterminate = isIndeterminate;
        }

        public bool IsRunning()
        {
            // Returns false before the first Show, after Hide, after Destroy, and when no window
            // could be made.
            return window != null && window.Visible;
        }

        public void SetParentWindowHandle(IntPtr parentWNDHandle)
        {
            parentWindowHandle = parentWNDHandle;
        }

        private bool CreateWindow()
        {
            try
            {
                // Without a control box the user cannot close the window; only Hide and Destroy
                // remove it.
                window = new Form
                {
                    FormBorderStyle = FormBorderStyle.FixedDialog,
                    ControlBox = false,
                    ShowInTaskbar = false,
                    StartPosition = FormStartPosition.CenterScreen,
                    ClientSize = new Size(420, 80)
                };
                textLabel = new Label { Location = new Point(12, 12), Size = new Size(396, 20), AutoEllipsis = true };
                progressBar = new ProgressBar { Location = new Point(12, 42), Size = new Size(396, 22) };
                window.Controls.Add(textLabel);
                window.Controls.Add(progressBar);
                return true;
            }
            catch (Exception)
            {
                // No display: the dialog keeps its state without a window.
                window = null;
                return false;
            }
        }

        private void UpdateWindow()
        {
            if (window == null) return;
            window.Text = caption;
            textLabel.Text = model.ProgressBarText;
            progressBar.Style = model.IsIndeterminate ? ProgressBarStyle.Marquee : ProgressBarStyle.Blocks;
            progressBar.Minimum = Math.Min(model.MinRange, model.MaxRange);
            progressBar.Maximum = Math.Max(model.MinRange, model.MaxRange);
            // ProgressBar.Value throws outside Minimum..Maximum, so the position is clamped: with
            // a range of 0..100, a position of 150 shows as 100 and -5 shows as 0.
            progressBar.Value = Math.Max(progressBar.Minimum, Math.Min(progressBar.Maximum, model.Position));
            PumpMessage();
        }

        private sealed class ParentWindow : IWin32Window
        {
            public ParentWindow(IntPtr handle) { Handle = handle; }

            public IntPtr Handle { get; }
        }
    }
}
