using System.Runtime.InteropServices;
using XPlmComConnector;
using XPlmComDataTypes;

namespace XPlmComService
{
    /// <summary>The global service: runs a script engine's macro and holds a field collection for its callers.</summary>
    public interface IGlobalService
    {
        IFieldCollection FieldCollection { get; set; }
        void RunMacro(string progId, string methodName, ref IParameterList pInput, ref IParameterList pOutput);
    }

    /// <summary>
    /// The global service. RunMacro creates the script engine by its ProgId and calls its RunMacro,
    /// as the connector's utilities do.
    /// </summary>
    public class CGlobalService : IGlobalService
    {
        public IFieldCollection FieldCollection { get; set; }

        public void RunMacro(string progId, string methodName, ref IParameterList pInput, ref IParameterList pOutput)
        {
            IXPlmUtilities utilities = new CXPlmUtilitiesClass();
            utilities.RunMacro(progId, methodName, ref pInput, ref pOutput);
        }
    }

    /// <summary>The creatable class of the global service.</summary>
    [ProgId("XPlmComService.CGlobalService")]
    public class CGlobalServiceClass : CGlobalService { }
}
