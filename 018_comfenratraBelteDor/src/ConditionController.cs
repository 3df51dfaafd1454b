/*
 * Decides which context-menu entries are enabled for a selected row by matching each entry's
 * callback conditions against a list of runtime conditions. Before any entry is checked, the
 * runtime list gets a PLM condition if the core reports a PLM connection, and a CAX condition if
 * exactly one CAD adapter matches the row's CadIdentifier. This list is shared with, and changed
 * by, the recursive calls for submenus. Entries are changed in place and the same collection is
 * returned, or null if anything throws. All conditions on one entry must hold together for it to
 * be enabled.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using com.fenratra.BelteDor.ContextMenue;
using com.fenratra.BelteDor.TreeListView;


namespace com.fenratra.BelteDor
{
    /// <summary>
    /// base class for all entries for the callback conditional list
    /// </summary>
    public class ConditionItem
    {
        /// <summary>
        /// Set once in the constructor; the private setter of Type is the only other writer.
        /// </summary>
        private ConditionType _Type;

        public ConditionItem(ConditionType ctype)
        {
            this._Type = ctype;
        }

        public ConditionType Type
        {
            get { return _Type; }
            private set { _Type = value; }
        }
    }
 
    /// <summary>
    /// Handling any callback conditions or runtime conditions. All conditions will combined with a boolean AND 
    /// </summary>
    public class ConditionController
    {
 
        /// <summary>
        /// recursive part for setting up the sensitivity of any selection entry
        /// </summary>
        /// <param name="ContextMenu"></param>
        /// <param name="runtimeConditions"></param>
        /// <param name="dCore"></param>
        /// <param name="row"></param>
        /// <returns></returns>
        public static ObservableCollection<FenraTraContextMenuItem> GetConditionContextMenu(
            ObservableCollection<FenraTraContextMenuItem> ContextMenu,
            List<ConditionItem> runtimeConditions,
            Core dCore,
            RowData row)
        {
            // Any exception, for example from a row whose document has no parameter list, makes
            // the whole call return null; for a recursive call this sets that submenu to null.
            try
            {
                //If the row is null any group was selected
                if (row == null)
                {
                    // A null row leaves the menu untouched, so entries keep whatever IsEnabled
                    // value they already had.
                    return ContextMenu;
                }

                // runtimeConditions is the caller's list and is extended in place, so the PLM and
                // CAX items added here stay visible to the caller and to every recursive call for
                // submenus.
                if (dCore.IsPlmConnected)
                {
                    // only if no other PLM-Connection type exist, add the generic PLM condition 
                    // (otherwise you could not distinguish between them e.g.) Teamcenter "plm2" or Enterprise "plm1"
                    if (!runtimeConditions.Exists(x => x.Type == ConditionType.PLM))
                    {
                        runtimeConditions.Add(new ConditionItem(ConditionType.PLM));
                    }
                }

                var rowsCadIdentifier = row?.CurrentDocument.ParameterList.FieldCollection.getItemByName2("CadIdentifier");
                // The match is plain equality on CadIdentifier; zero matches, or two adapters with
                // the same identifier, leave CAX out, which disables entries that require CAX.
                var matchingCadAdapters = dCore.CommonCADAdapter.Where(x => x.CadIdentifier == rowsCadIdentifier).ToList();

                if (matchingCadAdapters.Count == 1)
                {
                    // The Exists check keeps the list free of duplicates when this runs again for
                    // each submenu.
                    if (!runtimeConditions.Exists(x => x.Type == ConditionType.CAX))
                    {
                        runtimeConditions.Add(new ConditionItem(ConditionType.CAX));
                    }
                }

                foreach (var menuentry in ContextMenu)
                {
                    if (menuentry.SubItems != null && menuentry.SubItems.Count != 0)
                    {
                        // Submenus are evaluated first with the same runtime list; the parent's
                        // own enabled state is decided below, independently of its children's
                        // results.
                        menuentry.SubItems = GetConditionContextMenu(menuentry.SubItems, runtimeConditions, dCore, row);
                    }

                    // if the row is readonly, this has highest priortiy and disables any entries
                    if (row.IsNoEditFlag)
                    {
                        menuentry.IsEnabled = false;
                    }
                    else if (menuentry.CallbackConditions == null)
                    {
                        // No conditions, whether null or an empty list, means the entry is enabled
                        // for any editable row.
                        menuentry.IsEnabled = true;
                    }
                    else if (menuentry.CallbackConditions.Count == 0)
                    {
                        menuentry.IsEnabled = true;
                    }
                    else
                    {
                        // Starts true and only ever flips to false, so one failing condition
                        // disables the entry: with conditions {PLM, CAX} and a runtime list
                        // holding only PLM, the CAX check in the default branch sets it to false.
                        bool menueentryenablecondition = true;
                        foreach (var MenuItemCondition in menuentry.CallbackConditions)
                        {
                            // Matching is on the upper-cased enum name, so the string cases below
                            // correspond to ConditionType member names written in upper case.
                            switch (MenuItemCondition.Type.ToString().ToUpper())
                            {
                                case "MULTISELECT":
                                    // MULTISELECT passes only when the runtime list holds both
                                    // SINGLESELECT and MULTISELECT; otherwise the entry is
                                    // disabled.
                                    if (runtimeConditions.Exists(x => x.Type == ConditionType.SINGLESELECT)
                                        && runtimeConditions.Exists(x => x.Type == MenuItemCondition.Type))
                                    {
                                        // continue moves on to the next condition of the foreach,
                                        // not just out of the switch.
                                        continue;
                                    }
                                    else
                                    {
                                        menueentryenablecondition = false;
                                        continue;
                                    }

                                // CLB requires a row that has collaboration.
                                case "CLB":
                                    if (row == null)
                                    {
                                        menueentryenablecondition = false;
                                        continue;
                                    }
                                    else
                                    {
                                        if (row.HasCollaboration)
                                        {
                                            continue;
                                        }
                                        else
                                        {
                                            menueentryenablecondition = false;
                                            continue;
                                        }
                                    }

                                // NOCLB is the reverse of CLB and requires a row without
                                // collaboration.
                                case "NOCLB":
                                    if (row == null)
                                    {
                                        menueentryenablecondition = false;
                                        continue;
                                    }
                                    else
                                    {
                                        if (row.HasCollaboration)
                                        {
                                            menueentryenablecondition = false;
                                            continue;
                                        }
                                        else
                                        {
                                            continue;
                                        }
                                    }

                                // An EMPTY condition disables the entry whenever it appears.
                                case "EMPTY":
                                    menueentryenablecondition = false;
                                    continue;

                                default:
                                    // if ingredient is missed or some of it is null, menu is disabled
                                    if (!runtimeConditions.Exists(x => x.Type == MenuItemCondition.Type))
                                    {
                                        menueentryenablecondition = false;
                                    }
                                    break;
                            }

                        }
                        // Assigned after every condition is checked, so any earlier IsEnabled
                        // value of the entry is overwritten here.
                        menuentry.IsEnabled = menueentryenablecondition;

                    }
                }
                // The same collection instance is returned, with its entries changed in place.
                return ContextMenu;
            }
            catch (Exception)
            {
                return null;
            }
        }
    }
}
