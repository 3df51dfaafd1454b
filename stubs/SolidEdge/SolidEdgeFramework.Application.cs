// Stand-in for the Solid Edge CAD system's interop (SolidEdgeFramework), not the real product: a plain application with environments,
// documents opened from files on disk, add-ins loaded by ProgId, commands, a shortcut menu and the file dialogs.
// Members marked "Stand-in" play the user (click a command, open the shortcut menu, ...) for examples and tests.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;

namespace SolidEdgeFramework
{
    /// <summary>Environment category ids (EnvCatID) as OnConnectToEnvironment receives them.</summary>
    public static class EnvironmentCategories
    {
        public const string Application = "{26618394-09D6-11D1-BA07-080036230602}";
        public const string Part = "{BAD41B8D-18FF-42C9-9611-8A00E6921AE8}";
        public const string SheetMetal = "{97CD96C7-DE5C-4ACF-B95A-6D6F1F181168}";
        public const string Assembly = "{4B7BC224-A54D-4955-8625-9A2CEA6F2A61}";
        public const string Draft = "{AD0BA4B7-53D2-46B8-BDFA-4EE50C047A10}";
    }

    public class Environment
    {
        internal Environment(string name, string catId)
        {
            Name = name;
            CATID = catId;
        }

        public string Name { get; }
        public string CATID { get; }
    }

    public class Environments : IEnumerable
    {
        private readonly List<Environment> _items;

        internal Environments()
        {
            _items = new List<Environment>
            {
                new Environment("Application", EnvironmentCategories.Application),
                new Environment("Part", EnvironmentCategories.Part),
                new Environment("SheetMetal", EnvironmentCategories.SheetMetal),
                new Environment("Assembly", EnvironmentCategories.Assembly),
                new Environment("Detail", EnvironmentCategories.Draft)
            };
        }

        /// <summary>By 1-based index, by name or by CATID.</summary>
        public Environment Item(object Index)
        {
            if (Index is int i) return _items[i - 1];
            string key = Convert.ToString(Index);
            Environment env = _items.FirstOrDefault(e => string.Equals(e.Name, key, StringComparison.OrdinalIgnoreCase)
                                                          || string.Equals(e.CATID, key, StringComparison.OrdinalIgnoreCase)
                                                          || string.Equals(e.CATID.Trim('{', '}'), key, StringComparison.OrdinalIgnoreCase));
            if (env == null) throw new ArgumentException("Unknown environment " + key);
            return env;
        }

        public IEnumerator GetEnumerator() => _items.GetEnumerator();
    }

    /// <summary>A command that an add-in added to an environment (ISEAddInEx2.AddCommand).</summary>
    public class Command
    {
        internal Command(AddIn addIn, string envCatId, string caption, int commandId, int applicationCommandId)
        {
            AddIn = addIn;
            EnvironmentCatID = envCatId;
            Caption = caption;
            CommandID = commandId;
            ApplicationCommandID = applicationCommandId;
        }

        public AddIn AddIn { get; }
        public string EnvironmentCatID { get; }
        public string Caption { get; }
        /// <summary>The add-in's own id, which ISEAddInEvents.OnCommand receives.</summary>
        public int CommandID { get; }
        /// <summary>The application's id, which AddCommand returns and Before/AfterCommandRun receive.</summary>
        public int ApplicationCommandID { get; }
    }

    /// <summary>The Solid Edge application. Creating one starts it; Quit ends it.</summary>
    [ProgId("SolidEdge.Application")]
    public class Application : EventSource, SolidEdge.Framework.Interop.Application
    {
        private Environment _environment;
        private int _nextCommandId = 40001;

        public Application()
            : base(typeof(ISEApplicationEvents), typeof(ISEFileUIEvents), typeof(ISEShortCutMenuEvents))
        {
            Environments = new Environments();
            Documents = new Documents(this);
            AddIns = new AddIns();
            _environment = Environments.Item("Application");
            Active = this;
        }

        /// <summary>Stand-in: the running application (what the running-object table would give), or null.</summary>
        public static Application Active { get; private set; }

        /// <summary>Stand-in: the running application, started if none runs.</summary>
        public static Application Start() => Active ?? new Application();

        public string Version => "1.0.0.0";
        public bool DisplayAlerts { get; set; } = true;
        public Documents Documents { get; }
        public AddIns AddIns { get; }
        public Environments Environments { get; }
        public SolidEdgeDocument ActiveDocument => Documents.ActiveDocument;

        /// <summary>Stand-in: the active environment object.</summary>
        public Environment CurrentEnvironment => _environment;

        /// <summary>Stand-in: the commands that the add-ins added.</summary>
        public List<Command> Commands { get; } = new List<Command>();

        /// <summary>
        /// Stand-in: loads the add-in whose class has this [ProgId] (or full name) from the loaded assemblies or
        /// the assemblies in the program's folder and this assembly's folder, and connects it (OnConnection, then OnConnectToEnvironment for
        /// the active environment). An add-in already loaded is connected again if it was disconnected.
        /// </summary>
        public AddIn LoadAddIn(string progId)
        {
            AddIn addIn = AddIns.Find(progId);
            if (addIn == null)
            {
                Type type = FindType(progId);
                if (type == null) throw new COMException("Add-in not found: " + progId, unchecked((int)0x800401F3));
                if (!typeof(ISolidEdgeAddIn).IsAssignableFrom(type)) throw new InvalidCastException(progId + " is not a Solid Edge add-in");
                addIn = new AddIn(this, progId, (ISolidEdgeAddIn)Activator.CreateInstance(type));
                AddIns.Register(addIn);
            }
            addIn.Connect = true;
            return addIn;
        }

        /// <summary>Ends the application: BeforeQuit, closes the documents without saving, disconnects the add-ins.</summary>
        public void Quit()
        {
            Raise<ISEApplicationEvents>(s => s.BeforeQuit());
            Documents.Close();
            foreach (AddIn addIn in AddIns.Cast<AddIn>().ToList())
                addIn.Disconnect(SeDisconnectMode.seDisconnectAtShutdown);
            if (Active == this) Active = null;
        }

        /// <summary>Stand-in: makes an environment (name or CATID) the active one.</summary>
        public void ActivateEnvironment(string nameOrCatId) => SetEnvironment(Environments.Item(nameOrCatId));

        /// <summary>Stand-in: clicks the command with this caption (of the active environment first); returns its application command id.</summary>
        public int ClickCommand(string caption)
        {
            Command command = Commands.Where(c => CaptionMatches(c.Caption, caption))
                                      .OrderBy(c => string.Equals(c.EnvironmentCatID, _environment.CATID, StringComparison.OrdinalIgnoreCase) ? 0 : 1)
                                      .FirstOrDefault();
            if (command == null) throw new ArgumentException("No command with caption " + caption);
            RunCommand(command.ApplicationCommandID);
            return command.ApplicationCommandID;
        }

        /// <summary>Stand-in: runs a command by the application command id (as a shortcut menu item gives it).</summary>
        public void RunCommand(int applicationCommandId)
        {
            Command command = Commands.FirstOrDefault(c => c.ApplicationCommandID == applicationCommandId);
            if (command == null) throw new ArgumentException("No command with id " + applicationCommandId);
            Raise<ISEApplicationEvents>(s => s.BeforeCommandRun(applicationCommandId));
            command.AddIn.Raise<ISEAddInEvents>(s => s.OnCommand(command.CommandID));
            Raise<ISEApplicationEvents>(s => s.AfterCommandRun(applicationCommandId));
        }

        /// <summary>Stand-in: opens the shortcut menu in the active environment; returns the items (caption, command id) that the add-ins build.</summary>
        public List<KeyValuePair<string, int>> ShowShortcutMenu(ShortCutMenuContextConstants context, object graphic = null)
        {
            var items = new List<KeyValuePair<string, int>>();
            foreach (ISEShortCutMenuEvents sink in Sinks<ISEShortCutMenuEvents>())
            {
                Array strings, ids;
                sink.BuildMenu(_environment.CATID, context, graphic, out strings, out ids);
                for (int i = 0; strings != null && i < strings.Length; i++)
                    items.Add(new KeyValuePair<string, int>(Convert.ToString(strings.GetValue(i)), Convert.ToInt32(ids.GetValue(i))));
            }
            return items;
        }

        private delegate void FileUICall(ISEFileUIEvents sink, out string fileName, out string appendToTitle);

        /// <summary>Stand-in: File New. True when an add-in answered (its file name and title); false when Solid Edge would show its own dialog.</summary>
        public bool FileNewUI(out string Filename, out string AppendToTitle) =>
            FileUI((ISEFileUIEvents s, out string f, out string a) => s.OnFileNewUI(out f, out a), out Filename, out AppendToTitle);

        /// <summary>Stand-in: File Open, as FileNewUI.</summary>
        public bool FileOpenUI(out string Filename, out string AppendToTitle) =>
            FileUI((ISEFileUIEvents s, out string f, out string a) => s.OnFileOpenUI(out f, out a), out Filename, out AppendToTitle);

        /// <summary>Stand-in: File Save As, as FileNewUI (a null file name means cancelled).</summary>
        public bool FileSaveAsUI(out string Filename, out string AppendToTitle) =>
            FileUI((ISEFileUIEvents s, out string f, out string a) => s.OnFileSaveAsUI(out f, out a), out Filename, out AppendToTitle);

        private bool FileUI(FileUICall call, out string fileName, out string appendToTitle)
        {
            foreach (ISEFileUIEvents sink in Sinks<ISEFileUIEvents>())
            {
                try
                {
                    call(sink, out fileName, out appendToTitle);
                    return true;
                }
                catch (NotImplementedException)
                {
                }
            }
            fileName = null;
            appendToTitle = null;
            return false;
        }

        internal int NewCommandId() => _nextCommandId++;

        internal void SetEnvironment(Environment environment)
        {
            if (environment == _environment) return;
            Environment old = _environment;
            Raise<ISEApplicationEvents>(s => s.BeforeEnvironmentDeactivate(old));
            _environment = environment;
            foreach (AddIn addIn in AddIns.Cast<AddIn>().Where(a => a.Connect).ToList())
                addIn.EnterEnvironment(environment);
            Raise<ISEApplicationEvents>(s => s.AfterEnvironmentActivate(environment));
        }

        internal Environment EnvironmentOf(SolidEdgeDocument document)
        {
            if (document == null) return Environments.Item("Application");
            switch (document.Type)
            {
                case DocumentTypeConstants.igPartDocument: return Environments.Item("Part");
                case DocumentTypeConstants.igSheetMetalDocument: return Environments.Item("SheetMetal");
                case DocumentTypeConstants.igAssemblyDocument: return Environments.Item("Assembly");
                case DocumentTypeConstants.igDraftDocument: return Environments.Item("Detail");
                default: return Environments.Item("Application");
            }
        }

        private static bool CaptionMatches(string caption, string wanted) =>
            caption == wanted || (caption ?? "").Split('\n').Contains(wanted);

        private Type FindType(string progId)
        {
            foreach (Assembly assembly in AppDomain.CurrentDomain.GetAssemblies())
            {
                Type t = FindType(assembly, progId);
                if (t != null) return t;
            }
            var folders = new List<string> { AppDomain.CurrentDomain.BaseDirectory, Path.GetDirectoryName(typeof(Application).Assembly.Location) };
            var loaded = new HashSet<string>(AppDomain.CurrentDomain.GetAssemblies().Select(a => a.GetName().Name), StringComparer.OrdinalIgnoreCase);
            foreach (string folder in folders.Where(Directory.Exists).Distinct())
            {
                foreach (string file in Directory.GetFiles(folder, "*.dll").Concat(Directory.GetFiles(folder, "*.exe")))
                {
                    try
                    {
                        if (loaded.Contains(AssemblyName.GetAssemblyName(file).Name)) continue;
                        Assembly assembly = Assembly.LoadFrom(file);
                        loaded.Add(assembly.GetName().Name);
                        Type t = FindType(assembly, progId);
                        if (t != null) return t;
                    }
                    catch (Exception)
                    {
                        // not a .NET assembly, or one that does not load here
                    }
                }
            }
            return null;
        }

        private static Type FindType(Assembly assembly, string progId)
        {
            Type[] types;
            try { types = assembly.GetTypes(); }
            catch (ReflectionTypeLoadException ex) { types = ex.Types.Where(t => t != null).ToArray(); }
            catch (Exception) { return null; }
            foreach (Type t in types)
            {
                try
                {
                    if (!t.IsClass || t.IsAbstract) continue;
                    var attr = (ProgIdAttribute)Attribute.GetCustomAttribute(t, typeof(ProgIdAttribute), false);
                    if ((attr != null && string.Equals(attr.Value, progId, StringComparison.OrdinalIgnoreCase)) || t.FullName == progId)
                        return t;
                }
                catch (Exception)
                {
                    // a type whose attributes do not load here
                }
            }
            return null;
        }
    }
}
