/*
 * Dialog.handleInvoke connects the caller's input and output documents to the dialog core and
 * MainDialog. It first configures the shared DCore from the input, then builds a MainDialog inside
 * the local function Show. Show runs on the calling thread or on a new STA thread it waits for.
 * SetReturn is the single place that writes the outcome, both for DialogMode None and after the
 * window closes.
 */
using System;
using System.Threading;
using XPlmComDataTypes;

namespace com.fenratra.BelteDor
{
    public partial class Dialog
    {
        /// <summary>
        /// Prepares the core from the configuration (pInput.ParameterList: Options, DataTypeNames, Options field
        /// EventTransactionFile, Options field DialogMode, else the DialogMode property), hands it the PLM connector
        /// and the CAD adapters, opens MainDialog modally (on an STA thread of its own when the caller is MTA) and
        /// writes structure RETURN into pOutput: TYPE "S" when the dialog was confirmed, "A" when it was canceled.
        /// </summary>
        private void handleInvoke(ref IXPlmDocument pInput, ref IXPlmDocument pOutput)
        {
            try
            {
                // The window in front at call time is kept as the owner MainDialog falls back to
                // when WindowBinding is on and no ParentWNDHandle is given; any exception leaves
                // the earlier handle in place.
                this.DCore.InvocatorWNDHandle = GetForegroundWindow();
            }
            catch (Exception)
            {
                // no window handles on this platform
            }
            // Null when pInput is null; the reads below all go through ?. and then yield null.
            IParameterList config = pInput?.ParameterList;
            this.DCore.SetProperties(config);
            // The Contains checks keep repeated invocations on the same core from adding the same
            // connector or adapter twice.
            if (this.PlmConnector != null && !this.DCore.PLMConnector.Contains(this.PlmConnector))
                this.DCore.PLMConnector.Add(this.PlmConnector);
            foreach (var adapter in this.CommonCADAdapter)
                if (!this.DCore.CommonCADAdapter.Contains(adapter))
                    this.DCore.CommonCADAdapter.Add(adapter);

            string options = this.DCore.CDTNames.StructureName_Options;
            string eventFile = config?.getFieldFromStructureCollection("EventTransactionFile", options)?.StringValue;
            // A blank or missing file name leaves EventTransactionFileObject as it was.
            if (!string.IsNullOrWhiteSpace(eventFile))
                this.DCore.EventTransactionFileObject = this.DCore.FenraTraUtils.DOMParse(eventFile);
            // Parsing ignores case, so "workspace" selects WorkSpace; a missing or unknown value
            // keeps the current DialogMode property.
            if (Enum.TryParse(config?.getFieldFromStructureCollection("DialogMode", options)?.StringValue, true, out DialogMode configuredMode))
                this.DialogMode = configuredMode;

            if (pOutput == null)
                pOutput = new CXPlmDocumentClass();
            if (pOutput.ParameterList == null)
                pOutput.ParameterList = new CParameterListClass();
            if (this.DialogMode == DialogMode.None)
            {
                this.DCore.Log?.WriteInfo("DialogMode None: no dialog shown.");
                SetReturn(pOutput, "S");
                return;
            }

            // Ref parameters cannot be captured by a local function, so Show works on these
            // copies.
            IXPlmDocument input = pInput, output = pOutput;
            // Stays null if ShowModal returns null, which counts as canceled below.
            bool? result = null;
            void Show()
            {
                this.mainDialog = new MainDialog(this.DCore, input, output, this.DialogMode);
                result = this.mainDialog.ShowModal();
            }
            // WPF windows need an STA thread; from an MTA caller a new STA thread shows the
            // dialog, and Join blocks until it closes.
            if (Thread.CurrentThread.GetApartmentState() == ApartmentState.STA)
            {
                Show();
            }
            else
            {
                Exception failure = null;
                // An exception on the new thread is captured and rethrown here after Join, so the
                // caller sees it as it would from a direct call.
                Thread thread = new Thread(() => { try { Show(); } catch (Exception e) { failure = e; } });
                thread.SetApartmentState(ApartmentState.STA);
                thread.Start();
                thread.Join();
                if (failure != null)
                    throw failure;
            }
            // Only true counts as confirmed; false and null both give "A".
            SetReturn(pOutput, result == true ? "S" : "A");
        }

        private void SetReturn(IXPlmDocument pOutput, string type)
        {
            // An existing RETURN structure is reused, so repeated calls do not add a second one.
            IStructure ret = pOutput.ParameterList.getStructure(this.DCore.CDTNames.StructureName_RETURN);
            if (ret == null)
            {
                ret = new CStructureClass { Name = this.DCore.CDTNames.StructureName_RETURN };
                pOutput.ParameterList.StructureCollection.Add(ret);
            }
            ret.FieldCollection.Update2(new CFieldClass { Name = "TYPE", Value = type });
            ret.FieldCollection.Update2(new CFieldClass { Name = "MESSAGE", Value = type == "S" ? "" : "Canceled by the user." });
        }
    }
}
