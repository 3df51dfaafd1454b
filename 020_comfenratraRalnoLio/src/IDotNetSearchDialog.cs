/*
 * Contract for a search dialog that holds PLM and search connectors and is run with input and
 * output documents passed by reference.
 */
namespace com.fenratra.RalnoLio
{
    using XPlmComConnector;
    using XPlmComDataTypes;

    public interface IDotNetSearchDialog
    {
        IXPlmGenericPlmInterface PlmConnector { get; set; }

        IXPlmGenericSearchInterface PlmSearchConnector { get; set; }

        void invokeDialog(ref IXPlmDocument pInput, ref IXPlmDocument pOutput);
    }
}
