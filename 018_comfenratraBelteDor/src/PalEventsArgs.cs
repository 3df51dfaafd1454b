/*
 * Event argument classes that carry XPlm documents or fields from the dialog's controls to their
 * handlers. The selection and edit-ended arguments expose their document read-only, while the
 * document and field arguments let a handler replace the value. The script-engine arguments pair
 * an input document with an output document.
 */
using System;
using XPlmComDataTypes;

namespace com.fenratra.BelteDor
{
    public class SelectionChangedEventArgs : EventArgs
    {
        IXPlmDocument fenratraDocument;
        public SelectionChangedEventArgs(IXPlmDocument doc)
        {
            this.fenratraDocument = doc;
        }

        public IXPlmDocument SelectedFenraTraDocument
        {
            get { return fenratraDocument; }
        }
    }

    public class EditEndedEventArgs : EventArgs
    {
        IXPlmDocument fenratraDocument;
        public EditEndedEventArgs(IXPlmDocument doc)
        {
            this.fenratraDocument = doc;
        }

        public IXPlmDocument EditedFenraTraDocument
        {
            get { return fenratraDocument; }
        }
    }

    public class FenraTraDocumentEventArgs : EventArgs
    {
        public FenraTraDocumentEventArgs(IXPlmDocument document)
        {
            this.Document = document;
        }

        public IXPlmDocument Document { get; set; }
    }


    public class FenraTraFieldEventArgs : EventArgs
    {
        public FenraTraFieldEventArgs(IField field)
        {
            this.Field = field;
        }

        public IField Field { get; set; }
    }

    public class FenraTraScriptEngineEventArgs : EventArgs
    {
        /// <summary>
        /// The setters are private, so handlers can work on these documents but cannot swap them
        /// for others.
        /// </summary>
        public IXPlmDocument pInput { get; private set; }
        public IXPlmDocument pOutput { get; private set; }

        public FenraTraScriptEngineEventArgs(IXPlmDocument pInput, IXPlmDocument pOutput)
        {
            this.pInput = pInput;
            this.pOutput = pOutput;
        }
    }
}
