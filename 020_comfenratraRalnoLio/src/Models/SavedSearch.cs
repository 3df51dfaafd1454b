/*
 * Describes a stored search: its ID and original ID, caption, tooltip, criteria, and whether the
 * user created it.
 */
namespace com.fenratra.RalnoLio.Models
{
    using System.Collections.Generic;

    public class SavedSearch
    {
        public string Id { get; set; }

        public string OriginalId { get; set; }

        public string Caption { get; set; }

        public string ToolTip { get; set; }

        /// <summary>
        /// Starts as NaN rather than zero when no width is set.
        /// </summary>
        public double ItemsWidth { get; set; } = double.NaN;

        public IEnumerable<SearchCriteria> SearchCriterias { get; set; }

        public bool IsUserSearch { get; set; }

        public bool DisableAddCondition { get; set; }
    }
}
