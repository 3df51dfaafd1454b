using System;
using System.Collections.Generic;
using EPDM.Interop.epdm;
using XPlmComDataTypes;

namespace PDMPConnector
{
    /// <summary>
    /// Fills a CAD BOM of the vault: the column definition names one column per field (name: caption, value: the
    /// field of the documents to show, also the card variable the column belongs to); each child document is a row.
    /// </summary>
    public class CadBomBuilder
    {
        private readonly IEdmVault5 m_Vault;
        private readonly CPDMPUtilities m_Utilities;
        private readonly List<string> m_ColumnFields = new List<string>();

        public CadBomBuilder(IEdmVault5 aVault, CPDMPUtilities aUtilities)
        {
            m_Vault = aVault;
            m_Utilities = aUtilities;
        }

        public void createBOMCols(ref IEdmSWBom aBom, IStructure aColumnDefinition)
        {
            if (aColumnDefinition == null)
            {
                return;
            }
            IEdmVariableMgr5 varMgr = (IEdmVariableMgr5)m_Vault;
            foreach (IField column in aColumnDefinition.FieldCollection)
            {
                string sField = string.IsNullOrEmpty(column.StringValue) ? column.Name : column.StringValue;
                object oName = sField;
                IEdmVariable5 variable = varMgr.GetVariable(ref oName);
                aBom.AddColumn(column.Name, variable == null ? 0 : variable.ID);
                m_ColumnFields.Add(sField);
            }
        }

        /// <summary>Adds a row per child document of aDoc, depth first (aLevel: the level of aDoc).</summary>
        public void fillBOM(ref IEdmSWBom aBom, IXPlmDocument aDoc, string aParentPosition, int aLevel)
        {
            if (aDoc.Children == null)
            {
                return;
            }
            int i = 0;
            foreach (IXPlmDocument child in aDoc.Children)
            {
                i++;
                string sPosition = string.IsNullOrEmpty(aParentPosition) ? Convert.ToString(i) : aParentPosition + "." + i;
                object[] cells = new object[m_ColumnFields.Count];
                for (int c = 0; c < m_ColumnFields.Count; c++)
                {
                    cells[c] = child.ParameterList.FieldCollection.getItemByName2(m_ColumnFields[c]);
                }
                aBom.AddRow(cells);
                m_Utilities.log(10, string.Format("BOM row {0} at level {1}", sPosition, aLevel + 1));
                fillBOM(ref aBom, child, sPosition, aLevel + 1);
            }
        }
    }
}
