/*
 * Contract for context-menu hosts. GetControl returns the hosted control as an object. Refresh
 * takes an input document, a string list and a callback-output document.
 */
using com.fenratra.BelteDor.ContextMenue;
using System;
using System.Collections.Generic;
using XPlmComDataTypes;
using EvtaVia;
namespace com.fenratra.BelteDor.ContextMenue
{
    public interface IContextMenuSupport
    {
        object GetControl();
        void Refresh(IXPlmDocument pInput, List<String> refreshCallingMethods, IXPlmDocument runCallbackOutput);
    }
}
