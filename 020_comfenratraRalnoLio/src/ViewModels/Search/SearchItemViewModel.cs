/*
 * Wraps one SearchCriteria as a row in the advanced search panel. It offers the field's operators
 * and reads and writes the chosen operator directly on the criteria. It also holds the state of
 * the row's popup list and delete icon. Deleting only raises Delete; the owning panel subscribes,
 * removes the row and frees its field.
 */
using System;
using System.Collections.ObjectModel;
using System.Windows.Input;
using com.fenratra.RalnoLio.Models;
using Telerik.Windows.Controls;

namespace com.fenratra.RalnoLio.ViewModels.Search
{
    public class SearchItemViewModel : ViewModelBase
    {
        private SearchField searchField;

        public SearchField SearchField
        {
            get => searchField;
            set
            {
                searchField = value;
                OnPropertyChanged("SearchField");
            }
        }

        public SearchCriteria searchCriteria;

        public SearchCriteria SearchCriteria
        {
            get => searchCriteria;
            set
            {
                searchCriteria = value;
                OnPropertyChanged("SearchCriteria");
            }
        }

        public ObservableCollection<SearchOperation> AvaliableOperations { get; }

        private bool showOperationList;

        public bool ShowOperationList
        {
            get => showOperationList;
            set
            {
                showOperationList = value;
                OnPropertyChanged("ShowOperationList");
            }
        }


        /// <summary>
        /// This property has no backing field of its own. The operation lives on the criteria, so
        /// the row and the saved search share it.
        /// </summary>
        public SearchOperation SelectedOperation
        {
            get => SearchCriteria.Operation;
            set
            {
                // Selecting IsNull or IsNotNull clears the criteria's values. Picking the
                // operation closes the operator list.
                if (!ReferenceEquals(SearchCriteria.Operation, value))
                {
                    SearchCriteria.Operation = value;
                    ShowOperationList = false;
                    if (value?.Type == SearchOperationType.IsNull || value?.Type == SearchOperationType.IsNotNull)
                    {
                        searchCriteria.ClearValues();
                    }

                    OnPropertyChanged("SelectedOperation");
                }
            }
        }

        private bool deleteIconVisibile;
        public bool DeleteIconVisible
        {
            get => deleteIconVisibile;
            set
            {
                deleteIconVisibile = value;
                OnPropertyChanged("DeleteIconVisible");
            }
        }

        public ICommand DeleteItemCommand => new DelegateCommand(DeleteItem);
        public ICommand ToggleShowOperationListCommand => new DelegateCommand(ToggleShowOperationList);

        /// <summary>
        /// These commands show the delete icon only while the pointer is over the row.
        /// </summary>
        public ICommand MouseEnterCommand => new DelegateCommand(x => DeleteIconVisible = true);
        public ICommand MouseLeaveCommand => new DelegateCommand(x => DeleteIconVisible = false);

        /// <summary>
        /// The criteria and its SearchField must be non-null. The operator list is copied once
        /// here, so later changes to OperatorList do not reach AvaliableOperations.
        /// </summary>
        public SearchItemViewModel(SearchCriteria criteria)
        {
            SearchCriteria = criteria;
            searchField = criteria.SearchField;
            AvaliableOperations = new ObservableCollection<SearchOperation>(criteria.SearchField.OperatorList);
        }

        protected void DeleteItem(object param)
        {
            Delete?.Invoke(this, EventArgs.Empty);
        }

        protected void ToggleShowOperationList(object param)
        {
            ShowOperationList = !ShowOperationList;
        }

        public event EventHandler Delete;
    }
}
