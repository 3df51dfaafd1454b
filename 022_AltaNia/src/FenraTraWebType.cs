namespace AltaNia
{
    /// <summary>
    /// OBJECT: Data format  { "A" : "1", "B" : "2" }
    /// ARRAY:  Data format [ "CAT", "DOG", "HORSE" ]
    /// </summary>
    public enum FenraTraWebType : int { None, Object, Array }
}
