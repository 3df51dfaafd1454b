/*
 * Saves and restores window geometry and tree list view column layouts in a file through
 * StorageService. A profile is a CParameterListClass: window size and position are top-level
 * fields, and each tree list view is a structure named after the control. A column's visibility is
 * the field value, and its width is a field attribute. Reading back uses TryParse on every stored
 * string, so a missing or malformed entry leaves that setting unchanged. Applying a view's layout
 * first checks that the saved column set exactly matches the grid's.
 */
using com.fenratra.BelteDor.TreeListView;
using System.Windows;
using Telerik.Windows.Controls;
using System.Linq;
using XPlmComDataTypes;
using System.Collections.Generic;
using Telerik.Windows.Controls.GridView;

namespace com.fenratra.BelteDor.UserProfile
{
    static class UserProfile
    {
        #region WINDOW
        /// <summary>
        /// Captures the current geometry, then adds a structure for every FenraTraUITreeListView
        /// found under the window, and writes the whole profile.
        /// </summary>
        public static void WND_Save_UserProfile(Window window, string fileName)
        {
            var storageService = new StorageService(fileName);
            var userProfile = new CParameterListClass();

            //// Adding global width and height and top and left as fields.
            userProfile.FieldCollection.AddField("Width", window.ActualWidth.ToString());
            userProfile.FieldCollection.AddField("Height", window.ActualHeight.ToString());
            userProfile.FieldCollection.AddField("Left", window.Left.ToString());
            userProfile.FieldCollection.AddField("Top", window.Top.ToString());

            ////Loading othwise existing data.
            if (window.WindowState != WindowState.Normal)
            {
                // When the window is maximized or minimized, the geometry just added is replaced
                // by the fields already on disk, so the last normal size and position are kept. If
                // nothing is stored yet, no geometry fields are saved.
                var dataOnDisk = storageService.ReadData() ?? new CParameterListClass();
                userProfile.FieldCollection = dataOnDisk.FieldCollection;
            }

            var treeListViews = window.ChildrenOfType<FenraTraUITreeListView>();
            foreach (var child in treeListViews)
            {
                var structure = TLV_Read_UserProfileValues(child);
                userProfile.StructureCollection.Add(structure);
            }
            storageService.SaveData(userProfile);
        }

        /// <summary>
        /// Restores only size and position, each value on its own; tree list view structures in the
        /// same file are not applied here.
        /// </summary>
        public static void WND_Apply_UserProfile(Window window, string fileName)
        {
            var storageService = new StorageService(fileName);
            var data = storageService.ReadData();
            if (data == null)
            {
                return;
            }
            if (double.TryParse(data.FieldCollection.getItemByName2("Height"), out double h))
            {
                window.Height = h;
            }
            if (double.TryParse(data.FieldCollection.getItemByName2("Width"), out double w))
            {
                window.Width = w;
            }
            if (double.TryParse(data.FieldCollection.getItemByName2("Left"), out double l))
            {
                window.Left = l;
            }
            if (double.TryParse(data.FieldCollection.getItemByName2("Top"), out double t))
            {
                window.Top = t;
            }
        }

        #endregion

        #region TLV
        /// <summary>
        /// The saved profile holds only this view's structure and no window fields.
        /// </summary>
        public static void TLV_Save_UserProfile(FenraTraUITreeListView tlv, string fileName)
        {
            var structure = TLV_Read_UserProfileValues(tlv);
            var userProfile = new CParameterListClass();
            userProfile.StructureCollection.Add(structure);

            var storageService = new StorageService(fileName);
            storageService.SaveData(userProfile);
        }

         public static bool TLV_Read_TreeListMode(FenraTraUITreeListView tlv, string fileName)
        {
            var storageService = new StorageService(fileName);
           // A missing file, structure or attribute, or text that isn't a boolean, all fall
           // through to the default of true.
           if ( bool.TryParse(storageService.ReadData()?.getStructure(tlv.Name)?.Attributes?.getItemByName2("TreeListMode"), out bool treeListMode))
                {

                return treeListMode; 
            }
            return true; 
        }
        public static void TLV_Apply_UserProfile(FenraTraUITreeListView tlv, string fileName)
        {
            var storageService = new StorageService(fileName);

            // The structure is found by the control's Name, the same key
            // TLV_Read_UserProfileValues writes.
            var tlvUserProfile = storageService.ReadData()?.getStructure(tlv.Name);

            if (tlvUserProfile == null)
            {
                return;
            }
           TLV_Apply_UserProfile(tlv, tlvUserProfile);
            
        }


        public static void TLV_Apply_UserProfile(FenraTraUITreeListView tlv, IStructure userProfile)
        {
            if (!TLV_Validate_UserProfile(tlv, userProfile))
            {
                return;
            }
            //// Apply Columns
            if (int.TryParse(userProfile.Attributes.getItemByName2("FrozenColumnCount"), out var frozenColumnCount))
            {
                tlv.m_TreeListViewControl.FrozenColumnCount = frozenColumnCount;
            }
            var columns = tlv.m_TreeListViewControl.Columns.OfType<GridViewColumn>();
            var columnsSorted = new List<GridViewColumn>();
            foreach (IField columnUserProfile in userProfile.FieldCollection)
            {
                // First cannot miss here, because validation has ensured that each profile field
                // name matches exactly one column tag.
                GridViewColumn column = columns.First(x => x.Tag.ToString() == columnUserProfile.Name);
                if (bool.TryParse(columnUserProfile.StringValue, out var visible))
                {
                    column.IsVisible = visible;
                }
                if (double.TryParse(columnUserProfile.Attributes.getItemByName2("Width"), out double width))
                {
                  column.Width = width;
                }
                // Columns are collected in profile order, so grid columns A,B,C with saved order
                // C,A,B end up as C,A,B.
                columnsSorted.Add(column);

            }
            // Clearing and re-adding the columns makes the grid order follow the saved display
            // order.
            tlv.m_TreeListViewControl.Columns.Clear();
            tlv.m_TreeListViewControl.Columns.AddRange(columnsSorted);

            ////Apply Settings
            var viewMenu = tlv.MENU_Settings.Items.OfType<RadMenuItem>().FirstOrDefault(x => x.Name == "ProfilesItem");
            // Without the ProfilesItem submenu, the column layout stays applied and only the menu
            // sync is skipped.
            if (viewMenu == null)
            {
                return;
            }
            var Items = viewMenu.Items.OfType<RadMenuItem>().ToList();

            foreach (IField columnUserProfile in userProfile.FieldCollection)
            {
                // A submenu item whose Tag equals a column name is checked to match that column's
                // saved visibility; items without a matching column are left as they are.
                RadMenuItem menuItem = Items.FirstOrDefault(x => x.Tag.ToString() == columnUserProfile.Name);
                if (menuItem != null)
                {
                    if (bool.TryParse(columnUserProfile.StringValue, out var visible))
                    {
                        menuItem.IsChecked = visible;
                    }
                }
            }
            var treeListMenuItem = Items.FirstOrDefault(x => x.Name == "TREELISTMODE");
            if (treeListMenuItem == null)
            {
                return;
            }
            // The check mark follows the model's current tree list mode, not the profile's
            // TreeListMode attribute.
            treeListMenuItem.IsChecked = tlv.Model.IsTreeListMode;
        }

        /// <summary>
        /// Accepts only when the grid's column tags are unique and the profile's field names form
        /// the same set. With grid A,B: profile A,B passes, profile A leaves B over and fails, and
        /// profile A,A fails on the second removal.
        /// </summary>
        private static bool TLV_Validate_UserProfile(FenraTraUITreeListView tlv, IStructure userProfile)
        {
            if (userProfile?.FieldCollection == null)
            {
                return false;
            }
            HashSet<string> uniqueColumns = new HashSet<string>();
            //Check if columns are unique
            foreach (GridViewColumn column in tlv.m_TreeListViewControl.Columns)
            {
                if (!uniqueColumns.Add(column.Tag.ToString()))
                {
                    return false;
                }
            }
            //Check if columns of UserProfile are unique
            foreach (IField column in userProfile.FieldCollection)
            {
                if (string.IsNullOrWhiteSpace(column?.Name))
                {
                    return false;
                }
                // A failed removal means the name is unknown or appears twice in the profile.
                if (!uniqueColumns.Remove(column.Name))
                {
                    return false;
                }
            }
            //Check if columns matches each other
            if (uniqueColumns.Any())
            {
                return false;
            }
            //Looks good!
            return true;
        }

        public static IStructure TLV_Read_UserProfileValues(FenraTraUITreeListView tlv)
        {
            var structure = new CStructureClass();
            structure.Name = tlv.Name;

            structure.Attributes = new CFieldCollectionClass();
            structure.Attributes.AddField("TreeListMode", tlv.Model.IsTreeListMode.ToString());
            structure.Attributes.AddField("FrozenColumnCount", tlv.m_TreeListViewControl.FrozenColumnCount.ToString());

            // Sorting by DisplayIndex saves columns in the order the user sees, including columns
            // dragged to a new place.
            var columns = tlv.m_TreeListViewControl.Columns.OfType<GridViewColumn>().OrderBy(x => x.DisplayIndex).ToList();

            foreach (GridViewColumn column in columns)
            {
                var fenratraField = new CFieldClass();
                fenratraField.Name = column.Tag.ToString();
                // Visibility is stored as the bool's text, which bool.TryParse reads back when the
                // profile is applied.
                fenratraField.Value = column.IsVisible.ToString();

                fenratraField.Attributes = new CFieldCollectionClass();
                // ActualWidth records the rendered width, not the configured Width value.
                fenratraField.Attributes.AddField("Width", column.ActualWidth.ToString());

                structure.FieldCollection.Add(fenratraField);
            }
            return structure;
        }
        #endregion 

        /// <summary>
        /// Returns the storage location that StorageService derives from the given file name.
        /// </summary>
        public static string GetUserProfilePath(string fileName)
        {
            var storageService = new StorageService(fileName);
            return storageService.GetPath();
        }
    }
}
