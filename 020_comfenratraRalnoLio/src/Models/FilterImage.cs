/*
 * Maps a value to an image file name, together with an attribute value and an image tooltip.
 */
namespace com.fenratra.RalnoLio.Models
{
    public class FilterImage
    {
        public string Value { get; set; }

        public string ImageFileName { get; set; }

        public string AttributeValue { get; set; }

        public string ImageTooltip { get; set; }
    }
}
