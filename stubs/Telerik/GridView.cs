// Compile-only stand-in for the Telerik WPF controls: RadGridView, RadTreeListView, their columns, cells, rows, filter
// descriptors and event args. The full type names are kept, because callers compare them as strings.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq.Expressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
using Telerik.Windows.Controls.GridView;
using Telerik.Windows.Data;

namespace Telerik.Windows.Data
{
    public enum FilterOperator
    {
        IsLessThan, IsLessThanOrEqualTo, IsEqualTo, IsNotEqualTo, IsGreaterThanOrEqualTo, IsGreaterThan,
        StartsWith, EndsWith, Contains, DoesNotContain, IsContainedIn, IsNotContainedIn,
        IsNull, IsNotNull, IsEmpty, IsNotEmpty
    }

    public interface IFilterDescriptor { }

    public class FilterDescriptor : IFilterDescriptor
    {
        public string Member { get; set; }
        public FilterOperator Operator { get; set; }
        public object Value { get; set; }
    }

    public class FilterDescriptorCollection : ObservableCollection<IFilterDescriptor> { }

    public interface IOperatorValueFilterDescriptor
    {
        FilterOperator Operator { get; set; }
        object Value { get; set; }
    }

    public interface IFieldFilterDescriptor
    {
        IOperatorValueFilterDescriptor Filter1 { get; }
    }

    public interface IDistinctValuesFilterDescriptor
    {
        FilterOperator DistinctValuesComparisonOperator { get; set; }
        void AddDistinctValue(object value);
    }

    public abstract class AggregateFunction
    {
        public string Caption { get; set; }
    }

    public abstract class AggregateFunction<TElement, TResult> : AggregateFunction
    {
        public Expression<Func<IEnumerable<TElement>, TResult>> AggregationExpression { get; set; }
    }

    public class CountFunction : AggregateFunction { }

    public class AggregateFunctionCollection : Collection<AggregateFunction> { }
}

namespace Telerik.Windows.Controls
{
    public enum GridViewLengthUnitType { Auto, Pixel, SizeToCells, SizeToHeader, Star }

    public struct GridViewLength
    {
        public GridViewLength(double value) : this(value, GridViewLengthUnitType.Pixel, value, value) { }

        /// <summary>
        /// This stub keeps only Value and drops the unit type and the desired and display values,
        /// which Telerik's GridViewLength keeps as UnitType, DesiredValue and DisplayValue.
        /// </summary>
        public GridViewLength(double value, GridViewLengthUnitType type, double desiredValue, double displayValue)
        {
            Value = value;
        }

        public double Value { get; }
        /// <summary>
        /// Here this carries only Value 1 and loses the SizeToHeader unit, so nothing sizes a
        /// column to its header as it does in Telerik.
        /// </summary>
        public static GridViewLength SizeToHeader => new GridViewLength(1, GridViewLengthUnitType.SizeToHeader, 0, 0);

        public static implicit operator GridViewLength(double value) => new GridViewLength(value);
    }

    public abstract class GridViewColumn : FrameworkContentElement
    {
        public object Header { get; set; }
        public GridViewLength Width { get; set; }
        public double ActualWidth { get; set; }
        public double MaxWidth { get; set; }
        public int DisplayIndex { get; set; }
        public string UniqueName { get; set; }
        public bool IsFrozen { get; set; }
        public bool IsVisible { get; set; } = true;
        public bool IsReadOnly { get; set; }
        public bool IsResizable { get; set; } = true;
        public bool IsReorderable { get; set; } = true;
        public bool IsFilterable { get; set; } = true;
        public bool IsFilteringDeferred { get; set; }
        public bool ShowDistinctFilters { get; set; } = true;
        public bool ShowFieldFilters { get; set; } = true;
        public TextAlignment HeaderTextAlignment { get; set; }
        public TextAlignment TextAlignment { get; set; }
        public Style HeaderCellStyle { get; set; }
        public Style CellStyle { get; set; }
        public StyleSelector CellStyleSelector { get; set; }
        public DataTemplate CellTemplate { get; set; }
        public DataTemplate ToolTipTemplate { get; set; }
        public IFilteringControl FilteringControl { get; set; }
        /// <summary>
        /// With no setter and no initializer this is always null in this stub; in Telerik each
        /// column supplies its own column filter descriptor.
        /// </summary>
        public IColumnFilterDescriptor ColumnFilterDescriptor { get; }
        public AggregateFunctionCollection AggregateFunctions { get; } = new AggregateFunctionCollection();

        /// <summary>
        /// Empty in this stub; Telerik's ClearFilters removes the filter set on the column.
        /// </summary>
        public void ClearFilters() { }

        public virtual FrameworkElement CreateCellElement(GridViewCell cell, object dataItem) => null;

        public virtual FrameworkElement CreateFieldFilterEditor() => null;
    }

    public abstract class GridViewBoundColumnBase : GridViewColumn
    {
        public Binding DataMemberBinding { get; set; }
        public Type DataType { get; set; }
        public string FilterMemberPath { get; set; }
        public GridViewEditTriggers EditTriggers { get; set; }
        public bool ShowToolTipOnTrimmedText { get; set; }
    }

    public class GridViewDataColumn : GridViewBoundColumnBase { }

    public class GridViewImageColumn : GridViewDataColumn
    {
        public Stretch ImageStretch { get; set; }
        public double ImageWidth { get; set; }
    }

    public class GridViewComboBoxColumn : GridViewBoundColumnBase
    {
        public string DisplayMemberPath { get; set; }
        public string SelectedValueMemberPath { get; set; }
        public IEnumerable ItemsSource { get; set; }
        public Binding ItemsSourceBinding { get; set; }
        public bool IsLightweightModeEnabled { get; set; }
    }

    public class GridViewCheckBoxColumn : GridViewBoundColumnBase
    {
        public bool AutoSelectOnEdit { get; set; }
    }

    public class GridViewHyperlinkColumn : GridViewBoundColumnBase
    {
        public string TargetName { get; set; }
    }

    public class GridViewDynamicHyperlinkColumn : GridViewBoundColumnBase
    {
        public string TargetName { get; set; }
        public string NavigateUrlFormatString { get; set; }
        public string NavigateUrlMemberPaths { get; set; }
    }

    public class GridViewColumnCollection : ObservableCollection<GridViewColumn>
    {
        public void AddRange(IEnumerable<GridViewColumn> columns)
        {
            foreach (GridViewColumn column in columns) Add(column);
        }
    }

    public class TreeListViewTableDefinition : DependencyObject
    {
        public static readonly DependencyProperty ItemsSourceProperty =
            DependencyProperty.Register("ItemsSource", typeof(object), typeof(TreeListViewTableDefinition));

        public object ItemsSource
        {
            get { return GetValue(ItemsSourceProperty); }
            set { SetValue(ItemsSourceProperty, value); }
        }
    }

    public abstract class GridViewDataControl : ItemsControl
    {
        public bool AutoGenerateColumns { get; set; }
        public SelectionMode SelectionMode { get; set; }
        public Brush AlternateRowBackground { get; set; }
        public StyleSelector AlternateRowStyleSelector { get; set; }
        public StyleSelector RowStyleSelector { get; set; }
        public bool CanUserFreezeColumns { get; set; }
        public GridViewColumnCollection Columns { get; } = new GridViewColumnCollection();
        public GridViewCell CurrentCell { get; set; }
        public FilterDescriptorCollection FilterDescriptors { get; } = new FilterDescriptorCollection();
        public FilteringMode FilteringMode { get; set; }
        public int FrozenColumnCount { get; set; }
        public Visibility FrozenColumnsSplitterVisibility { get; set; }
        public bool IsBusy { get; set; }
        public double RowHeight { get; set; }
        public ScrollUpdateMode ScrollMode { get; set; }
        public object SelectedItem { get; set; }
        public ObservableCollection<object> SelectedItems { get; } = new ObservableCollection<object>();
        public bool ShowColumnFooters { get; set; }
        public bool ShowGroupPanel { get; set; }

        /// <summary>
        /// SelectAll and ScrollIntoView are empty in this stub, so no rows get selected and nothing
        /// scrolls, unlike Telerik.
        /// </summary>
        public void SelectAll() { }

        public void ScrollIntoView(object dataItem, GridViewColumn column) { }

        /// <summary>
        /// None of these events is ever raised in this stub, while Telerik's grid raises them as
        /// the user edits, filters, sorts, reorders or resizes.
        /// </summary>
        public event EventHandler<GridViewDistinctValuesLoadingEventArgs> DistinctValuesLoading;
        public event EventHandler<GridViewCellEditEndedEventArgs> CellEditEnded;
        public event EventHandler<GridViewBeginningEditRoutedEventArgs> BeginningEdit;
        public event EventHandler<ColumnReorderingEventArgs> ColumnReordering;
        public event EventHandler<ColumnWidthChangingEventArgs> ColumnWidthChanging;
        public event EventHandler<FilterOperatorsLoadingEventArgs> FilterOperatorsLoading;
        public event EventHandler<GridViewFilteredEventArgs> Filtered;
        public event EventHandler<GridViewFilteringEventArgs> Filtering;
        public event EventHandler<SelectionChangeEventArgs> SelectionChanged;
        public event EventHandler<GridViewSortingEventArgs> Sorting;
    }

    public class RadGridView : GridViewDataControl { }

    public class RadTreeListView : GridViewDataControl
    {
        public Collection<TreeListViewTableDefinition> ChildTableDefinitions { get; } = new Collection<TreeListViewTableDefinition>();
        public Binding IsExpandedBinding { get; set; }

        /// <summary>
        /// The three hierarchy methods are empty in this stub, so no row is expanded or collapsed
        /// as Telerik's tree list view would do.
        /// </summary>
        public void CollapseAllHierarchyItems() { }

        public void ExpandAllHierarchyItems() { }

        public void ExpandHierarchyItem(object item) { }

        public event EventHandler<RowCancelEventArgs> RowIsExpandedChanging;
    }

    public class GridViewSortingEventArgs : EventArgs
    {
        public bool Cancel { get; set; }
        public GridViewColumn Column { get; set; }
    }

    public class ColumnReorderingEventArgs : EventArgs
    {
        public bool Cancel { get; set; }
        public GridViewColumn Column { get; set; }
    }
}

namespace Telerik.Windows.Controls.GridView
{
    public enum ScrollUpdateMode { RealTime, Deferred }

    public enum FilteringMode { SimpleFilteringDescriptors, GroupedFilteringDescriptors }

    [Flags]
    public enum GridViewEditTriggers { None = 0, CellClick = 1 }

    public class GridViewRowItem : Control
    {
        public object Item { get; set; }
    }

    public class GridViewRow : GridViewRowItem { }

    public class GridViewCell : ContentControl
    {
        public bool IsInEditMode { get; set; }

        /// <summary>
        /// Returns true without committing anything; in Telerik the result tells whether the edit
        /// was actually committed.
        /// </summary>
        public bool CommitEdit() => true;
    }

    public class GridViewHeaderCell : ContentControl
    {
        public GridViewColumn DataColumn { get; set; }
    }

    public class GridViewScrollViewer : ScrollViewer { }

    public class GridViewCheckBox : Control { }

    public interface IFilteringControl
    {
        bool IsActive { get; set; }
        void Prepare(GridViewColumn columnToPrepare);
    }

    public interface IColumnFilterDescriptor : IFilterDescriptor
    {
        GridViewColumn Column { get; }
        IFieldFilterDescriptor FieldFilter { get; }
        IDistinctValuesFilterDescriptor DistinctFilter { get; }
        void Clear();
        void SuspendNotifications();
        void ResumeNotifications();
    }

    public class GridViewCellEditEndedEventArgs : RadRoutedEventArgs { }

    public class GridViewBeginningEditRoutedEventArgs : RadRoutedEventArgs
    {
        public bool Cancel { get; set; }
        public GridViewCell Cell { get; set; }
        public GridViewRowItem Row { get; set; }
    }

    public class FilterOperatorsLoadingEventArgs : EventArgs
    {
        public GridViewColumn Column { get; set; }
        public ICollection<FilterOperator> AvailableOperators { get; } = new List<FilterOperator>();
    }

    public class GridViewFilteredEventArgs : EventArgs
    {
        public IColumnFilterDescriptor ColumnFilterDescriptor { get; set; }
        public IEnumerable<IFilterDescriptor> Added { get; set; }
        public IEnumerable<IFilterDescriptor> Removed { get; set; }
    }

    public class GridViewFilteringEventArgs : EventArgs
    {
        public bool Cancel { get; set; }
        public IColumnFilterDescriptor ColumnFilterDescriptor { get; set; }
    }

    public class GridViewDistinctValuesLoadingEventArgs : EventArgs
    {
        public GridViewColumn Column { get; set; }
        public IEnumerable ItemsSource { get; set; }
    }

    public class ColumnWidthChangingEventArgs : EventArgs
    {
        public bool Cancel { get; set; }
        public GridViewColumn Column { get; set; }
    }

    public class RowCancelEventArgs : EventArgs
    {
        public bool Cancel { get; set; }
    }
}

namespace Telerik.Windows.Controls.TreeListView
{
    public class TreeListViewRow : GridViewRow { }
}
