/*
 * Keeps the add-in's list of per-document wrappers and matches Solid Edge documents to them by
 * full path name. A wrapper can be registered by path alone, with no live document. When the
 * document arrives later it is bound, its events are hooked and its edge-bar page is created.
 * Removing a document, or disposing the controller, disposes the wrappers.
 */
#pragma warning disable 3003

using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

using BrileTia;

namespace CyleRel
{
    public class FenraTraSolidEdgeDocumentController:IDisposable
    {
        FenraTraAddIn _addIn=null;
        private bool _disposed=false;

        /// <summary>
        /// Entries are matched by ModelFullName, and both lookups only succeed when exactly one
        /// entry has the name.
        /// </summary>
        private List<FenraTraSolidEdgeDocument> _loadedsolidEdgeDocuments= new List<FenraTraSolidEdgeDocument>();

        public FenraTraSolidEdgeDocumentController(FenraTraAddIn addIn)
        {
            _addIn = addIn;

            _loadedsolidEdgeDocuments = new List<FenraTraSolidEdgeDocument>();
        }

        ~FenraTraSolidEdgeDocumentController()
        {
            Dispose(false);
        }

        #region "Public methods"
        /// <summary>
        /// If exactly one wrapper has this FullName and holds no document yet, the document is
        /// attached, events are hooked and the page is created, in that order. An already bound
        /// wrapper is left unchanged. With no match, or several, a new wrapper is added and given a
        /// page.
        /// </summary>
        public void AddFenraTraSolidEdgeDocument(SolidEdgeFramework.SolidEdgeDocument solidEdgeDocument)
        {
            List<FenraTraSolidEdgeDocument> list;

            //Check document is in the controller
            list = _loadedsolidEdgeDocuments.Where(x => x.ModelFullName == solidEdgeDocument.FullName).ToList();

            if (list.Count==1)
            {
                if (list.First().SolidEdgeDocument==null)
                {
                    list.First().SolidEdgeDocument = solidEdgeDocument;
                    list.First().SetEventHandling();

                    list.First().CreateFenraTraEdgeBarPage();
                }
            }
            else
            {
                var d = new FenraTraSolidEdgeDocument(_addIn,solidEdgeDocument);
                _loadedsolidEdgeDocuments.Add(d);

                d.CreateFenraTraEdgeBarPage();
            }
        }

        /// <summary>
        /// Adds a placeholder with a null document so a later call with the live document can bind
        /// it. It returns null and adds nothing if the name is already listed.
        /// </summary>
        public FenraTraSolidEdgeDocument AddFenraTraSolidEdgeDocument(string modelFullName)
        {
            List<FenraTraSolidEdgeDocument> list;

            //Check document is in the controller
            list = _loadedsolidEdgeDocuments.Where(x => x.ModelFullName == modelFullName).ToList();

            if (list.Count > 0) return null;

            var d = new FenraTraSolidEdgeDocument(_addIn, null);
            d.ModelFullName = modelFullName;
            _loadedsolidEdgeDocuments.Add(d);

            return d;
        }

        /// <summary>
        /// The match is taken out of the list before it is disposed, so Dispose won't dispose it a
        /// second time. Unknown documents are ignored.
        /// </summary>
        public void RemoveFenraTraSolidEdgeDocument(SolidEdgeFramework.SolidEdgeDocument solidEdgeDocument)
        {
            //Check opened document is in the controller
            List<FenraTraSolidEdgeDocument> list = _loadedsolidEdgeDocuments.Where(x => x.ModelFullName == solidEdgeDocument.FullName).ToList();
            if (list.Count == 0) return;

            //Remove document model handler from this controllers 
            _loadedsolidEdgeDocuments.Remove(list.First());

            list.First().Dispose();
        }

        public FenraTraSolidEdgeDocument GetFenraTraSolidEdgeDocument(SolidEdgeFramework.SolidEdgeDocument solidEdgeDocument)
        {
            List<FenraTraSolidEdgeDocument> list;

            //Check document is in the controller
            list = _loadedsolidEdgeDocuments.Where(x => x.ModelFullName == solidEdgeDocument.FullName).ToList();

            if (list.Count == 1) return list.First();
            else return null;
        }

        public FenraTraSolidEdgeDocument GetFenraTraSolidEdgeDocument(string modelFullName)
        {
            List<FenraTraSolidEdgeDocument> list;

            //Check document is in the controller
            list = _loadedsolidEdgeDocuments.Where(x => x.ModelFullName == modelFullName).ToList();

            if (list.Count == 1) return list.First();
            else return null;
        }
        #endregion

        #region IDisposable Support
        public void Dispose()
        {
            Dispose(true);

            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// From the finalizer, where disposing is false, only the flag is set. The flag makes
        /// repeated calls do nothing.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (_disposed) return;

            if (disposing)
            {
                //Dispose each document
                foreach (var d in _loadedsolidEdgeDocuments)
                {
                    // An exception from one wrapper is swallowed so the rest are still disposed
                    // and the list gets cleared.
                    try
                    {
                        d.Dispose();
                    }
                    catch { }
                }

                _loadedsolidEdgeDocuments.Clear();
            }

            _disposed= true;
        }
        #endregion

    }


}
