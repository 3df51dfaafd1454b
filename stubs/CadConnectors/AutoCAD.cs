// Stands in for the AutoCAD connector (ProgId FenraTraAutoCADConnector.CAutoCAD) and the AutoCAD program
// behind it, which 005_GaltaRia creates by ProgId: drawings by name, and the command FenraTraReciever
// ("FenraTraReciever", CR, script engine ProgId, CR, method name followed by the parameter-list XML, CR, CR)
// that the suite's add-in in AutoCAD defines.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using XPlmComConnector;
using XPlmComDataTypes;

namespace FenraTraAutoCADConnector
{
    [ProgId("FenraTraAutoCADConnector.CAutoCAD")]
    public class CAutoCAD
    {
        private static readonly List<string> s_drawings = new List<string>();
        private static string s_active;

        public void InitAutoCADNET() { }

        /// <summary>The open drawings (field name and value = drawing name), null when none is open.</summary>
        public IFieldCollection GetOpenDocumentsNET()
        {
            lock (s_drawings)
            {
                if (s_drawings.Count == 0) return null;
                IFieldCollection documents = new CFieldCollectionClass();
                foreach (string d in s_drawings) documents.AddField(d, d);
                return documents;
            }
        }

        public IField CreateDrawingNET(object template)
        {
            lock (s_drawings)
            {
                string name = "Drawing" + (s_drawings.Count + 1) + ".dwg";
                s_drawings.Add(name);
                s_active = name;
                return new CFieldClass { Name = name, Value = name };
            }
        }

        public IField GetActiveDocumentNET()
        {
            lock (s_drawings)
                return s_active == null ? null : new CFieldClass { Name = s_active, Value = s_active };
        }

        public void SendCommandNET(string command, object document)
        {
            string[] parts = command.TrimEnd('\r').Split(new[] { '\r' }, 3);
            if (parts.Length < 3 || parts[0] != "FenraTraReciever")
                throw new ArgumentException("Unknown command: " + parts[0]);
            int xml = parts[2].IndexOf('<');
            string methodName = xml < 0 ? parts[2] : parts[2].Substring(0, xml);
            IXPlmUtilities utilities = new CXPlmUtilitiesClass();
            IParameterList pInput = xml < 0 ? new CParameterListClass() : utilities.GetXmlParameterListFromXMLString3(parts[2].Substring(xml), "Parameter");
            Console.WriteLine($"[AutoCAD] command FenraTraReciever in {document}");
            CadConnectors.CadSide.RunMacro("AutoCAD", parts[1], methodName, pInput, new CParameterListClass());
        }

        public void CloseNET(object document)
        {
            lock (s_drawings)
            {
                s_drawings.Remove(document as string);
                if (s_active == document as string) s_active = s_drawings.Count == 0 ? null : s_drawings[s_drawings.Count - 1];
            }
        }
    }
}
