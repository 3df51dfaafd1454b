/*
 * Declares SearchOperationType, thirteen members valued 0 to 12 in order, so an unset value reads
 * as Equal.
 */
namespace com.fenratra.RalnoLio.Models
{
    public enum SearchOperationType
    {
        Equal,
        NotEqual,
        Less,
        Greater,
        LessOrEqual,
        GreaterOrEqual,
        Between,
        NotBetween,
        Contains,
        ContainsNot,
        IsNull,
        IsNotNull,
        In
    };
}
