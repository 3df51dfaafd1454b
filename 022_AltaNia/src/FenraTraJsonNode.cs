/*
 * Plain data holder for a tree: each node carries a name, value, path, XType string and assist
 * flag, plus a child list that starts empty.
 */
using System.Collections.Generic;
using System.Web.Script.Serialization;
using XPlmComDataTypes;

namespace AltaNia
{
    public class FenraTraJsonNode
    {
        public List<FenraTraJsonNode> Items { get; set; } = new List<FenraTraJsonNode>();
        public bool IsAssistNode { get; set; }
        
        public object Value { get; set; }
        public string Name { get; set; }
        public string JsonPath { get; set; }
        public string XType { get; set; }
    }
}
