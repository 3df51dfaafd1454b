using com.fenratra.BelteDor.UserControls;
using System.Collections.Generic;
using System.Linq;
using XPlmComDataTypes;

namespace com.fenratra.BelteDor
{
    /// <summary>
    ///     The WPFEvent class handles the ResolveWPFTag-methode and
    ///     holds the eventname of the WPF and the responding methods(FenraTraWPFEventHandler) to call.
    /// </summary>
    public class WPFEvent
    {
        /// <summary>
        ///     The name of the event to handle.
        /// </summary>
        public string EventName { get; private set; }

        /// <summary>
        ///     The list of FenraTraWPFEventHandler to call.
        ///     The FenraTraWPFEventRouter calls the methods in the script or in the DCore.
        /// </summary>
        public List<FenraTraWPFEventHandler> FenraTraWPFEventHandlerCollection { get; private set; }

        public WPFEvent()
        {
            FenraTraWPFEventHandlerCollection = new List<FenraTraWPFEventHandler>();
        }

        /// <summary>
        ///     resolves the FENRATRA tag and returns a object which has the eventname
        ///     and a list of FenraTraWPFEventHandlers which representing methods to call in response to this event.
        ///     Method to resolve the FENRATRA tag.
        /// </summary>
        /// <param name="WPFTag">All EventNames with the corresponding methods in form of "Eventname|FENRATRA_ID>Tagidentifier>Method:Inputparam".</param>
        /// <returns> returns all wpf events with the fenratra event handlers in a list of WPFEvent. </returns>
        public static List<WPFEvent> ResolveWPFTag(string WPFTag)
        {
            WPFTag = WPFTag.Replace("\r\n", "");
            WPFTag = WPFTag.Replace("\n", "");
            WPFTag = WPFTag.Replace(" ", "");

            List<WPFEvent> wpfEvents = new List<WPFEvent>();
            string[] parts = WPFTag.Split(';');

            foreach (string part in parts)
            {
                WPFEvent wpfEvent = new WPFEvent();

                string[] eventParts = part.Split('|');
                wpfEvent.EventName = eventParts[0];

                for (int eventCounter = 1; eventCounter < eventParts.Length; eventCounter++)
                {
                    FenraTraWPFEventHandler fenratraWpfEventHandler = new FenraTraWPFEventHandler();

                    string[] handlerParts = eventParts[eventCounter].Split(':');

                    string[] idTagMethod = handlerParts[0].Split('>');

                    fenratraWpfEventHandler.FenraTraID = idTagMethod[0];
                    fenratraWpfEventHandler.ObjectNames = new List<string>();

                    for (int i = 2; i < idTagMethod.Count(); i++)
                    {
                        fenratraWpfEventHandler.ObjectNames.Add(idTagMethod[i]);
                    }

                    switch (idTagMethod[1])
                    {
                        case "SCRIPT":
                            fenratraWpfEventHandler.Tagidentifier = "SCRIPT";
                            break;
                        case "DCORE":
                            fenratraWpfEventHandler.Tagidentifier = "DCORE";
                            break;
                        default:

                            FenraTraMessageBox.Show("unknown Tag-Identifier\n\r" +
                                "Please make sure the Tag-Identifier is equal to SCRIPT or DCORE.",
                                "Attention", false, null,
                                FenraTraMessageBox.PictureArt.Info, 0);

                            break;
                    }

                    string[] methodInput = handlerParts[1].Split('>');

                    fenratraWpfEventHandler.Method = methodInput[0];
                    fenratraWpfEventHandler.InputParameter = methodInput[1];

                    if (handlerParts.Length == 3)
                    {
                        fenratraWpfEventHandler.TlvId = handlerParts[2];
                    }

                    wpfEvent.FenraTraWPFEventHandlerCollection.Add(fenratraWpfEventHandler);
                }
                wpfEvents.Add(wpfEvent);
            }
            return wpfEvents;
        }

        /// <summary>
        ///     FenraTraWPFEventHandler represents the handling methods for an event.
        /// </summary>
        public class FenraTraWPFEventHandler
        {
            /// <summary>
            ///     The FENRATRA ID of the object with the event which triggers this event handler.
            /// </summary>
            public string FenraTraID { get; set; }

            /// <summary>
            ///     The method to call.
            ///     If the method is called in the script this prefix "" or "s" or "S" must be removed
            ///     by the method in the script otherwise this will not work.
            /// </summary>
            public string Method { get; set; }

            /// <summary>
            ///     The input parameter of the method.
            /// </summary>
            public string InputParameter { get; set; }

            /// <summary>
            ///     This object stores the result of the invoked method.
            /// </summary>
            public object Result { get; set; }

            /// <summary>
            ///     List of all Objects to get there specific addresses.
            /// </summary>
            public List<string> ObjectNames { get; set; }

            /// <summary>
            ///     Identifier Tag for SCRIPT or DCORE.
            /// </summary>
            public string Tagidentifier { get; set; }

            public string TlvId { get; set; }
        }
    }
}
