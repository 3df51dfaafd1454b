/*
 * Finds script engines by ProgId through reflection and keeps one instance of each in a
 * case-insensitive cache, guarded by locking on the cache itself. It also calls the engines'
 * methods late bound. On a cache miss GetEngine asks FindType, which searches the loaded
 * assemblies first. It then loads candidate files from the folders that Folders lists, checking
 * each with the per-assembly FindType. Destroy drops an engine and calls its cleanup, and Invoke
 * rethrows the engine's own exception.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;

namespace XPlmComConnector
{
    /// <summary>
    /// Creates the suite's script engines by ProgId as the COM registry did: a public class whose
    /// [ProgId] attribute or full type name is the ProgId (case ignored), from the loaded assemblies
    /// or else from the assemblies (*.dll, *.exe) in the program's folder and in this library's folder.
    /// Each engine is created once per process and kept until DestroyScriptEngine.
    /// </summary>
    internal static class XPlmScriptEngines
    {
        private static readonly Dictionary<string, object> s_engines = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        internal static object GetEngine(string progId)
        {
            // Search and creation run under the lock, so one ProgId never gets two instances.
            lock (s_engines)
            {
                if (!s_engines.TryGetValue(progId, out object engine))
                {
                    Type type = FindType(progId);
                    if (type == null)
                        throw new COMException($"Cannot create ActiveX component '{progId}'.");
                    engine = Activator.CreateInstance(type);
                    s_engines[progId] = engine;
                }
                return engine;
            }
        }

        internal static void Destroy(string progId)
        {
            object engine;
            lock (s_engines)
            {
                // A null or unknown ProgId does nothing. The engine's Destroy runs after the lock
                // is released, so its cleanup does not block lookups.
                if (progId == null || !s_engines.TryGetValue(progId, out engine)) return;
                s_engines.Remove(progId);
            }
            // Only a public parameterless method named exactly Destroy is called; an engine
            // without one is just forgotten.
            MethodInfo destroy = engine.GetType().GetMethod("Destroy", BindingFlags.Public | BindingFlags.Instance, null, Type.EmptyTypes, null);
            destroy?.Invoke(engine, null);
        }

        /// <summary>Calls engine.method(args) late bound; the ByRef arguments come back in args.</summary>
        internal static void Invoke(object engine, string method, object[] args)
        {
            try
            {
                // InvokeMember writes ByRef results back into args.
                engine.GetType().InvokeMember(method, BindingFlags.InvokeMethod | BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase, null, engine, args);
            }
            catch (TargetInvocationException ex) when (ex.InnerException != null)
            {
                // Rethrowing the inner exception keeps its type and stack trace for the caller.
                ExceptionDispatchInfo.Capture(ex.InnerException).Throw();
            }
        }

        internal static Type FindType(string progId)
        {
            if (string.IsNullOrWhiteSpace(progId)) return null;
            foreach (Assembly a in AppDomain.CurrentDomain.GetAssemblies())
            {
                Type t = FindType(a, progId);
                if (t != null) return t;
            }
            // The assembly named like the ProgId's namespace first, then all others.
            int dot = progId.LastIndexOf('.');
            // For "Suite.Engines.Runner" the preferred file is "Suite.Engines". With no dot past
            // the first character, the whole ProgId is used.
            string preferred = dot > 0 ? progId.Substring(0, dot) : progId;
            var loaded = new HashSet<string>(AppDomain.CurrentDomain.GetAssemblies().Select(a => a.GetName().Name), StringComparer.OrdinalIgnoreCase);
            // OrderBy is stable, so after the preferred file the others keep folder order, with
            // .dll before .exe.
            IEnumerable<string> files = Folders()
                .SelectMany(d => Directory.GetFiles(d, "*.dll").Concat(Directory.GetFiles(d, "*.exe")))
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .OrderBy(f => string.Equals(Path.GetFileNameWithoutExtension(f), preferred, StringComparison.OrdinalIgnoreCase) ? 0 : 1);
            foreach (string file in files)
            {
                Assembly a;
                try
                {
                    // This skips assemblies already searched and a second file with the same
                    // assembly name. Files that are not assemblies throw in GetAssemblyName and
                    // are skipped.
                    string name = AssemblyName.GetAssemblyName(file).Name;
                    if (!loaded.Add(name)) continue;
                    a = Assembly.LoadFrom(file);
                }
                catch (Exception)
                {
                    continue; // not a managed assembly or not loadable here
                }
                Type t = FindType(a, progId);
                if (t != null) return t;
            }
            return null;
        }

        private static IEnumerable<string> Folders()
        {
            // Missing folders are dropped, and duplicates, compared ignoring case, are searched
            // once.
            var folders = new List<string> { AppDomain.CurrentDomain.BaseDirectory };
            string entry = Assembly.GetEntryAssembly()?.Location;
            if (!string.IsNullOrEmpty(entry)) folders.Add(Path.GetDirectoryName(entry));
            folders.Add(Path.GetDirectoryName(typeof(XPlmScriptEngines).Assembly.Location));
            return folders.Where(d => !string.IsNullOrEmpty(d) && Directory.Exists(d))
                .Select(d => Path.GetFullPath(d).TrimEnd(Path.DirectorySeparatorChar))
                .Distinct(StringComparer.OrdinalIgnoreCase);
        }

        private static Type FindType(Assembly assembly, string progId)
        {
            Type[] types;
            try
            {
                // A ReflectionTypeLoadException still carries the types that loaded, with nulls
                // for the rest, so a partly loadable assembly is still searched.
                types = assembly.GetTypes();
            }
            catch (ReflectionTypeLoadException ex)
            {
                types = ex.Types;
            }
            catch (Exception)
            {
                return null;
            }
            Type byName = null;
            foreach (Type t in types)
            {
                if (t == null || !t.IsClass || t.IsAbstract || !t.IsPublic) continue;
                ProgIdAttribute attr;
                try
                {
                    // a type whose members need assemblies that don't load here (WPF under Mono) is skipped
                    if (t.GetConstructor(Type.EmptyTypes) == null) continue;
                    // Inherited ProgId attributes are not considered.
                    attr = (ProgIdAttribute)Attribute.GetCustomAttribute(t, typeof(ProgIdAttribute), false);
                }
                catch (Exception)
                {
                    continue;
                }
                // An attribute match returns at once. The first full-name match among types
                // without the attribute is used only if this assembly has no attribute match.
                if (attr != null && string.Equals(attr.Value, progId, StringComparison.OrdinalIgnoreCase)) return t;
                if (byName == null && attr == null && string.Equals(t.FullName, progId, StringComparison.OrdinalIgnoreCase)) byName = t;
            }
            return byName;
        }
    }
}
