/*
 * Keeps an ordered list of CPDMPMenu entries and finds the first entry by callback, command ID or
 * menu text. Add appends non-null entries, Add2 replaces the whole list with another collection's
 * entries, and List exposes the live list, so callers can also change it directly.
 */
using EPDM.Interop.epdm;
using System;
using System.Collections.Generic;
using XPlmComDataTypes;
using XPlmComConnector;
using System.Runtime.ExceptionServices;
using System.Windows.Forms;
using WelriVik;


namespace PDMPAddin
{
    public class CPDMPMenuCollection
    {
        private List<CPDMPMenu> m_List;

        public CPDMPMenuCollection()
        {
            m_List = new List<CPDMPMenu>();
        }

        public List<CPDMPMenu> List
        {
            get { return m_List; }
        }

        /// <summary>
        /// Discards the current entries and refills the list from aMenuColl in its order. A null
        /// aMenuColl throws after the old list is already replaced, which leaves this collection
        /// empty.
        /// </summary>
        public void Add2(CPDMPMenuCollection aMenuColl)
        {
            try
            {
                m_List = new List<CPDMPMenu>();
                foreach (CPDMPMenu aMenu in aMenuColl.List)
                {
                    m_List.Add(aMenu);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Null entries are skipped silently.
        /// </summary>
        public void Add(CPDMPMenu aMenuEntry)
        {
            try
            {
                if (aMenuEntry != null)
                {
                    m_List.Add(aMenuEntry);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// An index outside 0 to Count-1 throws ArgumentOutOfRangeException.
        /// </summary>
        public void Remove(int aIndex)
        {
            try
            {
                m_List.RemoveAt(aIndex);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Linear search that returns the first match in list order, or null when nothing matches.
        /// Only Callback, CmdID and MenuString are accepted; any other name throws. For CmdID the
        /// value goes through Convert.ToInt32, so "12" finds CmdID 12 and non-numeric text throws
        /// FormatException. A null value converts to 0 and matches entries that had no cmdID.
        /// </summary>
        public CPDMPMenu getMenuItem(string aPropertyName, string aPropertyValue)
        {
            try
            {
                CPDMPMenu res = null;
                switch (aPropertyName)
                {
                    case "Callback":
                        foreach (CPDMPMenu pMenu in List)
                        {
                            if (pMenu.Callback == aPropertyValue)
                            {
                                res = pMenu;
                                break;
                            }
                        }
                        break;
                    case "CmdID":
                        int cmdID = Convert.ToInt32(aPropertyValue);
                        foreach (CPDMPMenu pMenu in List)
                        {
                            if (pMenu.CmdID == cmdID)
                            {
                                res = pMenu;
                                break;
                            }
                        }
                        break;
                    case "MenuString":
                        foreach (CPDMPMenu pMenu in List)
                        {
                            if (pMenu.MenuString == aPropertyValue)
                            {
                                res = pMenu;
                                break;
                            }
                        }
                        break;

                    default:
                        throw new Exception(aPropertyName + " is not a unique property");
                }

                return res;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
