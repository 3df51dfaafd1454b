/*
 * Loads its list as soon as the tab is activated, searching with the parameter list stored in the
 * configuration field LoadFromClientTransaction. When that field holds no parameter list, it
 * builds one with Type CLIENT and the tab's item type. After loading, every listed item is marked
 * selected.
 */
using com.fenratra.RalnoLio.Models;
using com.fenratra.RalnoLio.Utils;
using XPlmComDataTypes;

namespace com.fenratra.RalnoLio.ViewModels
{
    public class LoadFromClientTabViewModel : TabViewModel
    {
        private IParameterList parameters;

        public LoadFromClientTabViewModel(TabModel tabModel, Container container)
            : base(tabModel, container)
        {
            // With this flag set, the base Activate starts a load the first time this tab is
            // selected.
            LoadDataOnActivate = true;
            var transactionField = config.getFieldFromFieldCollection("LoadFromClientTransaction");
            parameters = transactionField.Value as IParameterList;
            if (parameters == null)
            {
                parameters = new CParameterListClass();
                parameters.FieldCollection.AddField("Type", "CLIENT");
                parameters.FieldCollection.AddField("ItemType", Model.ItemType);
            }
        }

        protected override void AddTabSpecifcData(IXPlmDocument pInput)
        {
        }

        protected override IXPlmDocument GetInput()
        {
            var doc = new CXPlmDocumentClass();
            // The same parameter list object goes into every search, including refreshes.
            doc.ParameterList = parameters;
            return doc;
        }

        protected override void DataLoadingFinished(object sender, System.Windows.RoutedEventArgs e)
        {
            if (ListViewModel?.Items != null)
            {
                foreach (var item in ListViewModel.Items)
                {
                    item.IsSelected = true;
                }
            }
            // Items are selected before the base handler runs, so the selected count it
            // re-announces includes them.
            base.DataLoadingFinished(sender, e);
        }
    }
}
