/*
 * Drives the main dialog: it resolves the core from the container, registers itself as view-model
 * provider and popup controller, optionally loads the stored user profile, builds one tab view
 * model per configured tab and selects a starting tab. Window size, position and state are bound
 * properties, and GetDimensions supplies their starting values. A close, from its own command or
 * from any tab's CloseDialog, saves advanced-search defaults, then writes window geometry and each
 * visible tab's list profile to the profile store, and then raises CloseDialog. GetViewModel maps
 * a type name to this object or to one of the selected tab's view models.
 */
using com.fenratra.RalnoLio.Interfaces;
using com.fenratra.RalnoLio.Models;
using com.fenratra.RalnoLio.Utils;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Input;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;

namespace com.fenratra.RalnoLio.ViewModels
{
    public class MainViewModel : ViewModelBase, IViewModelProvider, IPopupController
    {
        #region PUBLIC

        #region Events

        /// <summary>
        /// Raised last in OnCloseDialog, after the saves, and invoked directly, so a handler must
        /// be attached before any close.
        /// </summary>
        public event Action CloseDialog;

        #endregion

        #region PROPERTIES

        public List<TabViewModel> TabList { get; set; } = new List<TabViewModel>();

        /// <summary>
        /// A new command object is built on each read; the command parameter is passed on as the
        /// sender.
        /// </summary>
        public ICommand CloseCommand => new DelegateCommand(x =>
        {
            OnCloseDialog(x, EventArgs.Empty);
        });

        public ICommand MaxCommand => new DelegateCommand(x => { MaxDialog(); });

        /// <summary>
        /// Setting first activates the tab at that index, which may start its data load. An index
        /// outside TabList skips activation but is still stored and announced.
        /// </summary>
        public int SelectedIndex
        {
            get
            { 
                return selectedIndex;
            }
            set
            {
                TabList.ElementAtOrDefault(value)?.Activate();
                selectedIndex = value;
                base.OnPropertyChanged(nameof(SelectedIndex));
            }
        }

        /// <summary>
        /// Null when selectedIndex does not point into TabList, for example when no tab was
        /// created.
        /// </summary>
        public TabViewModel SelectedTab => TabList.ElementAtOrDefault(selectedIndex);

        /// <summary>
        /// Width, Height, Top and Left notify only on a real change. Because NaN never equals
        /// itself, assigning NaN to an unset Top or Left still notifies.
        /// </summary>
        public double Width
        {
            get { return width; }
            set
            {
                if (value == width)
                {
                    return;
                }
                width = value;
                base.OnPropertyChanged(nameof(Width));
            }
        }

        public double Height
        {
            get { return height; }
            set
            {
                if (value == height)
                {
                    return;
                }
                height = value;
                base.OnPropertyChanged(nameof(Height));
            }
        }

        public double Top
        {
            get { return top; }
            set
            {
                if (value == top)
                {
                    return;
                }

                top = value;
                base.OnPropertyChanged(nameof(Top));
            }
        }

        public double Left
        {
            get { return left; }
            set
            {
                if (value == left)
                {
                    return;
                }

                left = value;
                base.OnPropertyChanged(nameof(Left));
            }
        }

        public WindowState WindowState
        {
            get { return windowState; }
            set
            {
                if (value == windowState)
                {
                    return;
                }
                windowState = value;
                base.OnPropertyChanged(nameof(WindowState));
            }
        }

        /// <summary>
        /// Returns width, height, left and top, in that order. It falls back to the defaults when
        /// profiles are disabled or the stored width entry is blank. When width is present, all
        /// four entries are parsed with double.Parse, which reads the same culture format that
        /// GetUserProfile's ToString wrote.
        /// </summary>
        public double[] GetDimensions()
        {
            if (!core.MainOptions.UserProfileEnabled)
            {
                return GetDefaultDimensions();
            }
            var globaleUserProfile = storageService?.ReadData();
            var width = globaleUserProfile?.FieldCollection?.getItemByName2("width");
            var height = globaleUserProfile?.FieldCollection?.getItemByName2("height");
            var left = globaleUserProfile?.FieldCollection?.getItemByName2("left");
            var top = globaleUserProfile?.FieldCollection?.getItemByName2("top");
            if (string.IsNullOrWhiteSpace(width))
            {
                return GetDefaultDimensions();
            }
            return new[]
            {
                double.Parse(width),
                double.Parse(height),
                double.Parse(left),
                double.Parse(top)
            };
        }

        /// <summary>
        /// Setting true starts a background task that sets the property back to false after 1.5
        /// seconds. Setting false only notifies.
        /// </summary>
        public bool ShowPopup
        {
            get { return showPopup; }
            set
            {
                showPopup = value;
                OnPropertyChanged(nameof(ShowPopup));
                if (!showPopup) return;
                System.Threading.Tasks.Task.Run(() =>
                {
                    System.Threading.Thread.Sleep(1500);
                    ShowPopup = false;
                });
            }
        }
        public string PopupText
        {
            get { return popupText; }
            set
            {
                popupText = value;
                OnPropertyChanged(nameof(PopupText));
            }
        }
        public PopupMode PopupMode
        {
            get { return popupMode; }
            set
            {
                popupMode = value;
                OnPropertyChanged(nameof(PopupMode));
            }
        }

        #endregion
        #endregion

        #region PRIVATE

        #region FIELDS

        /// <summary>
        /// Created only when user profiles are enabled and null otherwise, which is why every use
        /// goes through a null-conditional call.
        /// </summary>
        private readonly StorageService storageService;
        private Core core;
        private int selectedIndex;
        private double width;
        private double height;
        /// <summary>
        /// NaN means no saved position, matching the NaN entries that GetDefaultDimensions returns.
        /// </summary>
        private double top = double.NaN;
        private double left = double.NaN;
        private WindowState windowState;
        private bool showPopup;
        private string popupText;
        private PopupMode popupMode;
        #endregion

        #region CTOR

        public MainViewModel(Container container)
        {
            // The core must come first, since logging and the profile option both read from it.
            this.core = container.Resolve<Core>(ContainerKey.Core);

            core.Log?.Enter("MainViewModel");

            // Both registrations must come before SetTabs, because each TabViewModel constructor
            // resolves the popup controller from the container.
            container.Register<MainViewModel>(ContainerKey.ViewModelProvider, this);
            container.Register<MainViewModel>(ContainerKey.PopupController, this);

            if (core.MainOptions.UserProfileEnabled)
            {
                // For example, a prefix P gives the file P_UserProfile.xml. When nothing is stored
                // yet, an empty parameter list is registered, so UserProfile always resolves to a
                // value while profiles are enabled.
                var userProfileFilePath = core.StorageFilePrefix + "_UserProfile.xml";
                this.storageService = new StorageService(userProfileFilePath, "UserProfile");
                var data = this.storageService.ReadData() ?? new XPlmComDataTypes.CParameterListClass();
                container.Register<XPlmComDataTypes.IParameterList>(ContainerKey.UserProfile, data);
            }

            this.SetTabs(container);
            // Runs after all tabs exist. Through the SelectedIndex setter it also activates the
            // chosen tab.
            this.SetSelectedIndex();

            core.Log?.Leave();
        }

        /// <summary>
        /// Configured width and height are used when positive, otherwise 1024 by 768. Position is
        /// NaN, the same as an unset Top and Left.
        /// </summary>
        private double[] GetDefaultDimensions()
        {
            return new double[]
            {
                core.MainOptions.Width > 0 ? core.MainOptions.Width : 1024,
                core.MainOptions.Height > 0 ? core.MainOptions.Height : 768,
                double.NaN,
                double.NaN
            };
        }

        /// <summary>
        /// Only advanced search tabs keep search defaults, and only while the
        /// show-last-search-values option is on.
        /// </summary>
        private void SaveSearchDefaultValues()
        {
            if (!core.MainOptions.ShowLastSearchValues)
            {
                return;
            }
            foreach (AdvancedSearchTabViewModel tab in TabList.OfType<AdvancedSearchTabViewModel>())
            {
                tab.SaveSearchDefaultValues();
            }
        }

        /// <summary>
        /// A maximized window yields an empty collection, so no geometry is written. Otherwise the
        /// four values are stored as culture-formatted strings.
        /// </summary>
        private XPlmComDataTypes.IFieldCollection GetUserProfile()
        {
            var userProfile = new XPlmComDataTypes.CFieldCollectionClass();
            if (this.WindowState == WindowState.Maximized)
            {
                return userProfile;
            }
            userProfile.AddField("width", this.width.ToString());
            userProfile.AddField("height", this.height.ToString());
            userProfile.AddField("left", this.left.ToString());
            userProfile.AddField("top", this.top.ToString());
            return userProfile;
        }

        #endregion

        #region HANDLES

        /// <summary>
        /// Rereads the stored profile and merges into it, so entries not written here survive.
        /// Window fields go in through Update. Each visible tab's list profile replaces any
        /// structure named with that tab's Id, while hidden tabs keep whatever was stored before.
        /// </summary>
        private void SaveUserProfile()
        {
            if (!core.MainOptions.UserProfileEnabled)
            {
                return;
            }
            var globaleUserProfile = this.storageService?.ReadData() ?? new XPlmComDataTypes.CParameterListClass();
            var fieldCollection = this.GetUserProfile();
            globaleUserProfile.FieldCollection.Update(fieldCollection);
            foreach (var tabViewModel in this.TabList)
            {
                if (!tabViewModel.Model.IsVisible)
                {
                    continue;
                }

                globaleUserProfile.StructureCollection.RemoveByName(tabViewModel.Model.Id);
                var structure = tabViewModel.ListViewModel.GetUserProfile();
                globaleUserProfile.StructureCollection.Add(structure);
            }

            this.storageService?.SaveData(globaleUserProfile);
        }

        /// <summary>
        /// The saves come first because CloseDialog ends the dialog.
        /// </summary>
        private void OnCloseDialog(object sender, EventArgs e)
        {
            SaveSearchDefaultValues();
            SaveUserProfile();
            this.CloseDialog();
        }

        #endregion

        #region INIT

        /// <summary>
        /// Tabs are built in config order. An unknown type is logged and skipped, so TabList
        /// positions may differ from config positions. Each tab's CloseDialog is routed here, so a
        /// finished load in any tab saves and closes the whole dialog.
        /// </summary>
        private void SetTabs(Container container)
        {
            var config = container.Resolve<XPlmComDataTypes.IParameterList>(ContainerKey.Config);
            foreach (var tab in ConfigResolver.GetTabs(config))
            {
                TabViewModel tabViewModel = null;
                switch (tab.Type)
                {
                    case TabType.Simple:
                        tabViewModel = new SimpleSearchTabViewModel(tab, container);
                        break;
                    case TabType.Advanced:
                        tabViewModel = new AdvancedSearchTabViewModel(tab, container);
                        break;
                    case TabType.History:
                        tabViewModel = new LoadHistoryTabViewModel(tab, container);
                        break;
                    case TabType.Client:
                        tabViewModel = new LoadFromClientTabViewModel(tab, container);
                        break;
                    default:
                        core?.Log?.WriteWarning($"Unknown tab type {tab.Type}.");
                        continue;
                }

                tabViewModel.CloseDialog += OnCloseDialog;
                TabList.Add(tabViewModel);
            }
        }

        private void MaxDialog()
        {
            WindowState = WindowState == WindowState.Normal ? WindowState.Maximized : WindowState.Normal;
        }

        /// <summary>
        /// Prefers the enabled, visible tab whose Id equals the configured SelectedTabID, otherwise
        /// the first enabled, visible tab. With neither, the setter is never called, so
        /// selectedIndex stays 0 and no tab is activated.
        /// </summary>
        private void SetSelectedIndex()
        {
            var enabledAndVisibleTabs = TabList.Where(x => x.Model.IsEnabled && x.Model.IsVisible);
            var tabViewModel = enabledAndVisibleTabs.FirstOrDefault(x => x.Model.Id == this.core.MainOptions.SelectedTabID) ??
                               enabledAndVisibleTabs.FirstOrDefault();
            if (tabViewModel == null)
            {
                return;
            }
            this.SelectedIndex = TabList.IndexOf(tabViewModel);
        }

        /// <summary>
        /// Searches this assembly's two view-model namespaces for a type with exactly this simple
        /// name, then returns a live instance of it. That instance is this object, the selected
        /// tab, or one of the selected tab's list, property grid, options or search view models. A
        /// type that exists but matches none of these, such as a tab type other than the selected
        /// one, gives null.
        /// </summary>
        public object GetViewModel(string typeName)
        {
            core?.Log?.WriteInfo(string.Empty);
            if (string.IsNullOrWhiteSpace(typeName))
            {
                core?.Log?.WriteWarning("Parameter typeName is null or whitespace.");
                return null;
            }

            const string viewModelsNamespace = "com.fenratra.RalnoLio.ViewModels",
                searchViewModelsNamespace = "com.fenratra.RalnoLio.ViewModels.Search";

            var type = Assembly.GetExecutingAssembly().GetTypes().FirstOrDefault(t =>
                (t.Namespace == viewModelsNamespace || t.Namespace == searchViewModelsNamespace) &&
                t.Name == typeName
            );

            if (type == null)
            {
                core?.Log?.WriteWarning($"Type with name {typeName} does not exsist in the current assembly context.");
                return null;
            }

            if (type == GetType())
            {
                return this;
            }

            var currentTab = SelectedTab;
            if (type == currentTab.GetType())
            {
                return currentTab;
            }
            if (type == currentTab.ListViewModel.GetType())
            {
                return currentTab.ListViewModel;
            }
            if (type == currentTab.PropertyGridViewModel?.GetType())
            {
                return currentTab.PropertyGridViewModel;
            }
            if (type == currentTab.OptionsViewModel.GetType())
            {
                return currentTab.OptionsViewModel;
            }

            if (currentTab is AdvancedSearchTabViewModel advancedSearchTabViewModel)
            {
                if (type == advancedSearchTabViewModel.GetType())
                {
                    return advancedSearchTabViewModel;
                }
                // Only an advanced search tab exposes a SearchViewModel; it may be null.
                if (type == advancedSearchTabViewModel.SearchViewModel?.GetType())
                {
                    return advancedSearchTabViewModel.SearchViewModel;
                }
            }
            if (currentTab is LoadFromClientTabViewModel loadFromClientTabViewModel && type == loadFromClientTabViewModel.GetType())
            {
                return loadFromClientTabViewModel;
            }
            if (currentTab is LoadHistoryTabViewModel loadHistoryTabViewModel && type == loadHistoryTabViewModel.GetType())
            {
                return loadHistoryTabViewModel;
            }
            return null;
        }

        /// <summary>
        /// Mode and text are set before ShowPopup, so the view has both when the popup opens and
        /// its 1.5-second timer starts.
        /// </summary>
        void IPopupController.ShowPopup(string text, PopupMode mode)
        {
            this.PopupMode = mode;
            this.PopupText = text;
            this.ShowPopup = true;
        }
        #endregion

        #endregion

    }
}
