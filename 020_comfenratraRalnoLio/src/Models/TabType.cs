/*
 * Declares TabType, four members valued 0 to 3 in order.
 */
using System.Xml.Serialization;

namespace com.fenratra.RalnoLio.Models
{
    public enum TabType
    {
        Simple,
        Advanced,
        History,
        Client,
    };
}
