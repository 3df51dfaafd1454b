using System;
using System.Collections.Generic;
using System.Runtime.InteropServices.ComTypes;

namespace FenraTraSolidEdgeUtilities
{
    /// <summary>Joins one sink object to the event interfaces of Solid Edge objects (connection points) and parts them again.</summary>
    public class ConnectionPointController
    {
        private readonly object _sink;
        private readonly List<KeyValuePair<IConnectionPoint, int>> _connections = new List<KeyValuePair<IConnectionPoint, int>>();

        public ConnectionPointController(object sink)
        {
            _sink = sink;
        }

        public void AdviseSink<TInterface>(object source) where TInterface : class
        {
            var container = (IConnectionPointContainer)source;
            Guid guid = typeof(TInterface).GUID;
            IConnectionPoint connectionPoint;
            container.FindConnectionPoint(ref guid, out connectionPoint);
            int cookie;
            connectionPoint.Advise(_sink, out cookie);
            _connections.Add(new KeyValuePair<IConnectionPoint, int>(connectionPoint, cookie));
        }

        public void UnadviseAllSinks()
        {
            foreach (var connection in _connections)
            {
                try
                {
                    connection.Key.Unadvise(connection.Value);
                }
                catch (Exception)
                {
                    // the source is gone already
                }
            }
            _connections.Clear();
        }
    }

    public static class GuidExtensions
    {
        /// <summary>The form of a GUID in registry key names: {XXXXXXXX-XXXX-XXXX-XXXX-XXXXXXXXXXXX}.</summary>
        public static string ToRegistryString(this Guid guid)
        {
            return guid.ToString("B").ToUpperInvariant();
        }
    }
}
