/*
 * Lets callers obtain a view model object by its type name.
 */
namespace com.fenratra.RalnoLio.Interfaces
{
    internal interface IViewModelProvider
    {
        object GetViewModel(string typeName);
    }
}
