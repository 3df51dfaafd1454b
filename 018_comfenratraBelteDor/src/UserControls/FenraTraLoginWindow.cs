/*
 * Builds a borderless login dialog in code on top of CommonWND. The environment rows come either
 * from a logon XML file, matched against the current user and machine, or from a table inside a
 * passed-in document. Picking an environment in the combo box rebuilds one label plus text or
 * password box for each field of that row. OK or Enter packs the entered values and the optional
 * header into a new document and raises Try2ConnectNotify. The window stays open until a caller
 * uses SetDialogResult, or Cancel or the close button ends it. An Initialize overload must run
 * before Show.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using System.Xml;
using System.Windows;
using System.Xml;
using System.Xml.Linq;
using System.Xml.XPath;


namespace com.fenratra.BelteDor.UserControls
{
  public class FenraTraLoginWindow
  {
    #region Import
    /// <summary>
    /// Native call used by Show to raise the parent window once ownership is set.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("User32.dll")]
    public static extern bool BringWindowToTop(IntPtr hWnd);
    #endregion
    #region Events
    /// <summary>
    /// Raised by both the OK button and the Enter key with the document built by
    /// GetSelectedConnectParameters. Raising it does not close the window.
    /// </summary>
    public event EventHandler<XPlmComDataTypes.IXPlmDocument> Try2ConnectNotify;
    #endregion
    #region Properties
    /// <summary>
    /// Null until one of the Initialize overloads runs, and each call replaces it with a new
    /// window.
    /// </summary>
    public CommonWND WND { get; set; }
    /// <summary>
    /// Holds one horizontal row per visible or hidden field. It is cleared and refilled on every
    /// environment change and read back when connecting.
    /// </summary>
    private StackPanel STACKPANEL_PARAMETERS { get; set; }
    /// <summary>
    /// Created in both constructors before any layout so Initialize can place it in the footer and
    /// SetStatusText can write to it.
    /// </summary>
    private Label LBL_INFO { get; set; }
    /// <summary>
    /// Common height shared by the labels, text boxes and password boxes, and by the combo box in
    /// the XML-file path.
    /// </summary>
    private double WPFControlHeight { get; set; } = 26;

    #endregion

    #region CTOR/DTOR
    /// <summary>
    /// Runs once before the type is first used and constructs a Dialog whose instance is discarded.
    /// </summary>
    static FenraTraLoginWindow()
    {
      var dialog = new Dialog();
    }

    /// <summary>
    /// Provides resource texts through GetMessage; each constructor loads the configuration files
    /// first so those lookups can work.
    /// </summary>
    private XPlmComConnector.IXPlmUtilities FenraTraUtils { get; set; }

    /// <summary>
    /// Set only by the document-based Initialize and copied into every outgoing document when not
    /// null.
    /// </summary>
    public XPlmComDataTypes.IStructure FenraTraHeader { get; set; }

    /// <summary>
    /// Takes the path or URI of a logon XML file. LBL_INFO must exist before Initialize because the
    /// footer layout adds it.
    /// </summary>
    public FenraTraLoginWindow(string LogonParamterXML)
    {
      try
      {
        FenraTraUtils = new XPlmComConnector.CXPlmUtilitiesClass();
        FenraTraUtils.ReadXmlConfigurationFiles();
        LBL_INFO = new Label()
        {
          Margin = new Thickness(0, 0, 15, 0),
          Height = 28,
          Name = "LBL_INFO",
          HorizontalContentAlignment = HorizontalAlignment.Right,
          HorizontalAlignment = HorizontalAlignment.Right,
        };
        // Parsing runs first, so a bad or unmatched configuration throws before any window is
        // built.
        Initialize(GetLoginParameter(LogonParamterXML));
      }
      catch (Exception ex)
      {
        throw;
      }
    }

    /// <summary>
    /// Builds no window; the caller must call Initialize with a document before Show.
    /// </summary>
    public FenraTraLoginWindow()
    {
      try
      {
        FenraTraUtils = new XPlmComConnector.CXPlmUtilitiesClass();
        FenraTraUtils.ReadXmlConfigurationFiles();
        LBL_INFO = new Label()
        {
          Margin = new Thickness(0, 0, 15, 0),
          Height = 28,
          Name = "LBL_INFO",
          HorizontalContentAlignment = HorizontalAlignment.Right,
          HorizontalAlignment = HorizontalAlignment.Right,
        };
      }
      catch (Exception ex)
      {
        throw;
      }
    }
    #endregion

    #region Public Methods
    /// <summary>
    /// Throws if no Initialize has run. A non-zero handle makes the native window the owner, so the
    /// dialog stays above it.
    /// </summary>
    public void Show(IntPtr parentWNDHandle = default(IntPtr))
    {
      if (WND == null)
      {
        throw new Exception("FenraTraLoginWindow::Show - Window not initialized.");
      }
      if (parentWNDHandle != IntPtr.Zero)
      {
        // WindowInteropHelper lets a WPF window take a Win32 handle as owner, which the WPF Owner
        // property cannot.
        WindowInteropHelper hwndHelper = new WindowInteropHelper(WND);
        hwndHelper.Owner = parentWNDHandle;
        BringWindowToTop(parentWNDHandle);
      }
      // Blocks until the window closes through SetDialogResult, Cancel or the close button.
      WND.ShowDialog();
    }

    /// <summary>
    /// Goes through the window's dispatcher so it can be called from a thread other than the UI
    /// thread, for example from a Try2ConnectNotify handler. Setting DialogResult on the modal
    /// window closes it.
    /// </summary>
    public void SetDialogResult(bool aDialogResult)
    {
      WND.Dispatcher.Invoke(() =>
      {
        WND.DialogResult = aDialogResult;
      });
    }

    /// <summary>
    /// Also marshalled to the UI thread; it does nothing when the label was never created.
    /// </summary>
    public void SetStatusText(string pInput)
    {
      if (LBL_INFO != null)
      {
        WND.Dispatcher.Invoke(() =>
        {
          LBL_INFO.Content = pInput;
        });
      }
    }
    #endregion

    #region Private Methods
    /// <summary>
    /// Turns the XML file into a LoginParameter table, one field collection per matching logon
    /// element. For example, two logon elements whose children hold the current user and machine
    /// name give two rows, and any default entries are ignored.
    /// </summary>
    private XPlmComDataTypes.ITable GetLoginParameter(string LogonParamterXML)
    {
      try
      {
        XPlmComDataTypes.ITable oRetVal = new XPlmComDataTypes.CTableClass() { Name = "LoginParameter" };
        string machineName = System.Environment.MachineName;
        string computerUserName = System.Environment.UserName;

        List<System.Xml.XmlElement> validConnectionNodes = new List<System.Xml.XmlElement>();
        List<System.Xml.XmlElement> validDefaultConnectionNodes = new List<System.Xml.XmlElement>();

        System.Xml.XmlDocument UserLogonXmlDoc = new System.Xml.XmlDocument();
        // No resolver, so external references in the file are not fetched while loading.
        UserLogonXmlDoc.XmlResolver = null;
        // XmlDocument.Load with a string reads from a file path or URI, not from XML text.
        UserLogonXmlDoc.Load(LogonParamterXML);

        // Matches logon elements at any depth below the document node.
        foreach (System.Xml.XmlElement xliConnectionNode in UserLogonXmlDoc.SelectNodes(".//logon"))
        {
          Dictionary<string, string> currentConnectionValues = new Dictionary<string, string>();
          Dictionary<string, string> currentConnectionAttributes = new Dictionary<string, string>();

          foreach (System.Xml.XmlElement xliChild in xliConnectionNode.SelectNodes("*"))
          {
            // Dictionary.Add throws when one logon element has two children with the same element
            // name.
            currentConnectionValues.Add(xliChild.Name, xliChild.InnerText);
          }

          // A node is personalized when any child text equals the user name and any, possibly
          // other, child text equals the machine name; otherwise a child whose text is exactly
          // "default" marks it as a fallback.
          if (currentConnectionValues.ContainsValue(computerUserName) && currentConnectionValues.ContainsValue(machineName))
          {
            validConnectionNodes.Add(xliConnectionNode);
          }
          else if (currentConnectionValues.ContainsValue("default"))
          {
            validDefaultConnectionNodes.Add(xliConnectionNode);
          }

        }

        List<System.Xml.XmlElement> filteredNodes = new List<System.Xml.XmlElement>();

        // Personalized nodes win outright. Default nodes are used only when no personalized node
        // exists, and having neither throws.
        if (validConnectionNodes.Count > 0)
        {
          filteredNodes = validConnectionNodes;
        }
        else
        {
          if (validDefaultConnectionNodes.Count == 0)
            throw new Exception("GetLoginParameter - Bad configuration. No personalized or single default configuration set. Invoke canceled.");
          filteredNodes = validDefaultConnectionNodes;
        }

        foreach (System.Xml.XmlElement xliFieldCollection in filteredNodes)
        {
          XPlmComDataTypes.IFieldCollection fenratraFieldCollection = new XPlmComDataTypes.CFieldCollectionClass();
          // Each child becomes a field named after the element and holding its text, in document
          // order.
          foreach (System.Xml.XmlElement parameterNode in xliFieldCollection.SelectNodes("*"))
          {
            XPlmComDataTypes.IField fenratraField = new XPlmComDataTypes.CFieldClass();
            fenratraField.Name = parameterNode.Name;
            fenratraField.Value = parameterNode.InnerText;
            // Only a non-blank RES attribute is carried over, as a one-field attribute collection
            // later turned into the label caption.
            if (parameterNode.HasAttributes)
            {
              string ResourceKey = parameterNode.GetAttribute("RES");
              if (!string.IsNullOrWhiteSpace(ResourceKey))
              {
                XPlmComDataTypes.IFieldCollection IFCollection = new XPlmComDataTypes.CFieldCollectionClass();
                IFCollection.AddField("RES", ResourceKey);
                fenratraField.Attributes = IFCollection;
              }
            }
            fenratraFieldCollection.Add(fenratraField);
          }
          oRetVal.Add(fenratraFieldCollection);
        }
        return oRetVal;
      }
      catch (Exception ex)
      {
        throw;
      }
    }

    private void Initialize(XPlmComDataTypes.ITable pInput)
    {
      // Builds the window from the parsed table, with the title and button texts taken from fixed
      // resource ids.
      WND = new CommonWND();
      // WNDICON must resolve to an Image, otherwise the cast or the Source access throws.
      WND.Icon = ((System.Windows.Controls.Image)WND.TryFindResource("WNDICON")).Source;
      Style buttonStyle = WND.TryFindResource("FenraTraButton_BLUE") as Style;
      Style WNDBorder = WND.TryFindResource("FENRATRA_WND_Border") as Style;
      Style comboStyle = WND.TryFindResource("FENRATRAComboBox") as Style;
      Style textboxStyle = WND.TryFindResource("FenraTraTextBox") as Style;

      // Borderless, transparent and fixed in size, so WND_MouseDown supplies dragging and the
      // title bar supplies closing.
      WND.ResizeMode = System.Windows.ResizeMode.NoResize;
      WND.SizeToContent = SizeToContent.WidthAndHeight;
      WND.WindowStyle = WindowStyle.None;
      WND.AllowsTransparency = true;
      WND.WindowStartupLocation = WindowStartupLocation.CenterScreen;
      WND.KeyDown += WND_KeyDown;
      WND.MouseDown += WND_MouseDown;

      System.Windows.Controls.Border rootBorder = new Border();
      FenraTraTitleBar fenratraTitleBar = new FenraTraTitleBar();
      fenratraTitleBar.Title = FenraTraUtils.GetMessage("ARENA0001");
      fenratraTitleBar.Visibility = System.Windows.Visibility.Visible;
      // Only the close button stays usable; it is routed to the same logic as Cancel.
      fenratraTitleBar.WindowMinButton.IsEnabled = false;
      fenratraTitleBar.WindowMinButton.Visibility = System.Windows.Visibility.Collapsed;
      fenratraTitleBar.WindowMaxButton.IsEnabled = false;
      fenratraTitleBar.WindowMaxButton.Visibility = System.Windows.Visibility.Collapsed;
      fenratraTitleBar.WindowCloseButton.IsEnabled = true;
      fenratraTitleBar.WindowCloseButton.Visibility = System.Windows.Visibility.Visible;
      fenratraTitleBar.WindowCloseButton.Click += BTN_WND_CLOSE_Click;

      Grid oGrid = new Grid();
      StackPanel oContainer = new StackPanel()
      {
        Margin = new Thickness(0),
      };

      Label LBL_COMBO = new Label()
      {
        Content = "Environment",
        Margin = new Thickness(20, 0, 0, 0),
        FontWeight = System.Windows.FontWeights.Bold,
        HorizontalContentAlignment = HorizontalAlignment.Right
      };
      LBL_COMBO.Width = 110;

      ComboBox CBX_ENV = new ComboBox()
      {
        Width = 230,
        Style = comboStyle,
        Height = WPFControlHeight,
      };

      // One combo item per table row. The item shows the ENVIRONMENT value and keeps the whole
      // field collection in Tag for the selection handler.
      foreach (XPlmComDataTypes.IFieldCollection oFieldCollection in pInput.FieldCollectionTable)
      {
        ComboBoxItem oItem = new ComboBoxItem();
        oItem.Content = oFieldCollection.getItemByName2("ENVIRONMENT");
        oItem.Tag = oFieldCollection;
        CBX_ENV.Items.Add(oItem);
      }
      // The handler is attached before SelectedIndex is set below, so the first row fills the
      // parameter panel.
      CBX_ENV.SelectionChanged += CBX_ENV_SelectionChanged;

      StackPanel oStack = new StackPanel();
      oStack.Orientation = Orientation.Horizontal;
      oStack.Margin = new Thickness(10);
      oStack.Children.Add(LBL_COMBO);
      oStack.Children.Add(CBX_ENV);

      STACKPANEL_PARAMETERS = new StackPanel()
      {
        Orientation = Orientation.Vertical,
        Margin = new Thickness(10)
      };

      DockPanel footerPanel = new DockPanel()
      {
        Margin = new Thickness(10, 5, 10, 10),
        FlowDirection = System.Windows.FlowDirection.LeftToRight,
        LastChildFill = true


      };

      System.Windows.Controls.Button BTN_OK = new System.Windows.Controls.Button();
      // Falls back to the literal caption when the resource text is blank.
      if (!string.IsNullOrWhiteSpace(FenraTraUtils.GetMessage("ARENA0006")))
      {
        BTN_OK.Content = FenraTraUtils.GetMessage("ARENA0006");
      }
      else
      {
        BTN_OK.Content = "Ok";
      }
      BTN_OK.Width = 70;
      BTN_OK.Style = buttonStyle;
      BTN_OK.Click += BTN_OK_CLICK;
      BTN_OK.Margin = new Thickness(0, 0, 0, 0);
      DockPanel.SetDock(BTN_OK, Dock.Right);
      BTN_OK.HorizontalAlignment = HorizontalAlignment.Right;

      System.Windows.Controls.Button BTN_CANCEL = new System.Windows.Controls.Button();
      DockPanel.SetDock(BTN_CANCEL, Dock.Right);
      BTN_CANCEL.HorizontalAlignment = HorizontalAlignment.Right;
      BTN_OK.Margin = new Thickness(0, 0, 10, 0);
      if (!string.IsNullOrWhiteSpace(FenraTraUtils.GetMessage("ARENA0007")))
      {
        BTN_CANCEL.Content = FenraTraUtils.GetMessage("ARENA0007");
      }
      else
      {
        BTN_CANCEL.Content = "Cancel";
      }
      BTN_CANCEL.Width = 70;
      BTN_CANCEL.Style = buttonStyle;
      BTN_CANCEL.Click += BTN_CANCEL_CLICK;

      // DockPanel order matters: Cancel docks rightmost, OK docks to its left, and LBL_INFO, added
      // last, fills the rest because LastChildFill is true.
      footerPanel.Children.Add(BTN_CANCEL);
      footerPanel.Children.Add(BTN_OK);
      footerPanel.Children.Add(LBL_INFO);

      oContainer.Children.Add(fenratraTitleBar);
      oContainer.Children.Add(oStack);
      oContainer.Children.Add(STACKPANEL_PARAMETERS);
      oContainer.Children.Add(footerPanel);

      oGrid.Children.Add(oContainer);
      rootBorder.Child = oGrid;
      rootBorder.Style = WNDBorder;
      rootBorder.BorderThickness = new Thickness(1);

      WND.Content = rootBorder;
      // Selecting the first item raises CBX_ENV_SelectionChanged, which builds the field rows.
      CBX_ENV.SelectedIndex = 0;
    }

    /// <summary>
    /// Builds the window from a document whose parameter list supplies the FenraTraHeader and
    /// Resources structures and the LoginParameter table. Resources names the resource ids for the
    /// title and buttons.
    /// </summary>
    public void Initialize(XPlmComDataTypes.IXPlmDocument pInput)
    {
      WND = new CommonWND();
      WND.Icon = ((System.Windows.Controls.Image)WND.TryFindResource("WNDICON")).Source;
      FenraTraHeader = pInput.ParameterList.getStructure("FenraTraHeader");
      XPlmComDataTypes.IStructure hmiResources = pInput.ParameterList.getStructure("Resources");
      XPlmComDataTypes.ITable logonTable = pInput.ParameterList.getTable("LoginParameter");


      Style buttonStyle = WND.TryFindResource("FenraTraButton_BLUE") as Style;
      Style WNDBorder = WND.TryFindResource("FENRATRA_WND_Border") as Style;
      Style comboStyle = WND.TryFindResource("FENRATRAComboBox") as Style;
      Style textboxStyle = WND.TryFindResource("FenraTraTextBox") as Style;

      WND.ResizeMode = System.Windows.ResizeMode.NoResize;
      WND.SizeToContent = SizeToContent.WidthAndHeight;
      WND.WindowStyle = System.Windows.WindowStyle.None;
      WND.AllowsTransparency = true;
      WND.WindowStartupLocation = WindowStartupLocation.CenterScreen;
      WND.KeyDown += WND_KeyDown;
      WND.MouseDown += WND_MouseDown;

      System.Windows.Controls.Border rootBorder = new System.Windows.Controls.Border();
      FenraTraTitleBar fenratraTitleBar = new FenraTraTitleBar();
      // When the title resource id is blank, a fixed English title is used instead.
      string wndTitleResource = hmiResources.FieldCollection.getItemByName2("WNDTitelResource");
      if (!string.IsNullOrWhiteSpace(wndTitleResource))
      {
        fenratraTitleBar.Title = FenraTraUtils.GetMessage(wndTitleResource);
      }
      else
      {
        fenratraTitleBar.Title = "PLM Login Dialog";
      }
      fenratraTitleBar.Visibility = System.Windows.Visibility.Visible;
      fenratraTitleBar.WindowMinButton.IsEnabled = false;
      fenratraTitleBar.WindowMinButton.Visibility = System.Windows.Visibility.Collapsed;
      fenratraTitleBar.WindowMaxButton.IsEnabled = false;
      fenratraTitleBar.WindowMaxButton.Visibility = System.Windows.Visibility.Collapsed;
      fenratraTitleBar.WindowCloseButton.IsEnabled = true;
      fenratraTitleBar.WindowCloseButton.Visibility = System.Windows.Visibility.Visible;
      fenratraTitleBar.WindowCloseButton.Click += BTN_WND_CLOSE_Click;

      Grid oGrid = new Grid();
      StackPanel oContainer = new StackPanel()
      {
        Margin = new Thickness(0),
      };



      Label LBL_COMBO = new Label()
      {
        Content = "Environment",
        Margin = new Thickness(100, 0, 0, 0),
        FontWeight = System.Windows.FontWeights.Bold,
        HorizontalContentAlignment = System.Windows.HorizontalAlignment.Right
      };
      LBL_COMBO.Width = 110;

      ComboBox CBX_ENV = new ComboBox()
      {
        Width = 150,
        Style = comboStyle,
      };

      // Same item setup as the file-based path: ENVIRONMENT shown, full row kept in Tag.
      foreach (XPlmComDataTypes.IFieldCollection oFieldCollection in logonTable.FieldCollectionTable)
      {
        ComboBoxItem oItem = new ComboBoxItem();
        oItem.Content = oFieldCollection.getItemByName2("ENVIRONMENT");
        oItem.Tag = oFieldCollection;
        CBX_ENV.Items.Add(oItem);
      }
      CBX_ENV.SelectionChanged += CBX_ENV_SelectionChanged;

      StackPanel oStack = new StackPanel();
      oStack.Orientation = Orientation.Horizontal;
      oStack.Margin = new Thickness(10);
      oStack.Children.Add(LBL_COMBO);
      oStack.Children.Add(CBX_ENV);


      STACKPANEL_PARAMETERS = new StackPanel()
      {
        Orientation = Orientation.Vertical,
        Margin = new Thickness(10)
      };

      DockPanel footerPanel = new DockPanel()
      {
        Margin = new Thickness(10, 5, 10, 10),
        FlowDirection = System.Windows.FlowDirection.LeftToRight,
        LastChildFill = true


      };

      System.Windows.Controls.Button BTN_OK = new System.Windows.Controls.Button();
      // The button captions are looked up only when Resources names an id; otherwise the literal
      // text is used.
      string okBUttonTextResId = hmiResources.FieldCollection.getItemByName2("BTNOkResource");
      if (!string.IsNullOrWhiteSpace(okBUttonTextResId))
      {
        BTN_OK.Content = FenraTraUtils.GetMessage(okBUttonTextResId);
      }
      else
      {
        BTN_OK.Content = "Ok";
      }
      BTN_OK.Width = 70;
      BTN_OK.Style = buttonStyle;
      BTN_OK.Click += BTN_OK_CLICK;
      BTN_OK.Margin = new Thickness(0, 0, 0, 0);
      DockPanel.SetDock(BTN_OK, Dock.Right);
      BTN_OK.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;

      System.Windows.Controls.Button BTN_CANCEL = new System.Windows.Controls.Button();
      DockPanel.SetDock(BTN_CANCEL, Dock.Right);
      BTN_CANCEL.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
      BTN_OK.Margin = new Thickness(0, 0, 10, 0);
      string cancelBUttonTextResId = hmiResources.FieldCollection.getItemByName2("BTNCancelResource");
      if (!string.IsNullOrWhiteSpace(cancelBUttonTextResId))
      {
        BTN_CANCEL.Content = FenraTraUtils.GetMessage(cancelBUttonTextResId);
      }
      else
      {
        BTN_CANCEL.Content = "Cancel";
      }
      BTN_CANCEL.Width = 70;
      BTN_CANCEL.Style = buttonStyle;
      BTN_CANCEL.Click += BTN_CANCEL_CLICK;

      footerPanel.Children.Add(BTN_CANCEL);
      footerPanel.Children.Add(BTN_OK);
      footerPanel.Children.Add(LBL_INFO);

      oContainer.Children.Add(fenratraTitleBar);
      oContainer.Children.Add(oStack);
      oContainer.Children.Add(STACKPANEL_PARAMETERS);
      oContainer.Children.Add(footerPanel);

      oGrid.Children.Add(oContainer);
      rootBorder.Child = oGrid;
      rootBorder.Style = WNDBorder;
      rootBorder.BorderThickness = new Thickness(1);

      WND.Content = rootBorder;
      // Raises the selection handler for the first environment, as in the other overload.
      CBX_ENV.SelectedIndex = 0;
    }

    /// <summary>
    /// Builds the document handed to Try2ConnectNotify. It holds the header structure when present
    /// and one field per row, keyed by the label Tag and valued from the text or password box.
    /// </summary>
    private XPlmComDataTypes.IXPlmDocument GetSelectedConnectParameters()
    {
      XPlmComDataTypes.IXPlmDocument oRetVal = new XPlmComDataTypes.CXPlmDocumentClass() { ParameterList = new XPlmComDataTypes.CParameterListClass() };
      if (FenraTraHeader != null)
      {
        oRetVal.ParameterList.StructureCollection.Add(FenraTraHeader);
      }
      // Each child is expected to be a row built by CBX_ENV_SelectionChanged, with the Label at
      // index 0 and the input control at index 1. Collapsed rows are included too.
      foreach (StackPanel oControl in STACKPANEL_PARAMETERS.Children)
      {
        // Compares the full type name to tell password rows from text rows.
        if (oControl.Children[1].GetType().FullName == "System.Windows.Controls.PasswordBox")
        {
          oRetVal.ParameterList.FieldCollection.AddField((oControl.Children[0] as Label).Tag as string, (oControl.Children[1] as PasswordBox).Password);
        }
        else
        {
          oRetVal.ParameterList.FieldCollection.AddField((oControl.Children[0] as Label).Tag as string, (oControl.Children[1] as TextBox).Text);
        }
      }
      return oRetVal;
    }
    #endregion

    #region E-Handling
    /// <summary>
    /// Replaces all parameter rows with those of the newly selected environment. The row's field
    /// values become the initial box contents.
    /// </summary>
    private void CBX_ENV_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
    {
      // Takes the first added item, which assumes the event reports a new selection.
      var addedItem = e.AddedItems[0] as ComboBoxItem;


      STACKPANEL_PARAMETERS.Children.Clear();
      XPlmComDataTypes.IFieldCollection environmentFields = addedItem.Tag as XPlmComDataTypes.IFieldCollection;
      Style textboxStyle = WND.TryFindResource("FenraTraTextBox") as Style;
      Style passwordStyle = WND.TryFindResource("FenraTraPasswordBox") as Style;

      foreach (XPlmComDataTypes.IField paraMeter in environmentFields)
      {
        // These fields identify or match the environment, so they get no row and are absent from
        // the connect document.
        if (paraMeter.Name == "ENVIRONMENT" || paraMeter.Name == "COMPUTERUSER" || paraMeter.Name == "COMPUTERNAME")
        {
          continue;
        }

        StackPanel oStack = new StackPanel();
        oStack.Orientation = Orientation.Horizontal;
        oStack.Margin = new Thickness(0, 0, 0, 7);
        string l_ResourceValue = string.Empty;
        Visibility visibleState = Visibility.Visible;
        // Reads the optional per-field attributes RES and VIS; other names are ignored.
        if (paraMeter.Attributes != null)
        {
          foreach (XPlmComDataTypes.IField attribute in paraMeter.Attributes)
          {
            switch (attribute.Name.ToUpper())
            {
              case "RES":
                if (string.IsNullOrWhiteSpace(attribute.StringValue))
                {
                  // Inside the switch, continue moves on to the next attribute and leaves the
                  // caption empty.
                  continue;
                }
                // The caption text comes from the resource id, so fields without RES get an empty
                // label.
                l_ResourceValue = FenraTraUtils.GetMessage(attribute.StringValue);
                break;
              case "VIS":
                if (!string.IsNullOrWhiteSpace(attribute.StringValue))
                {
                  bool isVisible = true;
                  // TryParse leaves isVisible false for any text other than true or false
                  // (case-insensitive). A value such as "no" or "0" therefore also hides the row.
                  bool.TryParse(attribute.StringValue, out isVisible);

                  if (!isVisible)
                  {
                    visibleState = Visibility.Collapsed;
                    // Removing the margin keeps a hidden row from taking up space.
                    oStack.Margin = new Thickness(0);
                  }
                }
                break;
              default:
                break;

            }
          }

        }

        // Tag keeps the field name, which GetSelectedConnectParameters uses as the key of the
        // output field.
        Label l_Label = new Label()
        {
          Visibility = visibleState,
          Content = l_ResourceValue,
          Tag = paraMeter.Name,
          Width = 120,
          Height = WPFControlHeight,
          HorizontalContentAlignment = System.Windows.HorizontalAlignment.Right,
          Margin = new Thickness(0, 0, 10, 0),
        };


        oStack.Children.Add(l_Label);
        // Any field whose name contains "password" in any case, for example "DbPassword", gets a
        // masked box.
        if (paraMeter.Name.IndexOf("password", StringComparison.OrdinalIgnoreCase) >= 0)
        {
          PasswordBox l_Passwordbox = new PasswordBox()
          {
            Password = paraMeter.StringValue,

            Tag = paraMeter.Name,
            Width = 230,
            Height = WPFControlHeight,
            Style = passwordStyle,
            Visibility = visibleState,
          };
          oStack.Children.Add(l_Passwordbox);


        }
        else
        {
          TextBox l_Textbox = new TextBox()
          {
            Text = paraMeter.StringValue,
            Width = 230,
            Height = WPFControlHeight,
            Style = textboxStyle,
            Visibility = visibleState,
          };
          oStack.Children.Add(l_Textbox);
        }

        STACKPANEL_PARAMETERS.Children.Add(oStack);
      }
    }

    /// <summary>
    /// Forwards the current entries to subscribers and wraps any handler exception with context.
    /// Nothing happens when there are no subscribers.
    /// </summary>
    private void BTN_OK_CLICK(object sender, RoutedEventArgs e)
    {
      try
      {
        if (Try2ConnectNotify != null)
          Try2ConnectNotify(this, GetSelectedConnectParameters());
      }
      catch (Exception ex)
      {
        throw new Exception("FenraTraLoginWindow - Try2ConnectNotify failed. Invoke canceled.", ex);
      }
    }
    /// <summary>
    /// Ends the dialog with false when a result is already set; otherwise it closes the window
    /// directly.
    /// </summary>
    private void BTN_CANCEL_CLICK(object sender, RoutedEventArgs e)
    {
      if (WND.DialogResult.HasValue)
      {
        WND.DialogResult = false;
      }
      else
      {
        WND.Close();
      }
    }

    /// <summary>
    /// Same behavior as Cancel, for the title bar's close button.
    /// </summary>
    private void BTN_WND_CLOSE_Click(object sender, RoutedEventArgs e)
    {
      if (WND.DialogResult.HasValue)
      {
        WND.DialogResult = false;
      }
      else
      {
        WND.Close();
      }
    }

    /// <summary>
    /// Enter acts like the OK button, with the same exception wrapping.
    /// </summary>
    private void WND_KeyDown(object sender, System.Windows.Input.KeyEventArgs e)
    {
      if (e.Key == System.Windows.Input.Key.Enter)
      {

        try
        {
          if (Try2ConnectNotify != null)
            Try2ConnectNotify(this, GetSelectedConnectParameters());
        }
        catch (Exception ex)
        {
          throw new Exception("FenraTraLoginWindow - Try2ConnectNotify failed. Invoke canceled.", ex);
        }
      }
    }

    /// <summary>
    /// A left-button press anywhere on the borderless window starts a drag move.
    /// </summary>
    private void WND_MouseDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
    {
      try
      {
        if (e.ChangedButton == System.Windows.Input.MouseButton.Left)
          ((Window)sender).DragMove();
      }
      catch (Exception)
      {
        throw;
      }
    }
    #endregion


  }

}
