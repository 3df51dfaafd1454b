using com.fenratra.Common.Interface;

namespace com.fenratra.Customer.AutoCAD.Interface
{
    /// <summary>
    /// The interface exposes methods how can accepted from foreing assemblies.
    /// </summary>
    public interface IXPlmMacroReceiver
    {
        /// <summary>
        /// Executes predefined macro. There must be defined a translation in the Calling system,
        /// else the method throws an Exception method.
        /// </summary>
        /// <param name="macroName">Name of the to executed macro.</param>
        /// <param name="parameter">Transfer object of parameters e.g. filepath, itemnumber.</param>
        /// <returns>Transfer object of return values e.g. success flag, document keys, revision.</returns>
        ITransferObject ExecuteMacro(string macroName, ITransferObject parameter);
    }
}
