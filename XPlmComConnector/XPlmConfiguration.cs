/*
 * Loads the suite's settings from two XML files under one root folder and serves them to the
 * connector. RootDir picks the folder, and XmlFile maps suite-style names into it. Read parses the
 * properties into an ordered name/value list and the messages into a case-insensitive table. Both
 * live in static fields behind one lock. The getters load them on first use through EnsureRead,
 * and a later Read replaces both at once.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Xml;

namespace XPlmComConnector
{
    /// <summary>
    /// The run-time configuration under one root folder:
    /// &lt;root&gt;/xml/plm.xml holds the properties (&lt;Properties&gt;&lt;Property Name="..."&gt;value&lt;/Property&gt;...),
    /// &lt;root&gt;/xml/messages.xml the messages (&lt;Messages&gt;&lt;Message Id="..."&gt;text&lt;/Message&gt;...),
    /// &lt;root&gt;/xml/ the transaction files. One copy per process, as the suite's connector is one.
    /// </summary>
    internal static class XPlmConfiguration
    {
        internal const string RootDirVariable = "fenraTraRootDir";
        internal const string PropertiesFile = "plm.xml";
        internal const string MessagesFile = "messages.xml";

        private static readonly object s_lock = new object();
        private static List<KeyValuePair<string, string>> s_properties;
        private static Dictionary<string, string> s_messages;

        internal static string RootDir
        {
            get
            {
                // The environment variable wins unless it is blank. Otherwise the entry program's
                // folder is used, or the application base folder when there is no entry assembly.
                string root = Environment.GetEnvironmentVariable(RootDirVariable);
                if (string.IsNullOrWhiteSpace(root))
                {
                    Assembly entry = Assembly.GetEntryAssembly();
                    root = entry != null && !string.IsNullOrEmpty(entry.Location)
                        ? Path.GetDirectoryName(entry.Location)
                        : AppDomain.CurrentDomain.BaseDirectory;
                }
                // Trailing separators are cut, so "C:\suite\" becomes "C:\suite".
                return root.TrimEnd('\\', '/');
            }
        }

        /// <summary>A path as the suite writes it (backslashes) in the form of this system.</summary>
        internal static string MapPath(string path)
        {
            // On any system but Windows each backslash becomes the local separator, so "xml\a.xml"
            // turns into "xml/a.xml".
            if (path == null || Path.DirectorySeparatorChar == '\\') return path;
            return path.Replace('\\', Path.DirectorySeparatorChar);
        }

        /// <summary>A file name relative to &lt;root&gt;/xml, or a full path as it is.</summary>
        internal static string XmlFile(string fileName)
        {
            string mapped = MapPath(fileName);
            // A relative name such as "trans.xml" resolves to <root>/xml/trans.xml.
            return Path.IsPathRooted(mapped) ? mapped : Path.Combine(RootDir, "xml", mapped);
        }

        internal static void Read()
        {
            // Both collections are built first and swapped in together, so readers never see a mix
            // of old and new.
            var properties = new List<KeyValuePair<string, string>>();
            var messages = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            // Properties keep file order and duplicates, so one name may carry several values.
            foreach (XmlElement e in Elements(XmlFile(PropertiesFile), "Property"))
                properties.Add(new KeyValuePair<string, string>(e.GetAttribute("Name"), e.InnerText));
            // A repeated Id keeps the text of its last element.
            foreach (XmlElement e in Elements(XmlFile(MessagesFile), "Message"))
                messages[e.GetAttribute("Id")] = e.InnerText;
            lock (s_lock)
            {
                s_properties = properties;
                s_messages = messages;
            }
        }

        private static IEnumerable<XmlElement> Elements(string file, string name)
        {
            // A missing file yields no elements, which leaves the collections empty.
            if (!File.Exists(file)) yield break;
            var doc = new XmlDocument { PreserveWhitespace = true };
            doc.Load(file);
            foreach (XmlNode n in doc.GetElementsByTagName(name))
                if (n is XmlElement e) yield return e;
        }

        private static void EnsureRead()
        {
            bool read;
            // Read sets both fields together, so a loaded property list means the messages are
            // loaded too.
            lock (s_lock) read = s_properties != null;
            if (!read) Read();
        }

        internal static List<string> GetProperties(string name)
        {
            EnsureRead();
            var values = new List<string>();
            lock (s_lock)
                foreach (KeyValuePair<string, string> p in s_properties)
                    if (string.Equals(p.Key, name, StringComparison.OrdinalIgnoreCase)) values.Add(p.Value);
            return values;
        }

        internal static string GetMessage(string id)
        {
            // An unknown Id comes back as the text itself.
            if (id == null) return "";
            EnsureRead();
            lock (s_lock)
                return s_messages.TryGetValue(id, out string text) ? text : id;
        }
    }
}
