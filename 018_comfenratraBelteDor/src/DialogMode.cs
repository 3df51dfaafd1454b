/*
 * Four dialog modes with explicit values; note that None is two, not zero.
 */
namespace com.fenratra.BelteDor
{
    public enum DialogMode
    {
        SavePreview = 0,
        WorkSpace = 1,
        None = 2,
        MultiView = 3
    }
}
