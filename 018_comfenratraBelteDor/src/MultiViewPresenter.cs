/*
 * Shows one tree-list view per row of the input's Layout table and lets the user switch the
 * arrangement among docked, tabbed and mixed layouts. InitControl drives the setup. It reads the
 * allowed and initial modes from the table's attributes, builds each view from the matching child
 * document and registers it with the shared event broker, then builds one hidden container per
 * allowed mode inside mainGrid. SetMode shows a single container at a time and moves the same view
 * instances into it, first clearing the previous container's slots because a WPF element can only
 * have one parent. The two button handlers run the PreActionOnOKNotify hook on a named view before
 * closing the window.
 */
#nullable enable
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using com.fenratra.BelteDor.TreeListView;
using com.fenratra.BelteDor.UserControls;
using XPlmComDataTypes;
using FenraTraDialogsStyles;

namespace com.fenratra.BelteDor
{
    public class MultiViewPresenter : MainDialogPresenter
    {
        /// <summary>
        /// Starts with every MultiViewMode value. SetSupportedModes may narrow it, and only modes
        /// in it get a container built.
        /// </summary>
        private List<MultiViewMode> modes = Enum.GetValues(typeof(MultiViewMode)).Cast<MultiViewMode>().ToList();
        /// <summary>
        /// Views in layout-row order; index i is placed into the i-th slot of whichever container
        /// is shown.
        /// </summary>
        private readonly List<FrameworkElement> controls = new List<FrameworkElement>();

        /// <summary>
        /// Slot lists, one per layout row, created by the Init*View methods. The mixed list holds
        /// every row after the first.
        /// </summary>
        private readonly List<ContentControl> dockItems = new List<ContentControl>();
        private readonly List<ContentControl> tabItems = new List<ContentControl>();
        private readonly List<ContentControl> mixItems = new List<ContentControl>();

        private readonly EventBroker eventBroker;

        private MultiViewMode mode;

        private DockPanel? dockRoot;
        private TabControl? tabRoot;
        private Grid? mixRoot;

        private ContentControl? mainMixItem;
        private TabControl? mixTabControl;
        private readonly Grid mainGrid;



        public MultiViewPresenter(Core core, IXPlmDocument pInput, IXPlmDocument pOutput) : base(core, pInput, pOutput)
        {
            // A single broker is shared by all views, so an event published by one view can reach
            // subscribers registered from other rows.
            eventBroker = new EventBroker(core);

            mainGrid = new Grid();
            var border = new Border
            {
                BorderThickness = new Thickness(4),
                BorderBrush = TryFindResource("MainForegroundBrush") as Brush,
                Child = mainGrid,
            };

            LayoutRoot.Children.Add(border);
        }

        public override void InitControl()
        {
            var pInputLayout = this.pInput?.ParameterList?.getTable("Layout");
            // Without a Layout table or child documents, nothing is built and the grid stays
            // empty.
            if (pInputLayout?.FieldCollectionTable == null) return;

            var children = pInput?.Children;
            if (children == null) return;

            SetSupportedModes(pInputLayout);
            SetInitialMode(pInputLayout);

            // Views must exist before the containers are built, since SetMode fills slots from
            // controls. With no views, no container is created at all.
            InitControls(pInputLayout);

            if (!controls.Any()) return;

            if (modes.Contains(MultiViewMode.DockPanel)) InitDockView(pInputLayout);
            if (modes.Contains(MultiViewMode.Mixed)) InitMixedView(pInputLayout);
            if (modes.Contains(MultiViewMode.TabControl)) InitTabView(pInputLayout);

            // init forces the switch even though mode already equals the initial value, so its
            // container is made visible and filled.
            SetMode(mode, true);
        }


        private void SetSupportedModes(ITable layout)
        {
            var supportedString = layout.Attributes?.getItemByName2("SupportedModes");
            if (string.IsNullOrWhiteSpace(supportedString)) return;
            // Example: "DockPanel;tabcontrol;Foo" parses case-insensitively to DockPanel and
            // TabControl. Foo is ignored, and if no name parses, the full list of modes is kept.
            var splitted = supportedString!.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries);

            if (!splitted.Any()) return;

            var sup = new HashSet<MultiViewMode>();
            foreach (var supported in splitted)
            {
                if (Enum.TryParse(supported, true, out MultiViewMode supMode))
                {
                    sup.Add(supMode);
                }
            }

            if (sup.Any())
            {
                modes = sup.ToList();
            }
        }


        private void SetInitialMode(ITable layout)
        {
            // Any blank, unparseable or unsupported value falls back to the first entry of modes.
            var modeStr = layout.Attributes?.getItemByName2("InitialMode");
            if (string.IsNullOrWhiteSpace(modeStr))
            {
                mode = modes.FirstOrDefault();
                return;
            }

            if (!Enum.TryParse(modeStr, true, out MultiViewMode res))
            {
                mode = modes.FirstOrDefault();
                return;
            }

            if (modes.Contains(res))
            {
                mode = res;
                return;
            }

            mode = modes.FirstOrDefault();
        }

        private void InitControls(ITable pInputLayout)
        {

            // Child documents are read at indices 1 through Children.Count, one per non-null
            // layout row, so rows beyond that count get no view.
            var counter = 1;

            foreach (IFieldCollection? pInputLayoutTableRow in pInputLayout.FieldCollectionTable)
            {
                if (pInputLayoutTableRow == null) continue;
                if (counter > pInput!.Children.Count) break;

                IXPlmDocument? child = pInput.Children[counter];
                var parameterList = child.ParameterList;
                var id = pInputLayoutTableRow.getItemByName2("ID");

                var tlv = new FenraTraUITreeListView(false);
                tlv.Name = id;
                tlv.InitTreeListView(core, parameterList!, child);

                var psField = pInputLayoutTableRow.getItemByName("PropertyGridSupport");
                // A missing or unparseable value leaves usePropertyGrid false.
                Boolean.TryParse(psField?.StringValue?.ToLower(), out var usePropertyGrid);

                FrameworkElement frameworkElement;
                if (usePropertyGrid)
                {
                    frameworkElement = InitPropertyGridSupport(psField, tlv, tlv, true);
                }
                else
                {
                    frameworkElement = tlv;
                }


                // Only "1" or "true", in any case and with surrounding spaces, adds the status
                // bar.
                var strBar = pInputLayoutTableRow.getItemByName2("HasStatusBar")?.Trim()?.ToLower();
                if (strBar == "1" || strBar == "true")
                {
                    frameworkElement = AddStatusBar(frameworkElement, tlv);
                }


                // The broker hooks the view's event adapter and reads the ID, PUBLISHEVENT and
                // SUBSCRIBEEVENT fields from this layout row.
                eventBroker.Register(tlv.EventAdapter, pInputLayoutTableRow);
                controls.Add(frameworkElement);

                counter++;
            }
        }

        private void InitTabView(ITable layout)
        {
            var tabStyle = TryFindResource("MultiViewTabControlStyle") as Style;
            var itemStyle = TryFindResource("MultiViewTabItemStyle") as Style;

            tabRoot = new TabControl();
            tabRoot.Visibility = Visibility.Hidden;
            tabRoot.Style = tabStyle;
            mainGrid.Children.Add(tabRoot);

            // One tab is made per layout row, including rows skipped in InitControls; tabs without
            // a matching view stay empty.
            foreach (IFieldCollection child in layout.FieldCollectionTable!)
            {
                var item = new TabItem();
                item.Header = child.getItemByName2("Caption");
                item.Style = itemStyle;
                tabRoot.Items.Add(item);
                tabItems.Add(item);
            }
        }

        private void InitMixedView(ITable layout)
        {
            mixRoot = new Grid();
            mixRoot.Visibility = Visibility.Hidden;
            mainGrid.Children.Add(mixRoot);

            var mainHeight = new GridLength(1, GridUnitType.Star);
            // A MixedModeHeight in pixels fixes the top pane's height. Otherwise the pane shares
            // the height equally with the tab area, both being 1*.
            if (Double.TryParse(layout.Attributes!.getItemByName2("MixedModeHeight"), out var height))
            {
                mainHeight = new GridLength(height, GridUnitType.Pixel);
            }

            // Row 0 holds the first view, row 1 the auto-height splitter and row 2 the tabs for
            // all other views.
            mixRoot.RowDefinitions.Add(new RowDefinition { Height = mainHeight, MinHeight = 50 });
            mixRoot.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Auto) });
            mixRoot.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Star) });

            mainMixItem = new ContentControl();
            mainMixItem.SetValue(Grid.RowProperty, 0);

            var border = new Border
            {
                BorderThickness = new Thickness(1),
                BorderBrush = TryFindResource("FENRATRA_CI_Base_1") as Brush,
                Child = mainMixItem
            };
            mixRoot.Children.Add(border);

            var splitter = new GridSplitter();
            splitter.ResizeDirection = GridResizeDirection.Rows;
            splitter.HorizontalAlignment = HorizontalAlignment.Stretch;
            splitter.Height = 4;
            splitter.SetValue(Grid.RowProperty, 1);
            mixRoot.Children.Add(splitter);

            var tabStyle = TryFindResource("MultiViewTabControlStyle") as Style;
            var itemStyle = TryFindResource("MultiViewTabItemStyle") as Style;
            mixTabControl = new TabControl();
            mixTabControl.Style = tabStyle;
            mixTabControl.SetValue(Grid.RowProperty, 2);
            mixRoot.Children.Add(mixTabControl);


            // The first layout row belongs to the top pane, so it gets no tab.
            bool first = true;

            foreach (IFieldCollection child in layout.FieldCollectionTable!)
            {
                if (first)
                {
                    first = false;
                    continue;
                }

                var item = new TabItem();
                item.Header = child.getItemByName2("Caption");
                item.Style = itemStyle;
                mixTabControl.Items.Add(item);
                mixItems.Add(item);
            }
        }

        private void InitDockView(ITable layout)
        {
            dockRoot = new DockPanel();
            dockRoot.Visibility = Visibility.Hidden;
            mainGrid.Children.Add(dockRoot);

            var groupBoxStyle = TryFindResource("MultiViewGroupBoxStyle") as Style;
            foreach (IFieldCollection child in layout.FieldCollectionTable!)
            {
                // Position must match a Dock name exactly, such as Left, Top, Right or Bottom;
                // anything else docks at the top.
                if (!Enum.TryParse(child.getItemByName2("Position"), out Dock pos))
                {
                    pos = Dock.Top;
                }

                var groupbox = new GroupBox();
                groupbox.Style = groupBoxStyle;

                groupbox.SetValue(DockPanel.DockProperty, pos);

                // DisableForDock on the Caption field hides the header only here; the tab modes
                // still use the caption.
                var disableForDockValue = child?.getItemByName("Caption")?.Attributes?.getItemByName2("DisableForDock")?.Trim()?.ToLower();
                var hideCaptionInDock = disableForDockValue == "true" || disableForDockValue == "1";

                var caption = (child?.getItemByName2("Caption"));
                if (!String.IsNullOrWhiteSpace(caption) && !hideCaptionInDock)
                {
                    groupbox.Header = caption;
                }


                // Example: Position Left with Dimension 200 gives a group box 200 wide; with Top
                // or Bottom it would be 200 high.
                if (Double.TryParse(child!.getItemByName2("Dimension"), out var dim))
                {
                    if (pos == Dock.Bottom || pos == Dock.Top) groupbox.Height = dim;
                    else groupbox.Width = dim;
                }


                dockRoot.Children.Add(groupbox);
                dockItems.Add(groupbox);

                // A splitter follows each group box so neighbouring panes can be resized.
                var splitter = new DockPanelSplitter();
                splitter.SetValue(DockPanel.DockProperty, pos);
                dockRoot.Children.Add(splitter);
            }

            // Dropping the trailing splitter makes the last group box the panel's last child,
            // which DockPanel stretches over the remaining space by default.
            dockRoot.Children.RemoveAt(dockRoot.Children.Count - 1);
        }

        private void SetMode(MultiViewMode newMode, bool init = false)
        {
            // Outside initialisation, picking the active mode again does nothing.
            if (!init && (newMode == mode)) return;

            // The old container is hidden and its slots emptied before the new one is filled,
            // since each view can be the content of only one control at a time.
            switch (mode)
            {
                case MultiViewMode.DockPanel:
                    dockRoot!.Visibility = Visibility.Hidden;
                    foreach (ContentControl item in dockItems)
                    {
                        item.Content = null;
                    }

                    break;


                case MultiViewMode.TabControl:
                    tabRoot!.Visibility = Visibility.Hidden;
                    foreach (ContentControl item in tabItems)
                    {
                        ((TabItem)item).Content = null;
                    }

                    break;


                case MultiViewMode.Mixed:
                    mixRoot!.Visibility = Visibility.Hidden;
                    mainMixItem!.Content = null;
                    foreach (ContentControl item in mixItems)
                    {
                        ((TabItem)item).Content = null;
                    }

                    break;
            }

            mode = newMode;
            switch (mode)
            {
                case MultiViewMode.DockPanel:
                    dockRoot!.Visibility = Visibility.Visible;
                    // Loops over controls, not slots, so slots for layout rows without a view stay
                    // empty.
                    for (int i = 0; i < controls.Count; i++)
                    {
                        dockItems[i].Content = controls[i];
                    }

                    break;


                case MultiViewMode.TabControl:
                    tabRoot!.Visibility = Visibility.Visible;
                    for (int i = 0; i < controls.Count; i++)
                    {
                        tabItems[i].Content = controls[i];
                    }

                    break;


                case MultiViewMode.Mixed:
                    mixRoot!.Visibility = Visibility.Visible;
                    // The first view always goes to the top pane, and view i goes to tab i-1.
                    mainMixItem!.Content = controls[0];
                    for (int i = 1; i < controls.Count; i++)
                    {
                        mixItems[i - 1].Content = controls[i];
                    }

                    break;
            }
        }

        public void CopyButton_Click_COPYDIALOG(object sender, RoutedEventArgs e)
        {
            // The view named MainTLV supplies the document passed to the hook.
            var tlv = GetTLV("MainTLV");

            var pInputDoc = tlv.Model.ContentDataSourceFENRATRA;
            IXPlmDocument pOutputDoc = new CXPlmDocumentClass()
            {
                ParameterList = new CParameterListClass()
            };


            // A false result from the hook cancels closing, and its RETURN structure may carry a
            // reason.
            if (!core.HandleEvent("PreActionOnOKNotify", ref pInputDoc, ref pOutputDoc, tlv))
            {
                var returnStructure = pOutputDoc.ParameterList!.StructureCollection.getItemByName("RETURN");
                var type = returnStructure.getFieldByName("TYPE");
                var message = returnStructure.getFieldByName("MESSAGE");

                // Only TYPE "A" with a non-blank MESSAGE shows a box; other cancellations return
                // silently.
                if (type?.StringValue.ToUpper() == "A")
                {
                    if (!String.IsNullOrWhiteSpace(message?.StringValue))
                    {
                        FenraTraMessageBox.Show("Action canceled during 'PreActionOnOKNotify'.\n\r" + message!.StringValue, "Attention", false, null, FenraTraMessageBox.PictureArt.Info, 0);
                    }
                }

                return;
            }

            // In a modal dialog, setting DialogResult closes it and reports true to the caller of
            // ShowDialog; otherwise the window is closed directly.
            if (System.Windows.Interop.ComponentDispatcher.IsThreadModal)
            {
                Window.GetWindow(this)!.DialogResult = true;
                return;
            }

            Window.GetWindow(this)!.Close();
        }

        public void CreateButton_Click_BOMDIALOG(object sender, RoutedEventArgs e)
        {
            // Same flow as CopyButton_Click_COPYDIALOG, but the hook runs against the view named
            // PartsTLV.
            var tlv = GetTLV("PartsTLV");

            var pInputDoc = tlv.Model.ContentDataSourceFENRATRA;
            IXPlmDocument pOutputDoc = new CXPlmDocumentClass()
            {
                ParameterList = new CParameterListClass()
            };


            if (!core.HandleEvent("PreActionOnOKNotify", ref pInputDoc, ref pOutputDoc, tlv))
            {
                var returnStructure = pOutputDoc.ParameterList!.StructureCollection.getItemByName("RETURN");
                var type = returnStructure.getFieldByName("TYPE");
                var message = returnStructure.getFieldByName("MESSAGE");

                if (type?.StringValue.ToUpper() == "A")
                {
                    if (!String.IsNullOrWhiteSpace(message?.StringValue))
                    {
                        FenraTraMessageBox.Show("Action canceled during 'PreActionOnOKNotify'.\n\r" + message!.StringValue, "Attention", false, null, FenraTraMessageBox.PictureArt.Info, 0);
                    }
                }

                return;
            }

            if (System.Windows.Interop.ComponentDispatcher.IsThreadModal)
            {
                Window.GetWindow(this)!.DialogResult = true;
                return;
            }

            Window.GetWindow(this)!.Close();
        }

        /// <summary>
        /// Public handlers with an (object, EventArgs) signature that switch the layout. SetMode
        /// ignores a switch to the mode already shown.
        /// </summary>
        public void SetDockPanelMode(object sender, EventArgs e)
        {
            SetMode(MultiViewMode.DockPanel);
        }

        public void SetMixedMode(object sender, EventArgs e)
        {
            SetMode(MultiViewMode.Mixed);
        }

        public void SetTabControlMode(object sender, EventArgs e)
        {
            SetMode(MultiViewMode.TabControl);
        }
    }
}
