/*
 * Builds in code a modal dialog for entering a new workspace, with a name box, one checkbox per
 * CAX type row in the configuration, a directory row and OK and Cancel buttons. All members are
 * static, so the window and the button flags are shared and one dialog exists at a time. Show
 * assembles the visual tree, wires the handlers below and blocks in ShowDialog until a handler
 * sets DialogResult. The OK and Cancel handlers record in the two flags which button closed the
 * window.
 */
using System;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using com.fenratra.BelteDor.UserControls;
using System.Windows.Controls;
using XPlmComDataTypes;
using XPlmComConnector;

namespace com.fenratra.BelteDor.Workspace
{
    public class WorkspaceUC_AddNew
    {
        #region Local Properties
        /// <summary>
        /// These flags tell OK from Cancel after ShowDialog returns, because both buttons set
        /// DialogResult to true.
        /// </summary>
        static private bool isCancleButtonPressed = false;
        static private bool isOKButtonPressed = false;

        /// <summary>
        /// Passed to the title bar as it stands, without a GetMessage lookup.
        /// </summary>
        static private string WNDTitle
        {
            get; set;
        } = "NDL0001";

        #endregion


        /// <summary>
        /// The handlers reach the open window through this property, so a second Show replaces the
        /// window they act on.
        /// </summary>
        static private Window WND { get; set; }

        static public void Show()
        {
            try
            {
                // Ensure that an initializeXPlmConfiguration call in done.
                // Reading of predefined values from config and xml files
                IXPlmUtilities xplmUtil = new CXPlmUtilitiesClass();
                // The OK and Cancel captions are read with this object's GetMessage further down,
                // after the configuration files are loaded here.
                xplmUtil.ReadXmlConfigurationFiles();



                WND = new Window();
               
              

                // The style dictionary is merged into the window first so that the TryFindResource
                // calls below can find the named styles. A missing key gives null, and that
                // control keeps its default look.
                Uri ResourceUri = new Uri("pack://application:,,,/FenraTraDialogsStyles;component/FenraTra/FenraTraResourceDictionary.xaml", UriKind.RelativeOrAbsolute);
                ResourceDictionary ResourceDict = new ResourceDictionary();
                ResourceDict.Source = ResourceUri;
                WND.Resources.MergedDictionaries.Add(ResourceDict);

                Style XPlmButtonStyleBlue = WND.TryFindResource("FenraTraButton_BLUE") as Style;
                Style XPlmButtonStyleWhite = WND.TryFindResource("FenraTraButton_WHITE") as Style;
                Style XPlmBorderStyle = WND.TryFindResource("FENRATRA_WND_Border") as Style;
                Style XPlmCheckBoxStyle = WND.TryFindResource("FenraTraCheckBox") as Style;
                Style XPlmTextBoxStyle = WND.TryFindResource("FenraTraTextBox") as Style;



                // Initialize Window properties
                WND.ResizeMode = ResizeMode.NoResize;
                WND.SizeToContent = SizeToContent.Height;
                WND.Width = 400;
                WND.Background = System.Windows.Media.Brushes.Green;
                WND.WindowStyle = WindowStyle.None;
                // WPF accepts AllowsTransparency only together with WindowStyle.None, so the
                // window has no system frame; WND_MouseDown handles moving it.
                WND.AllowsTransparency = true;
                WND.WindowStartupLocation = WindowStartupLocation.CenterScreen;
                // Enter and Escape close the dialog; besides the two buttons these are the only
                // ways out, because the title bar buttons are hidden below.
                WND.KeyDown += new KeyEventHandler(WND_KeyDown);
                WND.MouseDown += new MouseButtonEventHandler(WND_MouseDown);


                // Border for whole window
                Border brd_WND = new Border();

                // Grid
                Grid GRID_WND_Body = new Grid();

                // Add TitleBar
                FenraTraTitleBar titlebar = new FenraTraTitleBar();
                titlebar.Title = WNDTitle;
                titlebar.Visibility = Visibility.Visible;
                titlebar.WindowMinButton.IsEnabled = false;
                titlebar.WindowMinButton.Visibility = Visibility.Hidden;
                titlebar.WindowCloseButton.IsEnabled = false;
                titlebar.WindowCloseButton.Visibility = Visibility.Hidden;
                titlebar.WindowMaxButton.IsEnabled = false;
                titlebar.WindowMaxButton.Visibility = Visibility.Hidden;
                titlebar.HorizontalContentAlignment = HorizontalAlignment.Stretch;
                titlebar.Margin = new Thickness(0, 0, 0, 20);

                // The shared spacing and the fixed label width keep the label column aligned
                // across all rows.
                int borderSpacing = 10;
                int labelTXTWidth = 100;

                StackPanel stackpanel_WND_Body = new StackPanel();
                stackpanel_WND_Body.Orientation = Orientation.Vertical;
                GRID_WND_Body.Children.Add(stackpanel_WND_Body);
                stackpanel_WND_Body.Children.Add(titlebar);


                #region Name TXTBox
                DockPanel dp_WND_Name = new DockPanel();
                dp_WND_Name.Margin = new Thickness(borderSpacing, 0, borderSpacing, borderSpacing);
                dp_WND_Name.LastChildFill = true;

                Label lbl_WND_Name = new Label();
                lbl_WND_Name.Content = "Name";
                lbl_WND_Name.Width = labelTXTWidth;
                lbl_WND_Name.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Right;

                TextBox txt_WND_Name = new TextBox();
                txt_WND_Name.Style = XPlmTextBoxStyle;
                txt_WND_Name.Text = "hallo";
                txt_WND_Name.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Left;

                // Label and text box both dock left, and LastChildFill gives the text box the
                // remaining width.
                DockPanel.SetDock(lbl_WND_Name, Dock.Left);
                dp_WND_Name.Children.Add(lbl_WND_Name);

                DockPanel.SetDock(txt_WND_Name, Dock.Left);
                dp_WND_Name.Children.Add(txt_WND_Name);

                stackpanel_WND_Body.Children.Add(dp_WND_Name);

                #endregion

                #region DockPanelFileExtensions
                DockPanel dp_WND_FileExtensions = new DockPanel();
                dp_WND_FileExtensions.Margin = new Thickness(borderSpacing, 0, borderSpacing, borderSpacing);
                dp_WND_FileExtensions.LastChildFill = true;

                Label lbl_WND_FileExtensions = new Label();
                lbl_WND_FileExtensions.Content = "FileExtensions";
                lbl_WND_FileExtensions.Width = labelTXTWidth;
                lbl_WND_FileExtensions.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Right;
                lbl_WND_FileExtensions.VerticalContentAlignment = System.Windows.VerticalAlignment.Top;

                DockPanel.SetDock(lbl_WND_FileExtensions, Dock.Left);
                dp_WND_FileExtensions.Children.Add(lbl_WND_FileExtensions);

                StackPanel stackpanel_WND_Body_fileextensions = new StackPanel();
                stackpanel_WND_Body_fileextensions.Orientation = Orientation.Vertical;
                stackpanel_WND_Body_fileextensions.HorizontalAlignment = HorizontalAlignment.Left;

                // Read available CAXTypes from definition



                foreach(IFieldCollection cax in WSConfigModel.GetCAXTypeDefinition().FieldCollectionTable)
                {
                    // Gives one checkbox per row of the CAX type table, captioned with the name
                    // and the spaced-out extensions, e.g. "Documents PDF | TXT | DOC | DOCX". A
                    // row without attributes shows an empty name, because ?. yields null and null
                    // concatenates as "".
                    string caxName = cax.Attributes?.getItemByName2("Name");
                    string caxFE = cax.getItemByName2("FileExtensions").Replace("|", " | ");

                    CheckBox cB_WND_FileExtension = new CheckBox();
                    cB_WND_FileExtension.Margin = new Thickness(0, 0, 0, 5);
                    cB_WND_FileExtension.Style = XPlmCheckBoxStyle;
                    cB_WND_FileExtension.Content = caxName + " " + caxFE;
                    stackpanel_WND_Body_fileextensions.Children.Add(cB_WND_FileExtension);
                }

                DockPanel.SetDock(stackpanel_WND_Body_fileextensions, Dock.Left);
                dp_WND_FileExtensions.Children.Add(stackpanel_WND_Body_fileextensions);
                stackpanel_WND_Body.Children.Add(dp_WND_FileExtensions);

                #endregion


                #region DockPanelFolder
                DockPanel dp_WND_Folder = new DockPanel();
                dp_WND_Folder.Margin = new Thickness(borderSpacing, 0, borderSpacing, borderSpacing);
                dp_WND_Folder.LastChildFill = true;

                Label lbl_WND_Folder = new Label();
                lbl_WND_Folder.Content = "Directory";
                lbl_WND_Folder.Width = labelTXTWidth;
                lbl_WND_Folder.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Stretch;

                Button btn_WND_OpenFolder = new Button();
                btn_WND_OpenFolder.Content = " ... ";
                btn_WND_OpenFolder.Width = 25;
                btn_WND_OpenFolder.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Left;
                btn_WND_OpenFolder.Style = XPlmButtonStyleBlue;
                btn_WND_OpenFolder.Click += new RoutedEventHandler(BTN_Folder_Click);

                Label lbl_WND_FolderName = new Label();
                lbl_WND_FolderName.Content = "...";
                lbl_WND_FolderName.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Left;



                DockPanel.SetDock(lbl_WND_Folder, Dock.Left);
                dp_WND_Folder.Children.Add(lbl_WND_Folder);

                DockPanel.SetDock(btn_WND_OpenFolder, Dock.Left);
                dp_WND_Folder.Children.Add(btn_WND_OpenFolder);

                DockPanel.SetDock(lbl_WND_FolderName, Dock.Left);
                dp_WND_Folder.Children.Add(lbl_WND_FolderName);

                stackpanel_WND_Body.Children.Add(dp_WND_Folder);

                #endregion


                #region Button Ok Cancel
                // Both buttons dock right in the order they are added, so OK is rightmost and
                // Cancel sits to its left.
                DockPanel dp_WND_OkCancel = new DockPanel();
                dp_WND_OkCancel.Margin = new Thickness(borderSpacing, 0, borderSpacing, borderSpacing);
                dp_WND_OkCancel.FlowDirection = FlowDirection.LeftToRight;
                dp_WND_OkCancel.LastChildFill = true;

                Button btn_WND_OK = new Button();
                btn_WND_OK.Content = xplmUtil.GetMessage("NDL0035");
                btn_WND_OK.Margin = new Thickness(10, 0, 0, 0);
                btn_WND_OK.HorizontalAlignment = HorizontalAlignment.Right;
                btn_WND_OK.Style = XPlmButtonStyleBlue;
                btn_WND_OK.Width = 60;
                btn_WND_OK.Click += new RoutedEventHandler(BTN_OK_CLICK);

                DockPanel.SetDock(btn_WND_OK, Dock.Right);
                dp_WND_OkCancel.Children.Add(btn_WND_OK);

                Button btn_WND_CANCEL = new Button();
                btn_WND_CANCEL.Content = xplmUtil.GetMessage("NDL0012");
                btn_WND_CANCEL.HorizontalAlignment = HorizontalAlignment.Right;
                btn_WND_CANCEL.Style = XPlmButtonStyleBlue;
                btn_WND_CANCEL.Width = 60;
                btn_WND_CANCEL.Click += new RoutedEventHandler(BTN_CANCEL_CLICK);

                DockPanel.SetDock(btn_WND_CANCEL, Dock.Right);
                dp_WND_OkCancel.Children.Add(btn_WND_CANCEL);

                stackpanel_WND_Body.Children.Add(dp_WND_OkCancel);
                #endregion



                // The grid goes inside a one-pixel styled border, which becomes the whole window
                // content.
                brd_WND.Child = GRID_WND_Body;
                brd_WND.Style = XPlmBorderStyle;
                brd_WND.BorderThickness = new Thickness(1);

                WND.Content = brd_WND;

                // ShowDialog blocks until a handler sets DialogResult. Any exception while
                // building or showing is only logged, so Show returns normally either way.
                WND.ShowDialog();
            }

            catch (Exception ex)
            {
                WorkspaceUC.DCore.Log?.WriteError(ex.ToString());
            }



        }

        private static void BTN_Folder_Click(object sender, RoutedEventArgs e)
        {
        }

        private static void BTN_OK_CLICK(object sender, RoutedEventArgs e)
        {
            isCancleButtonPressed = false;
            isOKButtonPressed = true;
            // Setting DialogResult on a window opened with ShowDialog closes it; the result is
            // true for both buttons, so only the flags carry the choice.
            WND.DialogResult = true;
        }

        private static void BTN_CANCEL_CLICK(object sender, RoutedEventArgs e)
        {
            isCancleButtonPressed = true;
            isOKButtonPressed = false;
            WND.DialogResult = true;
        }
        private static void WND_KeyDown(object sender, KeyEventArgs e)
        {

            // Return and Escape both close with DialogResult true and leave both flags as they
            // were.
            if (e.Key == Key.Return || e.Key == Key.Escape)
            {
                WND.DialogResult = true;
            }


        }

        private static void WND_MouseDown(object sender, MouseButtonEventArgs e)
        {
            try
            {


                // DragMove must run while the left button is down, so other buttons are ignored;
                // it lets the frameless window be moved.
                if (e.ChangedButton == MouseButton.Left)
                {
                    ((Window)sender).DragMove();
                }

            }
            catch (Exception)
            {

                throw;
            }
        }





    }



}
