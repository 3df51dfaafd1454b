/*
 * Pairs an operator type and label with the value sent to the search as the Condition.
 */
namespace com.fenratra.RalnoLio.Models
{
    public class SearchOperation
    {
        public string PLMValue { get; set; }

        public SearchOperationType Type { get; set; }

        public string Label { get; set; }
    }
}
