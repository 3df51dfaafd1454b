using System;
using System.Linq;
using System.Reflection;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using XPlmComDataTypes;

namespace PDMPConnector
{
    /// <summary>The PDM connector as its callers (the PDM script engine) see it.</summary>
    public interface IPDMPConnector
    {
        IXPlmDocument InvokeMethod(IXPlmDocument pInput);
        IParameterList InvokeMethod(IParameterList pInput);
    }

    /// <summary>
    /// Entry of the PDM function module. The field "Function" of the input's parameter list names the
    /// PDMP_* job of <see cref="CFunctionModule"/> (case ignored), which gets the input and gives the result.
    /// The jobs run against the vault that the job PDMP_CONNECT logged into.
    /// </summary>
    [ComVisible(true)]
    [ProgId("PDMPConnector.CPDMPConnector")]
    [ClassInterface(ClassInterfaceType.None)]
    public class CPDMPConnector : IPDMPConnector
    {
        private readonly CFunctionModule m_FunctionModule = new CFunctionModule(new CPDMPUtilities());

        public IXPlmDocument InvokeMethod(IXPlmDocument pInput)
        {
            return (IXPlmDocument)invoke(pInput?.ParameterList, typeof(IXPlmDocument), pInput);
        }

        public IParameterList InvokeMethod(IParameterList pInput)
        {
            return (IParameterList)invoke(pInput, typeof(IParameterList), pInput);
        }

        private object invoke(IParameterList pHead, Type argType, object pInput)
        {
            string functionName = pHead?.FieldCollection?.getItemByName2(CGlobals.XPlmFunctionName);
            if (string.IsNullOrEmpty(functionName))
            {
                throw new ArgumentException(string.Format("the field '{0}' with the name of the PDMP function is missing", CGlobals.XPlmFunctionName));
            }
            MethodInfo method = typeof(CFunctionModule).GetMethods().FirstOrDefault(m =>
                m.Name.StartsWith("PDMP_") && string.Equals(m.Name, functionName, StringComparison.OrdinalIgnoreCase) &&
                m.GetParameters().Length == 1 && m.GetParameters()[0].ParameterType == argType);
            if (method == null)
            {
                throw new MissingMethodException(string.Format("unknown PDMP function '{0}' for a {1}", functionName, argType.Name));
            }
            try
            {
                return method.Invoke(m_FunctionModule, new[] { pInput });
            }
            catch (TargetInvocationException ex) when (ex.InnerException != null)
            {
                ExceptionDispatchInfo.Capture(ex.InnerException).Throw();
                throw;
            }
        }
    }
}
