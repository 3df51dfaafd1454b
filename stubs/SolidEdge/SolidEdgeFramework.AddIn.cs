// Stand-in for the Solid Edge CAD system's interop (SolidEdgeFramework), not the real product: the add-ins that the application loaded,
// the AddIn object that an add-in receives in OnConnection (commands, edge bar pages, events).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace SolidEdgeFramework
{
    public class AddIns : IEnumerable
    {
        private readonly List<AddIn> _items = new List<AddIn>();

        public IEnumerator GetEnumerator() => _items.GetEnumerator();

        internal AddIn Find(string key) =>
            _items.FirstOrDefault(a => string.Equals(a.ProgID, key, StringComparison.OrdinalIgnoreCase)
                                       || string.Equals(a.GUID, key, StringComparison.OrdinalIgnoreCase)
                                       || string.Equals(a.GUID.Trim('{', '}'), key, StringComparison.OrdinalIgnoreCase));

        internal void Register(AddIn addIn) => _items.Add(addIn);
    }

    /// <summary>An edge bar page that an add-in added (stand-in record); Window is the page's window (a WinForms panel when one can be made).</summary>
    public class EdgeBarPageEntry
    {
        public object Document { get; internal set; }
        public string Tooltip { get; internal set; }
        public int Handle { get; internal set; }
        public System.Windows.Forms.Control Window { get; internal set; }
    }

    /// <summary>The AddIn object: Solid Edge's side of one add-in. Events: ISEAddInEvents (commands), ISEAddInEdgeBarEventsEx.</summary>
    public class AddIn : EventSource, ISEAddInEx2, ISolidEdgeBarEx, ISolidEdgeBarEx2
    {
        private static int _nextFakeHandle = 0x1000;
        private readonly HashSet<string> _enteredEnvironments = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        private bool _connected;

        internal AddIn(Application application, string progId, ISolidEdgeAddIn instance)
            : base(typeof(ISEAddInEvents), typeof(ISEAddInEdgeBarEventsEx))
        {
            Application = application;
            ProgID = progId;
            Instance = instance;
            GUID = instance.GetType().GUID.ToString("B").ToUpperInvariant();
        }

        public Application Application { get; }
        public string ProgID { get; }
        public string GUID { get; }
        /// <summary>The automation object that the add-in hands out (set by the add-in in OnConnection).</summary>
        public object Object { get; set; }
        public string Description { get; set; } = string.Empty;
        public int GuiVersion { get; set; }

        /// <summary>Stand-in: the add-in's own object (its ISolidEdgeAddIn).</summary>
        public ISolidEdgeAddIn Instance { get; }

        /// <summary>Stand-in: the edge bar pages that the add-in added and has not removed.</summary>
        public List<EdgeBarPageEntry> EdgeBarPages { get; } = new List<EdgeBarPageEntry>();

        /// <summary>True while connected; setting it connects (OnConnection, OnConnectToEnvironment) or disconnects (OnDisconnection).</summary>
        public bool Connect
        {
            get { return _connected; }
            set
            {
                if (value == _connected) return;
                if (value)
                {
                    _connected = true;
                    Instance.OnConnection(Application, SeConnectMode.seConnectByUser, this);
                    EnterEnvironment(Application.CurrentEnvironment);
                }
                else Disconnect(SeDisconnectMode.seDisconnectByUser);
            }
        }

        public int AddCommand(string EnvCatID, string CmdName, int CommandID)
        {
            var command = new Command(this, EnvCatID, CmdName, CommandID, Application.NewCommandId());
            Application.Commands.Add(command);
            return command.ApplicationCommandID;
        }

        public int AddPageEx(object theDocument, string ResourceFilename, int nBitmapID, string Tooltip, int Options) =>
            AddPageEx2(theDocument, ResourceFilename, EdgeBarPages.Count + 1, nBitmapID, Tooltip, Tooltip, Tooltip, Options, null, null, null);

        public int AddPageEx2(object theDocument, string ResourceFilename, int Index, int nBitmapID, string Tooltip, string Title, string Caption, int Options, object Reserved1, object Reserved2, object Reserved3)
        {
            var page = new EdgeBarPageEntry { Document = theDocument, Tooltip = Tooltip };
            try
            {
                page.Window = new System.Windows.Forms.Panel { Text = Caption };
                page.Handle = page.Window.Handle.ToInt32();
            }
            catch (Exception)
            {
                // no window system here: the page gets a handle of its own
                page.Window = null;
                page.Handle = _nextFakeHandle++;
            }
            EdgeBarPages.Add(page);
            return page.Handle;
        }

        public void RemovePage(object theDocument, int hWnd, int Options)
        {
            EdgeBarPageEntry page = EdgeBarPages.FirstOrDefault(p => p.Handle == hWnd && p.Document == theDocument);
            if (page == null) return;
            EdgeBarPages.Remove(page);
            page.Window?.Dispose();
        }

        internal void EnterEnvironment(Environment environment)
        {
            if (!_connected || !_enteredEnvironments.Add(environment.CATID)) return;
            Instance.OnConnectToEnvironment(environment.CATID, environment, true);
        }

        internal void Disconnect(SeDisconnectMode mode)
        {
            if (!_connected) return;
            _connected = false;
            _enteredEnvironments.Clear();
            Application.Commands.RemoveAll(c => c.AddIn == this);
            Instance.OnDisconnection(mode);
        }
    }
}
