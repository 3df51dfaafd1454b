/*
 * Connects the add-in's GUI models to Solid Edge. RibbonController subscribes itself to the
 * add-in's ISEAddInEvents when it is constructed and adds the buttons and flyout buttons of the
 * ribbons that match an environment, each at most once per environment. It passes command ids on
 * to the add-in, and its Dispose ends the subscription. EdgeBarControl hosts a single edge bar
 * control filling its area, and EdgeBarPage places such a control into the window handle it is
 * given. RegistrationSettings only holds values for COM registration.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using CyleRel;
using FenraTraSolidEdgeUtilities;
using SolidEdgeFramework;
using XPlmEdgeBarActiveXControl;

namespace FenraTraSolidEdge.AddIn
{
    /// <summary>
    /// Adds the ribbon buttons of the add-in's GUI models to an environment (ISEAddInEx2.AddCommand) and hands
    /// Solid Edge's command events (ISEAddInEvents.OnCommand) on to FenraTraAddIn.OnFenraTraCommandClick.
    /// </summary>
    public class RibbonController : ISEAddInEvents, IDisposable
    {
        private readonly FenraTraAddIn _addIn;
        private readonly ConnectionPointController _connectionPointController;
        private readonly HashSet<string> _addedCommands = new HashSet<string>();

        public RibbonController(FenraTraAddIn addIn)
        {
            _addIn = addIn;
            _connectionPointController = new ConnectionPointController(this);
            // Subscribing in the constructor means OnCommand can arrive from here until Dispose;
            // the cast inside AdviseSink requires AddInEx to be a connection point container.
            _connectionPointController.AdviseSink<ISEAddInEvents>(addIn.AddInEx);
        }

        /// <summary>Adds the buttons (with their flyout buttons) of every ribbon whose environment list holds this environment.</summary>
        public void AddFenraTraRibbon(Guid environmentCategory, bool firstTime)
        {
            string envCatID = environmentCategory.ToRegistryString();
            foreach (var addinGUI in FenraTraAddIn.FenraTraGUIModel.FenraTraGUIDescriptions)
            {
                // ToRegistryString yields the upper-case braced GUID and the ribbon's text is
                // upper-cased too, so case is ignored; a ribbon string listing several
                // environments matches each of them, and a ribbon without one is skipped.
                foreach (var ribbon in addinGUI.Value.CommandDefinition.Ribbondefinition.RibbonCollection
                                                    .Where(x => x.environment != null && x.environment.ToUpper().Contains(envCatID)))
                {
                    foreach (var group in ribbon.Groups)
                    {
                        foreach (var button in group.Buttons)
                        {
                            AddCommand(envCatID, button);
                            foreach (var flyoutButton in button.FlyoutButtons.FlyoutButtonCollection)
                                AddCommand(envCatID, flyoutButton);
                        }
                    }
                }
            }
        }

        private void AddCommand(string envCatID, BrileTia.FenraTraAddinGUI.Button button)
        {
            // HashSet.Add returns false for a present key, so a repeated call for the same
            // environment, or a second button with the same id there, adds nothing.
            if (!_addedCommands.Add(envCatID + "|" + button.id)) return;
            // Example: caption "Save" with tooltip "Saves the part" gives "Save\nSaves the part";
            // an empty tooltip leaves the caption alone.
            string caption = string.IsNullOrEmpty(button.tooltip) ? button.caption : button.caption + "\n" + button.tooltip;
            // The returned id is stored on the shared button object, so adding one button in two
            // environments keeps the later call's id.
            button.InternApplicationCommandID = _addIn.AddInEx2.AddCommand(envCatID, caption, button.id);
        }

        public void OnCommand(int CommandID)
        {
            _addIn.OnFenraTraCommandClick(CommandID);
        }

        public void Dispose()
        {
            _connectionPointController.UnadviseAllSinks();
            _addedCommands.Clear();
        }
    }

    /// <summary>The WinForms control that an edge bar page shows; it holds one edge bar control (IXPlmActiveXCtrl).</summary>
    public class EdgeBarControl : UserControl
    {
        public void SetFenraTraEdgeBarControl(IXPlmActiveXCtrl control)
        {
            // Clearing first keeps at most one child, the one GetFenraTraEdgeBarControl reads as
            // Controls[0].
            Controls.Clear();
            var child = (Control)control;
            child.Dock = DockStyle.Fill;
            Controls.Add(child);
        }

        public IXPlmActiveXCtrl GetFenraTraEdgeBarControl()
        {
            return Controls.Count > 0 ? Controls[0] as IXPlmActiveXCtrl : null;
        }
    }

    /// <summary>An edge bar page that Solid Edge made for a document (its window handle) with the control placed in it.</summary>
    public class EdgeBarPage : IDisposable
    {
        [DllImport("user32.dll")]
        private static extern IntPtr SetParent(IntPtr hWndChild, IntPtr hWndNewParent);

        public EdgeBarPage(int hWnd, SolidEdgeDocument document, EdgeBarControl control, string pageIdentifier, int index)
        {
            Handle = new IntPtr(hWnd);
            Control = control;
            PageIdentifier = pageIdentifier;
            Control.Dock = DockStyle.Fill;
            // FromHandle finds a Control only for a WinForms window of this process, which then
            // gets the control as a child; otherwise, on Windows NT, SetParent re-parents the
            // control's native window (reading Control.Handle creates it).
            Control window = System.Windows.Forms.Control.FromHandle(Handle);
            if (window != null)
                window.Controls.Add(Control);
            else if (System.Environment.OSVersion.Platform == PlatformID.Win32NT)
                SetParent(Control.Handle, Handle);
        }

        public IntPtr Handle { get; }
        public EdgeBarControl Control { get; }
        public string PageIdentifier { get; }

        public void Dispose()
        {
            Control.Dispose();
        }
    }

    /// <summary>What the add-in's COM registration writes.</summary>
    public class RegistrationSettings
    {
        public RegistrationSettings(Type type)
        {
            Type = type;
        }

        public Type Type { get; }
        public Guid[] ImplementedCategories { get; set; } = new Guid[0];
        public bool Enabled { get; set; } = true;
        public List<Guid> Environments { get; } = new List<Guid>();
        public Dictionary<CultureInfo, string> Titles { get; } = new Dictionary<CultureInfo, string>();
        public Dictionary<CultureInfo, string> Summaries { get; } = new Dictionary<CultureInfo, string>();
    }
}
