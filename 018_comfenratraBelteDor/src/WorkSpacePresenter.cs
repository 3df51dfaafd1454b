/*
 * Builds the workspace view of the main dialog and switches the PLM connection on or off from a
 * toggle button. InitControl creates the workspace control from the input parameter list and hides
 * its expand-all and collapse-all buttons. Depending on an options field, it then wraps the
 * control with property-grid support, adds a status bar and places the result in the layout root.
 * GetTLV returns the workspace's file tree list view for any name. The toggle handler keeps
 * core.IsPlmConnected, the button's caption and its checked state in step with the outcome of
 * Connect or Disconnect.
 */
using System;
using System.Windows;
using System.Linq;
using com.fenratra.BelteDor.UserControls;
using com.fenratra.BelteDor.Workspace;
using com.fenratra.BelteDor.TreeListView;
using XPlmComConnector;
using XPlmComDataTypes;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;

namespace com.fenratra.BelteDor
{
    public class WorkSpacePresenter : MainDialogPresenter
    {
        public WorkspaceUC Workspace;
        public WorkSpacePresenter(Core core, IXPlmDocument pInput, IXPlmDocument pOutput) : base(core, pInput, pOutput) { }
        public override void InitControl()
        {
            // pInput comes from the base constructor; Workspace has to be set here before GetTLV
            // is called.
            this.Workspace = new WorkspaceUC(core, this.pInput.ParameterList);
            this.Workspace.InitializeWorkspace();
            if (this.Workspace.FilesInWorkspaceCTRL != null)
            {
                this.Workspace.FilesInWorkspaceCTRL.BTN_EXPAND_ALL.Visibility = Visibility.Collapsed;
                // With the button collapsed, Auto lets the row shrink to zero height; the value 1
                // has no effect for Auto.
                this.Workspace.FilesInWorkspaceCTRL.RowExpand.Height = new GridLength(1, GridUnitType.Auto);

                this.Workspace.FilesInWorkspaceCTRL.BTN_COLLAPSE_ALL.Visibility = Visibility.Collapsed;
                this.Workspace.FilesInWorkspaceCTRL.RowCollapse.Height = new GridLength(1, GridUnitType.Auto);

            }

            /* BEGIN PROPERTYGRID SUPPORT */
            var propertyGridSupportField = pInput?.ParameterList?.getFieldFromStructureCollection("PropertyGridSupport", core.CDTNames.StructureName_Options);
            bool hasPropertyGridSupport;
            // Only a parsable "true", in any letter case, enables the grid; a missing field, a
            // null value or text like "yes" gives false.
            hasPropertyGridSupport = Boolean.TryParse(propertyGridSupportField?.StringValue, out hasPropertyGridSupport) ? hasPropertyGridSupport : false;
            FrameworkElement content;
            if (hasPropertyGridSupport)
            {
                this.Workspace.IsPropertyGridSupport = hasPropertyGridSupport;

                FrameworkElement grid = InitPropertyGridSupport(propertyGridSupportField, this.Workspace, this.Workspace.FilesInWorkspaceCTRL);

                // background border for grid
                var border = new System.Windows.Controls.Border();
                border.Child = grid;
                border.BorderThickness = new Thickness(4);
                // TryFindResource returns null when no resource has this key, and the border is
                // then drawn without a brush.
                border.BorderBrush = (Brush)this.TryFindResource("MainForegroundBrush");


                // The status bar wraps the bordered grid, so both branches end with the same outer
                // structure around different content.
                content = AddStatusBar(border, this.Workspace.FilesInWorkspaceCTRL);
            }
            else
            {
                content = AddStatusBar(this.Workspace, this.Workspace.FilesInWorkspaceCTRL);
            }

            this.LayoutRoot.Children.Add(content);
            /* END PROPERTYGRID SUPPORT */
        }

        public override FenraTraUITreeListView GetTLV(string name)
        {

            // The name argument is not used; every caller gets the same control.
            return this.Workspace.FilesInWorkspaceCTRL;
        }

        public void TriggerPLMConnection_WORKSPACE(object sender, RoutedEventArgs e)
        {
            var tb = sender as ToggleButton;
            // IsChecked already holds the state after the click; Convert.ToBoolean turns an
            // indeterminate null into false, and the catch block uses this value to restore the
            // state from before the click.
            bool lastCheckState = Convert.ToBoolean(tb.IsChecked);
            try
            {
                if (Convert.ToBoolean(tb.IsChecked))
                {
                    // Exactly one registered connector is required; with none or several, the user
                    // is told the endpoint is unavailable and the button is unchecked.
                    if (core.PLMConnector.Count == 1)
                    {
                        var connector = core.PLMConnector.First();
                        // A fresh document with an empty parameter list is passed, so no caller
                        // data reaches Connect.
                        connector.Connect(new CXPlmDocumentClass() { ParameterList = new CParameterListClass() });
                        this.core.IsPlmConnected = true;
                        tb.Content = "Online";
                    }
                    else
                    {
                        FenraTraMessageBox.Show("PLM-Connection Endpoint is not available.", "Attention");
                        tb.IsChecked = false;
                    }
                }
                else
                {
                    if (core.PLMConnector.Count == 1)
                    {
                        var connector = core.PLMConnector.First();
                        connector.Disconnect(new CXPlmDocumentClass() { ParameterList = new CParameterListClass() });
                        this.core.IsPlmConnected = false;
                        tb.Content = "Offline";
                    }
                    else
                    {
                        FenraTraMessageBox.Show("PLM-Connection Endpoint is not available.", "Attention");
                        // After a refused disconnect the button ends unchecked, and IsPlmConnected
                        // is left as it was.
                        tb.IsChecked = false;
                    }
                }
            }
            catch (Exception exp)
            {
                FenraTraMessageBox.Show("PLM-Connection Endpoint is not available. Perhaps you have to start a PLM-Client first?\n\r" + exp.ToString(), "Attention");
                // Sets the toggle to the opposite of the attempted state, back to where it was
                // before the click; the connection flag is cleared in either case, even when a
                // disconnect failed.
                if (lastCheckState)
                {
                    tb.IsChecked = false;
                }
                else
                {
                    tb.IsChecked = true;
                }
                this.core.IsPlmConnected = false;
            }
        }
    }
}
