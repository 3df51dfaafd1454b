/*
 * Serves a history tab that loads its data whenever the tab is activated. The request is the
 * parameter list held by the config field "LoadHistoryTransaction", or, if that field holds none,
 * a HISTORY request for the tab's item type. After loading, items are reordered newest first by
 * LoadHistoryDate before the base handling runs.
 */
using com.fenratra.RalnoLio.Models;
using com.fenratra.RalnoLio.Utils;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using XPlmComDataTypes;

namespace com.fenratra.RalnoLio.ViewModels
{
    public class LoadHistoryTabViewModel : TabViewModel
    {
        #region Fields

        IParameterList parameters;

        #endregion

        #region ctor

        public LoadHistoryTabViewModel(TabModel tabModel, Container container) : base(tabModel, container)
        {
            LoadDataOnActivate = true;

            var transactionField = config.getFieldFromFieldCollection("LoadHistoryTransaction");

            // The as cast gives null when the field's value is not a parameter list, which leads
            // to the fallback below.
            parameters = transactionField.Value as IParameterList;

            if (parameters is object)
                return;

            parameters = new CParameterListClass();
            parameters.FieldCollection.AddField("Type", "HISTORY");
            parameters.FieldCollection.AddField("ItemType", Model.ItemType);
        }

        #endregion

        #region Methods

        protected override void AddTabSpecifcData(IXPlmDocument pInput)
        {
            
        }

        protected override IXPlmDocument GetInput()
        {
            var pInput = new CXPlmDocumentClass();
            // The same parameter list object is used for every load.
            pInput.ParameterList = parameters;
            return pInput;
        }

        protected override void DataLoadingFinished(object sender, RoutedEventArgs e)
        {
            if (ListViewModel?.Items is ObservableCollection<ItemViewModel>)
            {
                // Assigning a new collection goes through the Items setter, which re-subscribes
                // the items and restarts background caching.
                var itemsByDate = ListViewModel.Items.OrderByDescending(a=>a.LoadHistoryDate);
                ListViewModel.Items = new ObservableCollection<ItemViewModel>(itemsByDate);
            }

            // The base handler runs after sorting, so it sees the reordered list.
            base.DataLoadingFinished(sender, e);
        }

        #endregion
    }
}
