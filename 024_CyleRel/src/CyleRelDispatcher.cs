/*
 * Forwards calls that name a Solid Edge document and an edge bar page identifier to the ActiveX
 * control hosted on that page. Each data method first resolves the control through
 * GetActiveXControl, and returns without acting, or returns null, when no control is found.
 * GetActiveXControl and SetDataTreeListView read the document controller through the
 * FenraTraAddinDispatcher property without a null check, so that property must be assigned before
 * any of these calls. SetDataTreeListView also attaches a generic PLM connector to the control on
 * first use and records selection details on the document before passing the data on.
 */
using Microsoft.Win32;
using SolidEdgeFramework;
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

using XPlmComConnector;
using XPlmEdgeBarActiveXControl;
using SolidEdgeAssembly;
using SolidEdgePart;

using XPlmComDataTypes;
using IParameterList = XPlmComDataTypes.IParameterList;
using Globalization = System.Globalization;
using Diagnostics = System.Diagnostics;
using Reflection = System.Reflection;

using XPlmGlobals = BrileTia.XPlmGlobals;
using Marshal = System.Runtime.InteropServices.Marshal;
using Type = System.Type;
using WelriVik;

namespace CyleRel
{
    // Dispatcher Implementation
    [ComVisible(true)]
    [Guid("A5D720E7-CB69-4F7A-A984-246B2799DB1A")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComSourceInterfaces(typeof(IXPlmAddinEvents))]
    [ProgId("CyleRel.XPlmAddinDispatcher")]
    public class CyleRelDispatcher : IXPlmAddin
    {
        private FenraTraAddIn fenraTraAddinDispatcher;
        public FenraTraAddIn FenraTraAddinDispatcher { get { return fenraTraAddinDispatcher; } set { fenraTraAddinDispatcher = value; } }

        #region IXPlmAddin
        public void SetDataTreeListView(object SEDocumentDispatch, string edgeBarPageIdentifier, XPlmComDataTypes.IXPlmDocument pInput)
        {
            var xPlmActiveXCtrl = GetActiveXControl(SEDocumentDispatch, edgeBarPageIdentifier);
            if (xPlmActiveXCtrl == null)
                return;

            // The connector is fetched only while the control has none, so later calls reuse the
            // one already stored on it.
            if (xPlmActiveXCtrl.GetGenericPLMConnector() == null)
            {
                // Get the ScriptEngine 
                string scriptEngine = xPlmActiveXCtrl.ScriptEngine;
                XPlmComDataTypes.IParameterList ppInput = new CParameterList();
                XPlmComDataTypes.IParameterList ppOutput = new CParameterList();

                // Runs the getGenericPlmInterface macro on the control's script engine; the
                // connector is then read from the GENERIC_PLM_INTERFACE field of the output list.
                FenraTraAddIn.RunMacroAddin(scriptEngine, "getGenericPlmInterface", ref ppInput, ref ppOutput);

                // Retrieve the XPlm generic connector
                XPlmComConnector.IXPlmGenericPlmInterface genericPlmInterface = (IXPlmGenericPlmInterface)ppOutput.getFieldFromFieldCollection("GENERIC_PLM_INTERFACE").Value;

                xPlmActiveXCtrl.SetGenericPLMConnector(genericPlmInterface);
            }

            // Any failure while reading the selection details or finding the document is
            // swallowed, so the tree list view below is still populated.
            try
            {
                XPlmComDataTypes.IStructure details = null;
                if (pInput != null)
                {
                    // The null-conditional operators leave details null when that child or its
                    // parameter list is null, and a null value is still passed to
                    // SetSelectDispatchObjects.
                    details = pInput.Children[1]?.ParameterList?.StructureCollection.getItemByName("SelectDispatchObjects");
                }
                FenraTraSolidEdgeDocument doc = this.FenraTraAddinDispatcher.FenraTraSolidEdgeDocumentController.
                    GetFenraTraSolidEdgeDocument((SolidEdgeFramework.SolidEdgeDocument)SEDocumentDispatch);
                doc.SetSelectDispatchObjects(details);
            }
            catch (Exception)
            {
                // do nothing
            }

            xPlmActiveXCtrl.SetDataTreeListView(pInput);
        }

        public void SetDataPropertyGrid(object SEDocumentDispatch, string edgeBarPageIdentifier, XPlmComDataTypes.IXPlmDocument pInput)
        {
            var xPlmActiveXCtrl = GetActiveXControl(SEDocumentDispatch, edgeBarPageIdentifier);
            if (xPlmActiveXCtrl == null)
                return;

            xPlmActiveXCtrl.SetDataPropertyGrid(pInput);
        }

        public void SetDefinitionPropertyGrid(object SEDocumentDispatch, string edgeBarPageIdentifier, ITable pInput)
        {
            var xPlmActiveXCtrl = GetActiveXControl(SEDocumentDispatch, edgeBarPageIdentifier);
            if (xPlmActiveXCtrl == null)
                return;
            xPlmActiveXCtrl.SetDefinitionPropertyGrid(pInput);

        }
        public ITable GetDefinitionPropertyGrid(object SEDocumentDispatch, string edgeBarPageIdentifier)
        {
            var xPlmActiveXCtrl = GetActiveXControl(SEDocumentDispatch, edgeBarPageIdentifier);
            if (xPlmActiveXCtrl == null)
                return null;
            return xPlmActiveXCtrl.GetDefinitionPropertyGrid();
        }

        /// <summary>
        /// Returns null for a null dispatch, a dispatch that is not a SolidEdgeDocument, a document
        /// the controller does not return, or a page identifier that matches no page.
        /// </summary>
        private XPlmEdgeBarActiveXControl.IXPlmActiveXCtrl GetActiveXControl(object SEDocumentDispatch, string edgeBarPageIdentifier)
        {
            if (SEDocumentDispatch == null)
                return null;
            SolidEdgeFramework.SolidEdgeDocument seDoc = SEDocumentDispatch as SolidEdgeFramework.SolidEdgeDocument;
            if (seDoc == null)
                return null;

            FenraTraSolidEdgeDocument xPlmSolidEdgeDoc = this.FenraTraAddinDispatcher.FenraTraSolidEdgeDocumentController.
                GetFenraTraSolidEdgeDocument(seDoc);
            if (xPlmSolidEdgeDoc == null)
                return null;

            XPlmEdgeBarActiveXControl.IXPlmActiveXCtrl xPlmActiveXCtrl = null;
            // The loop does not stop at a match, so when several pages share the identifier the
            // last one decides the result.
            foreach (FenraTraSolidEdge.AddIn.EdgeBarPage page in xPlmSolidEdgeDoc.EdgeBarPages)
            {
                if (page.PageIdentifier != edgeBarPageIdentifier)
                    continue;

                // A first child control that does not implement IXPlmActiveXCtrl yields null for
                // that page.
                xPlmActiveXCtrl = page.Control.Controls[0] as XPlmEdgeBarActiveXControl.IXPlmActiveXCtrl;
            }
            if (xPlmActiveXCtrl == null)
                return null;

            return xPlmActiveXCtrl;
        }

       /// <summary>
       /// The lists are passed by ref to the utility, but these parameters are by value, so the
       /// caller does not see any reassignment made there.
       /// </summary>
       public void RunMacro(string progID, string methodName, XPlmComDataTypes.IParameterList ppInput, XPlmComDataTypes.IParameterList ppOutput)
        {
            FenraTraAddIn.FenraTraUtils.RunMacro(progID, methodName, ref ppInput, ref ppOutput);
        }
        #endregion IXPlmAddin
    }
}
