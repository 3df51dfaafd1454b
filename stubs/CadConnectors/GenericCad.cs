// Stands in for a CAD connector of any other CAD system (here ProgId FenraTraGenericConnector.CGenericConnector)
// and its add-in, which 005_GaltaRia reaches through GetAddinObject(AddinProgID).RunMacro2.
using System;
using System.Runtime.InteropServices;
using XPlmComDataTypes;

namespace FenraTraGenericConnector
{
    [ProgId("FenraTraGenericConnector.CGenericConnector")]
    public class CGenericConnector
    {
        /// <summary>The add-in of that ProgId, null when the CAD program has none of that name.</summary>
        public object GetAddinObject(string progId) =>
            string.Equals(progId, "FenraTraGenericConnector.CGenericAddIn", StringComparison.OrdinalIgnoreCase) ? new CGenericAddIn() : null;
    }

    [ProgId("FenraTraGenericConnector.CGenericAddIn")]
    public class CGenericAddIn
    {
        public void RunMacro2(string scriptEngineProgId, string methodName, IParameterList pInput, IParameterList pOutput) =>
            CadConnectors.CadSide.RunMacro("GenericCAD", scriptEngineProgId, methodName, pInput, pOutput);
    }
}
