// Stands in for the CAD side of the suite's CAD connectors (the add-ins inside SolidWorks, AutoCAD and
// other CAD programs): it runs a script-engine macro through the connector's utilities, as the add-in
// in the CAD program does, and reports the call on the console.
using System;
using XPlmComConnector;
using XPlmComDataTypes;

namespace CadConnectors
{
    internal static class CadSide
    {
        internal static void RunMacro(string cad, string scriptEngineProgId, string methodName, IParameterList pInput, IParameterList pOutput)
        {
            Console.WriteLine($"[{cad}] runs macro {methodName} of {scriptEngineProgId}");
            IXPlmUtilities utilities = new CXPlmUtilitiesClass();
            utilities.RunMacro(scriptEngineProgId, methodName, ref pInput, ref pOutput);
            Console.WriteLine($"[{cad}] macro {methodName} done; input after the macro:");
            Console.WriteLine(pInput?.FieldCollection?.toString());
        }
    }
}
