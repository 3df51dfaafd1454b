using System;
using System.Collections.Generic;
using EPDM.Interop.epdm;
using XPlmComDataTypes;

namespace PDMPConnector {
    public partial class CPDMPUtilities {

        /// <summary>Sets the meta data fields: each definition names a field of the document (key) and the name it is given (value).</summary>
        public void setMetaData(Dictionary<string, string> pFieldDefs, ref IXPlmDocument pDoc) {
            if ((pFieldDefs == null) || (pDoc == null) || (pDoc.ParameterList == null)) {
                return;
            }
            foreach (KeyValuePair<string, string> def in pFieldDefs) {
                IField aField = new CFieldClass();
                aField.Name = def.Value;
                aField.Value = pDoc.ParameterList.FieldCollection.getItemByName2(def.Key);
                pDoc.ParameterList.FieldCollection.Update2(aField);
            }
        }

        /// <summary>The files of a batch get: one table per result list (Egflf_*) and per flag asked for, named after it.</summary>
        public void getGetResults(IEdmBatchGet pBatchGet, EdmGetFileListFlag[] pFlags, ref IXPlmDocument pResult) {
            List<Enum> lists = new List<Enum> { EdmGetFileListFlag.Egflf_GetLocked, EdmGetFileListFlag.Egflf_GetRetrieved, EdmGetFileListFlag.Egflf_GetFailed, EdmGetFileListFlag.Egflf_GetUnprocessed };
            foreach (EdmGetFileListFlag flag in pFlags) {
                lists.Add(flag);
            }
            this.addFileListTables(pBatchGet.GetFileList, lists, pResult);
        }

        /// <summary>The files of a batch check-in: one table per result list (Euflf_*) and per flag asked for, named after it.</summary>
        public void getUnlockResults(IEdmBatchUnlock2 pBatchUnlock, EdmUnlockFileListFlag[] pFlags, ref IXPlmDocument pResult) {
            List<Enum> lists = new List<Enum> { EdmUnlockFileListFlag.Euflf_GetUnlocked, EdmUnlockFileListFlag.Euflf_GetUndoLocked, EdmUnlockFileListFlag.Euflf_GetKeptLocked, EdmUnlockFileListFlag.Euflf_GetUnprocessed };
            foreach (EdmUnlockFileListFlag flag in pFlags) {
                lists.Add(flag);
            }
            this.addFileListTables(pBatchUnlock.GetFileList, lists, pResult);
        }

        /// <summary>The files of a batch state change: one table per flag asked for, named after it.</summary>
        public void getChangeStateResults(IEdmBatchChangeState4 pBatchChange, EdmChangeStateFileListFlag[] pFlags, ref IXPlmDocument pResult) {
            List<Enum> lists = new List<Enum>();
            foreach (EdmChangeStateFileListFlag flag in pFlags) {
                lists.Add(flag);
            }
            this.addFileListTables(pBatchChange.GetFileList, lists, pResult);
        }

        private void addFileListTables(Func<int, IEdmSelectionList5> pGetFileList, List<Enum> pLists, IXPlmDocument pResult) {
            if (pResult == null) {
                return;
            }
            foreach (Enum list in pLists) {
                ITable aTable = pResult.ParameterList.getTable(list.ToString());
                if (aTable == null) {
                    aTable = new CTableClass();
                    aTable.Name = list.ToString();
                    pResult.ParameterList.TableCollection.Add(aTable);
                }
                IEdmSelectionList6 aFiles = (IEdmSelectionList6)pGetFileList(Convert.ToInt32(list));
                IEdmPos5 pos = aFiles.GetHeadPosition();
                while (!pos.IsNull) {
                    EdmSelectionObject aSelObject;
                    aFiles.GetNext2(pos, out aSelObject);
                    aTable.FieldCollectionTable.Add(this.getEdmSelectionObjectProperties(aSelObject));
                }
                log(9, string.Format("{0}: {1} files", list, aTable.FieldCollectionTable.Count));
            }
        }
    }
}
