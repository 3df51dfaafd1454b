// Stands in for the document loader of the ComService wrapper (ProgId FenraTraComServiceWrapper.CDocumentLoader),
// which 005_GaltaRia creates by ProgId in InvokeMode CS: it takes the document's fields and reports the load.
using System;
using System.Runtime.InteropServices;
using XPlmComDataTypes;

namespace FenraTraComServiceWrapper
{
    [ProgId("FenraTraComServiceWrapper.CDocumentLoader")]
    public class CDocumentLoader
    {
        public bool LoadDocument(IFieldCollection fields)
        {
            Console.WriteLine("[ComService] loads the document of:");
            Console.WriteLine(fields?.toString());
            return true;
        }
    }
}
