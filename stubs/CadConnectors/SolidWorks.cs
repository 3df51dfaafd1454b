// Stands in for the SolidWorks connector (ProgId FenraTraComSolidWorksConnector.CSolidWorks) and the
// SolidWorks program behind it, which 005_GaltaRia creates by ProgId: the program's loaded add-ins by
// class id, and a suite add-in that SolidWorks loads from its registered assembly.
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using XPlmComDataTypes;

namespace FenraTraComSolidWorksConnector
{
    [ProgId("FenraTraComSolidWorksConnector.CSolidWorks")]
    public class CSolidWorks
    {
        // One SolidWorks session per process: its add-ins by class id ("{GUID}").
        private static readonly Dictionary<string, object> s_addins = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        /// <summary>The suite's set-up registers its add-in; this stand-in does so where it finds it unregistered.</summary>
        public CSolidWorks()
        {
            using (RegistryKey key = Registry.ClassesRoot.OpenSubKey(@"FenraTraComSolidWorksConnector.CSolidWorksAddIn\CLSID"))
                if (key == null) CSolidWorksAddIn.RegisterFunction(typeof(CSolidWorksAddIn));
        }

        /// <summary>The loaded add-in of that class id, null when it is not loaded.</summary>
        public object GetAddinObject(string classId)
        {
            lock (s_addins)
                return classId != null && s_addins.TryGetValue(classId, out object addin) ? addin : null;
        }

        /// <summary>Loads the add-ins (classes with a Guid and a RunMacro method) of the assembly at that path.</summary>
        public bool LoadAddins2(string dllPath)
        {
            bool loaded = false;
            foreach (Type t in Assembly.LoadFrom(dllPath).GetExportedTypes())
            {
                if (t.IsAbstract || t.GetMethod("RunMacro") == null || t.GetConstructor(Type.EmptyTypes) == null) continue;
                var guid = (GuidAttribute)Attribute.GetCustomAttribute(t, typeof(GuidAttribute));
                if (guid == null) continue;
                lock (s_addins) s_addins["{" + guid.Value + "}"] = Activator.CreateInstance(t);
                loaded = true;
            }
            return loaded;
        }
    }

    /// <summary>The suite's add-in inside SolidWorks.</summary>
    [ComVisible(true)]
    [Guid("6F1A2C3D-4B5E-4F60-8A7B-9C0D1E2F3A4B")]
    [ProgId("FenraTraComSolidWorksConnector.CSolidWorksAddIn")]
    public class CSolidWorksAddIn
    {
        public void RunMacro(string scriptEngineProgId, string methodName, IParameterList pInput, IParameterList pOutput) =>
            CadConnectors.CadSide.RunMacro("SolidWorks", scriptEngineProgId, methodName, pInput, pOutput);

        /// <summary>
        /// Writes the keys that COM registration of the add-in writes: the ProgId's class id, and the
        /// class id's in-process server (mscoree.dll with the assembly's CodeBase, "file:///" and the path).
        /// </summary>
        [ComRegisterFunction]
        public static void RegisterFunction(Type t)
        {
            string clsid = "{" + t.GUID.ToString().ToUpperInvariant() + "}";
            string progId = ((ProgIdAttribute)Attribute.GetCustomAttribute(t, typeof(ProgIdAttribute))).Value;
            using (RegistryKey key = Registry.ClassesRoot.CreateSubKey(progId + @"\CLSID"))
                key.SetValue("", clsid);
            using (RegistryKey key = Registry.ClassesRoot.CreateSubKey(@"CLSID\" + clsid + @"\InProcServer32"))
            {
                key.SetValue("", "mscoree.dll");
                key.SetValue("CodeBase", "file:///" + t.Assembly.Location.Replace('\\', '/'));
            }
        }
    }
}
