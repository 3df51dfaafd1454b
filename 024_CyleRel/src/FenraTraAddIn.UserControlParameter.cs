using BrileTia.FenraTraAddinGUI;
using XPlmComDataTypes;

namespace CyleRel
{
    public partial class FenraTraAddIn
    {
        /// <summary>
        /// What every macro call of the add-in gets (RunMacroAddin): the structure EdgeBarPageIdentifier with the
        /// page identifier of each enabled edge bar (EdgeBar_0, EdgeBar_1, ...), and the table PropertyGrids with one
        /// row per enabled property grid: the fields of the grid's transaction in the add-in file, whose attributes
        /// (Structurename, Attribute, Subtype) say where a property's value stands in the macro's input.
        /// </summary>
        internal IParameterList GetUserControlParameter()
        {
            IParameterList parameter = new CParameterListClass();
            IStructure pages = new CStructureClass { Name = "EdgeBarPageIdentifier" };
            ITable propertyGrids = new CTableClass { Name = "PropertyGrids" };
            int index = 0;
            foreach (var addinGUI in FenraTraGUIModel.FenraTraGUIDescriptions)
            {
                foreach (EdgeBar edgeBar in addinGUI.Value.EdgeBarDefinition.EdgeBars.EdgeBarCollection)
                {
                    if (!edgeBar.enabled) continue;
                    pages.Add(new CFieldClass { Name = "EdgeBar_" + index.ToString(), Value = edgeBar.PageIdentifier });
                    index++;
                    foreach (UserControl userControl in edgeBar.UserControls.UserControlCollection)
                    {
                        if (!userControl.enabled || userControl.name?.ToLower() != "propertygrid" || string.IsNullOrWhiteSpace(userControl.transaction))
                            continue;
                        IParameterList definition = FenraTraUtils.GetXmlParameterList(addinGUI.Value.AddinXML, userControl.transaction, null);
                        if (definition == null || definition.FieldCollection.Count == 0) continue;
                        IFieldCollection row = definition.FieldCollection;
                        if (row.Attributes == null) row.Attributes = new CFieldCollectionClass();
                        row.Attributes.Update2(new CFieldClass { Name = "PageIdentifier", Value = edgeBar.PageIdentifier });
                        propertyGrids.Add(row);
                    }
                }
            }
            parameter.StructureCollection.Add(pages);
            if (propertyGrids.FieldCollectionTable.Count > 0)
                parameter.TableCollection.Add(propertyGrids);
            return parameter;
        }
    }
}
