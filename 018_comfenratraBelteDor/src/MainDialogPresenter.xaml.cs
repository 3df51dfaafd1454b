using com.fenratra.BelteDor.PropertyGrid;
using com.fenratra.BelteDor.TreeListView;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Linq;
using XPlmComDataTypes;
using Telerik.Windows.Controls;
using System.Windows;
using System.Windows.Controls;
using com.fenratra.BelteDor.Progressbar;
using Telerik.Windows.Controls.GridView;
using Telerik.Windows.Controls.RibbonView;
using System.Windows.Controls.Primitives;
using System.Windows.Markup;
using System.Windows.Media.Animation;
using FenraTraDialogsStyles;
using System.Windows.Media;

namespace com.fenratra.BelteDor
{
    /// <summary>
    /// Interaction logic for MainDialogPresenter.xaml
    /// </summary>
    public abstract partial class MainDialogPresenter : UserControl
    {
        #region Create basic structure

        /// <summary>
        ///     Initiate all controls in the UserControl of the Presenter.
        /// </summary>
        public abstract void InitControl();

        /// <summary>
        ///     List of all ToggleButtons inside the Ribbonbar.
        ///     Allows the access from this list in the Script engine.
        /// </summary>
        public List<ToggleButton> RibbonToggleButtons { get; set; }

        /// <summary>
        ///     List of all RadComboBoxes inside the Ribbonbar.
        ///     Allows the access from this list in the Script engine.
        /// </summary>
        public List<ComboBox> RibbonComboboxes { get; set; }

        protected IXPlmDocument pOutput;

        protected IXPlmDocument pInput;

        protected Core core;

        public MainDialogPresenter(Core core, IXPlmDocument pInput, IXPlmDocument pOutput)
        {
            InitializeComponent();
            this.core = core;
            this.pInput = pInput;
            this.pOutput = pOutput;
        }

        /// <summary>
        ///     Adds the <see cref="FenraTraStatusBar"></see> to the FenraTraDocument tree.
        /// </summary>
        /// <param name="frameworkElement">The wrapping <see cref="FenraTraDocument"></see> <see cref="FrameworkElement"></see>.</param>
        /// <param name="tlv">The <see cref="FenraTraUITreeListView"></see> the <see cref="FenraTraStatusBar"></see> shall be bound to.</param>
        /// <returns>A grid holding the element and the status bar below it.</returns>
        protected FrameworkElement AddStatusBar(FrameworkElement frameworkElement, FenraTraUITreeListView tlv)
        {
            var gridWrap = new Grid
                {
                    RowDefinitions =
                        {
                            new RowDefinition {Height = new GridLength(1, GridUnitType.Star)},
                            new RowDefinition {Height = new GridLength(1, GridUnitType.Auto)}
                        }
                };

            frameworkElement.HorizontalAlignment = HorizontalAlignment.Stretch;
            frameworkElement.VerticalAlignment = VerticalAlignment.Stretch;
            frameworkElement.SetValue(Grid.RowProperty, 0);

            gridWrap.Children.Add(frameworkElement);

            var statusbar = new FenraTraStatusBar(tlv.DCore, pInput?.ParameterList?.getFieldFromStructureCollection("UpdateProgressBarIntervall", core.CDTNames.StructureName_Options));
            tlv.Presenter.Statusbar = statusbar;

            statusbar.SetValue(Grid.RowProperty, 1);
            gridWrap.Children.Add(statusbar);

            return gridWrap;
        }

        protected FrameworkElement InitPropertyGridSupport(IField config, UserControl userControl, FenraTraUITreeListView connectedTLV, bool isMultiView = false)
        {
            var propertyGridWidthString = config?.Attributes?.getItemByName2(core.CDTNames.FieldName_PropertyGridWidth);
            if (!int.TryParse(propertyGridWidthString, out var propertyGridWidth))
            {
                propertyGridWidth = 350;
            }

            var dockPanelString = config?.Attributes?.getItemByName2(core.CDTNames.FieldName_PropertyGridPosition);
            if (!Enum.TryParse<Dock>(dockPanelString, out var dockPanel))
            {
                dockPanel = Dock.Right;
            }

            var borderBrush = TryFindResource("FENRATRA_CI_Base_1") as Brush;
            userControl.BorderThickness = isMultiView ? (dockPanel == Dock.Left ? new Thickness(1, 0, 0, 0) : new Thickness(0, 0, 1, 0)) : new Thickness(1);
            userControl.BorderBrush = borderBrush;

            var propertyGrid = new FenraTraUIPropertyGrid { Name = connectedTLV.Name };

            propertyGrid.Header.Visibility = Visibility.Visible;
            propertyGrid.ConnectToFenraTraTreeListViewControl(connectedTLV);
            propertyGrid.SetPropertiesFromColumnDefinitions(connectedTLV.Model.Config.getTable("Columns"));
            propertyGrid.BTN_Hide.Tag = dockPanel == Dock.Left ? "Left" : "Right";

            var propertyGridBorder = new Border
            {
                BorderThickness = isMultiView ? (dockPanel == Dock.Left ? new Thickness(0, 0, 1, 0) : new Thickness(1, 0, 0, 0)) : new Thickness(1),
                BorderBrush = borderBrush,
                Child = propertyGrid
            };

            propertyGridBorder.SetValue(DockPanel.DockProperty, dockPanel);

            if ((dockPanel == Dock.Bottom) || (dockPanel == Dock.Top))
            {
                propertyGridBorder.Height = propertyGridWidth;
            }
            else
            {
                propertyGridBorder.Width = propertyGridWidth;
            }

            // Add the DockPanelSplitter
            var dockPanelSplitter = new DockPanelSplitter();
            dockPanelSplitter.SetValue(DockPanel.DockProperty, dockPanel);

            var propertyGridExpandButton = new Button
            {
                VerticalAlignment = VerticalAlignment.Top,
                HorizontalAlignment = HorizontalAlignment.Center,
                Style = propertyGrid.TryFindResource("FenraTraPropertyGridExpandButton") as Style,
                Tag = dockPanel == Dock.Left ? "Right" : "Left"
            };

            var propertiesTextBlock = new TextBlock
            {
                Style = propertyGrid.TryFindResource("FenraTraPropertyGridTextBlock") as Style,
                LayoutTransform = new RotateTransform(-90),
                VerticalAlignment = VerticalAlignment.Bottom,
                Padding = new Thickness(5, 2, 0, 5)
            };

            var propertyGridExpandGrid = new Grid();
            propertyGridExpandGrid.Children.Add(propertyGridExpandButton);
            propertyGridExpandGrid.Children.Add(propertiesTextBlock);

            var propertyGridBorderButton = new Border
            {
                BorderBrush = borderBrush,
                BorderThickness = isMultiView ? new Thickness(0) : (dockPanel == Dock.Left ? new Thickness(1, 1, 0, 1) : new Thickness(0, 1, 1, 1)),
                Background = Brushes.Transparent,
                VerticalAlignment = VerticalAlignment.Stretch,
                Visibility = Visibility.Collapsed,
                Child = propertyGridExpandGrid,
            };

            propertyGridBorderButton.SetValue(DockPanel.DockProperty, dockPanel);
            propertyGridBorderButton.SetValue(Panel.ZIndexProperty, 100);
            propertyGridBorderButton.SizeChanged += (sender, e) =>
            {
                if (e.HeightChanged)
                {
                    if (propertyGridBorderButton.ActualHeight < 120)
                    {
                        propertiesTextBlock.Visibility = Visibility.Hidden;
                    }
                    else
                    {
                        propertiesTextBlock.Visibility = Visibility.Visible;
                    }
                }
            };

            propertyGridExpandButton.Click += (sender, e) =>
            {
                propertyGridBorderButton.Visibility = Visibility.Collapsed;
                dockPanelSplitter.Visibility = Visibility.Visible;
                propertyGridBorder.Visibility = Visibility.Visible;
            };

            propertyGrid.BTN_Hide.Click += (sender, e) =>
            {
                propertyGridBorderButton.Visibility = Visibility.Visible;
                dockPanelSplitter.Visibility = Visibility.Collapsed;
                propertyGridBorder.Visibility = Visibility.Collapsed;
            };

            var collapsedString = config?.Attributes?.getItemByName2("IsCollapsed")?.Trim().ToLower();
            if (collapsedString == "true" || collapsedString == "1")
            {
                propertyGridBorderButton.Visibility = Visibility.Visible;
                dockPanelSplitter.Visibility = Visibility.Collapsed;
                propertyGridBorder.Visibility = Visibility.Collapsed;
            }

            var dockPanelOutside = new DockPanel() { LastChildFill = true };
            dockPanelOutside.Children.Add(propertyGridBorderButton);
            dockPanelOutside.Children.Add(propertyGridBorder);
            dockPanelOutside.Children.Add(dockPanelSplitter);
            dockPanelOutside.Children.Add(userControl);

            return dockPanelOutside;
        }

        /// <summary>
        ///     Search for the given FenraTraPropertyGrid name in the LayoutRoot.<br></br>
        ///     If there is more than one FenraTraPropertyGrid, the one with the given name is returned.
        /// </summary>
        /// <param name="name">Name of the searched FenraTraPropertyGrid.</param>
        /// <returns>The only FenraTraPropertyGrid, or else the one with the given name.</returns>
        public FenraTraUIPropertyGrid GetPropertyGrid(string name)
        {
            IEnumerable<FenraTraUIPropertyGrid> xpgs = LayoutRoot.ChildrenOfType<FenraTraUIPropertyGrid>();
            if (xpgs.Count() == 1)
            {
                return xpgs.First();
            }
            else
            {
                return xpgs.FirstOrDefault((FenraTraUIPropertyGrid x) => { return x.Name == name; });
            }
        }

        /// <summary>
        ///     Search for the given FenraTraUITreeListView name in the LayoutRoot.<br></br>
        ///     If there is more than one FenraTraUITreeListView, the one with the given name is returned.
        /// </summary>
        /// <param name="name">Name of the searched FenraTraUITreeListView.</param>
        /// <returns>The only FenraTraUITreeListView, or else the one with the given name.</returns>
        public virtual FenraTraUITreeListView GetTLV(string name)
        {
            IEnumerable<FenraTraUITreeListView> treeListViews = LayoutRoot.ChildrenOfType<FenraTraUITreeListView>();
            if (treeListViews.Count() == 1)
            {
                return treeListViews.First();
            }
            else
            {
                return treeListViews.FirstOrDefault((FenraTraUITreeListView x) => { return x.Name == name; });
            }
        }

        /// <summary>
        ///     This method is called AFTER all TreeListViews in the Presenter are EventNotified that they are loaded data. (this event can be caught in the Presenter.xaml.cs to:)
        ///     Insert all method that might need data to work here.
        /// </summary>
        /// <param name="sender">Sender of the event.</param>
        /// <param name="e">Not used.</param>
        public virtual void DataLoadedNotify(Object sender, EventArgs e)
        {
        }

        #endregion
    }
}
