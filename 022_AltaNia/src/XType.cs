namespace AltaNia
{
    /// <summary>
    /// Data Storage Types
    /// </summary>
    public enum XType : int { None, Reference, Int64, String, Bool, Double, Int32, Boolean, NULL, Inject }
}
