/*
 * Provides the shared test setup for the VallaRo tests: one local web server, the repository's
 * config folder as root, a licensed connector, a COM script engine, and builders for connector
 * input documents. xUnit creates a single Server for the "web" collection through WebCollection
 * and disposes it after the last test of that collection. Computing ConfigDir also points
 * fenraTraRootDir at the config folder. The Docs helpers build the FenraTraHeader, structures,
 * fields and parent/child documents that the tests pass to the connector, and Value reads results
 * back out of them.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using WebServer;
using XPlmComDataTypes;
using Xunit;

namespace VallaRo.Tests
{
    /// <summary>One local web server for all tests; the root folder is the repository's config/.</summary>
    public sealed class Server : IDisposable
    {
        /// <summary>
        /// FindConfig runs when this static field is initialised, and it sets fenraTraRootDir as it
        /// does so. Tests that change the variable restore it to this value.
        /// </summary>
        public static readonly string ConfigDir = FindConfig();

        public LocalWebServer Web { get; } = new LocalWebServer();

        static string FindConfig()
        {
            var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
            // The search goes up from the test binaries until a folder holds FenraTra.sln. The
            // config folder is looked for in that folder.
            while (!File.Exists(Path.Combine(dir.FullName, "FenraTra.sln")))
                dir = dir.Parent;
            string config = Path.Combine(dir.FullName, "config");
            Environment.SetEnvironmentVariable("fenraTraRootDir", config);
            return config;
        }

        public void Dispose() => Web.Dispose();
    }

    [CollectionDefinition("web")]
    public class WebCollection : ICollectionFixture<Server> { }

    /// <summary>A connector that a licence key guards, as the derived connectors are.</summary>
    public class LicensedConnector : FenraTraConnector
    {
        /// <summary>
        /// Any Invoke on this connector is refused by the licence server, with an
        /// UnauthorizedAccessException carrying "Licence refused".
        /// </summary>
        public LicensedConnector() { LicenseKey = "KEY-0001"; }
    }

    /// <summary>The script engine that the remote host runs for /runmacro and /runmacro2.</summary>
    [ComVisible(true)]
    [ProgId("VallaRoTests.EchoEngine")]
    public class EchoEngine
    {
        /// <summary>
        /// For "Fail" this throws, and the remote call then returns status 500 with this text. Any
        /// other method name writes "methodName:TEXT" into Result, where Text comes from the input
        /// upper-cased.
        /// </summary>
        public void RunMacro(string methodName, ref IParameterList pInput, ref IParameterList pOutput)
        {
            if (methodName == "Fail")
                throw new InvalidOperationException("macro Fail failed");
            pOutput.FieldCollection.AddField("Result", methodName + ":" + pInput.FieldCollection.getItemByName2("Text").ToUpperInvariant());
        }

        public void RunMacro2(string methodName, ref IXPlmDocument pInput, ref IXPlmDocument pOutput)
        {
            // The result counts only the direct children of the input document.
            pOutput.ParameterList.FieldCollection.AddField("Result", methodName + ":" + pInput.Children.Count);
        }
    }

    /// <summary>Builds the input documents of the connector.</summary>
    internal static class Docs
    {
        /// <summary>
        /// Each attribute string is split at its first '=', so every string must contain one. For
        /// example, "XType=Int64" adds the attribute XType with the value Int64.
        /// </summary>
        public static IField F(string name, object value, params string[] attrs)
        {
            IField f = new CFieldClass { Name = name, Value = value };
            foreach (var a in attrs)
                f.Attributes.AddField(a.Substring(0, a.IndexOf('=')), a.Substring(a.IndexOf('=') + 1));
            return f;
        }

        public static IStructure S(string name, params IField[] fields)
        {
            IStructure s = new CStructureClass { Name = name };
            foreach (var f in fields)
                s.FieldCollection.Add(f);
            return s;
        }

        /// <summary>A FenraTraHeader for GenericInvocation; pairs "name=value" replace or add fields, "name=" with
        /// nothing after it removes the field.</summary>
        public static IStructure Header(string baseUrl, params string[] pairs)
        {
            // These defaults make a valid GET of "parts" with a JSON payload and header
            // authentication. The tests change single fields from here.
            var header = S("FenraTraHeader",
                F("functionmodule", "GenericInvocation"), F("HTTP_AuthenticationType", "HEADER"), F("HTTP_PayloadType", "JSON"),
                F("HTTP_Method", "GET"), F("HTTP_BaseURL", baseUrl), F("HTTP_Endpoint", "parts"), F("BulkSupport", "false"));
            foreach (var p in pairs)
            {
                // Only the first '=' splits the pair, so a value such as a URL may contain further
                // '=' characters.
                string name = p.Substring(0, p.IndexOf('=')), value = p.Substring(p.IndexOf('=') + 1);
                // The old field is always removed first. A replaced field is then added again at
                // the end of the collection, not in its old place.
                header.FieldCollection.RemoveByName(name);
                if (value.Length > 0)
                    header.FieldCollection.AddField(name, value);
            }
            return header;
        }

        public static IXPlmDocument Doc(params IStructure[] structures)
        {
            // Every document gets its own new parameter list, and the structures are added in the
            // given order.
            IXPlmDocument d = new CXPlmDocumentClass { ParameterList = new CParameterListClass() };
            foreach (var s in structures)
                d.ParameterList.StructureCollection.Add(s);
            return d;
        }

        public static IXPlmDocument Request(IStructure header, params IXPlmDocument[] children)
        {
            // The header is the parent's only structure. The children are added in order, and
            // Invoke reports progress for them by index from 0.
            var doc = Doc(header);
            foreach (var c in children)
                doc.Children.Add(c);
            return doc;
        }

        public static string Value(IXPlmDocument doc, string structure, string field) =>
            doc.ParameterList.getStructure(structure).FieldCollection.getItemByName2(field);
    }
}
