/*
 * Picks a data template for a criteria row from its field type. ComboBox and DateTime fields get
 * their own templates. Any other type, and a criteria whose SearchField is null, falls back to
 * StringFieldTemplate. Items that are not SearchCriteria get null. All three templates are
 * supplied through the public properties.
 */
using System.Windows;
using System.Windows.Controls;
using com.fenratra.RalnoLio.Models;

namespace com.fenratra.RalnoLio.ViewModels.Search
{
    public class SearchFieldTypeTemplateSelector : DataTemplateSelector
    {
        public DataTemplate ComboBoxFieldTemplate { get; set; }
        public DataTemplate DateTimeFieldTemplate { get; set; }
        public DataTemplate StringFieldTemplate { get; set; }

        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            if (!(item is SearchCriteria searchCriteria))
                return null;

            var fieldType = searchCriteria.SearchField?.Type;
            if (fieldType.HasValue)
            {
                switch (fieldType.Value)
                {
                    case SearchFieldType.ComboBox:
                        return ComboBoxFieldTemplate;
                    case SearchFieldType.DateTime:
                        return DateTimeFieldTemplate;
                }
            }

            return StringFieldTemplate;
        }
    }
}
