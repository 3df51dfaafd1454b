// Stand-in for the Solid Edge CAD system's interop, not the real product:
// the connection points through which Solid Edge objects deliver their events
// (System.Runtime.InteropServices.ComTypes, in-process, without COM).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

namespace SolidEdgeFramework
{
    /// <summary>
    /// An object that sources events: FindConnectionPoint(typeof(T).GUID) and Advise(sink) join a sink,
    /// Raise&lt;T&gt; calls every joined sink that implements T.
    /// </summary>
    public class EventSource : IConnectionPointContainer
    {
        private readonly Dictionary<Guid, ConnectionPoint> _points = new Dictionary<Guid, ConnectionPoint>();

        protected EventSource(params Type[] eventInterfaces)
        {
            foreach (Type t in eventInterfaces)
                _points[t.GUID] = new ConnectionPoint(this, t);
        }

        public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum)
        {
            throw new NotSupportedException();
        }

        public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP)
        {
            ConnectionPoint point;
            if (!_points.TryGetValue(riid, out point))
                throw new COMException("No connection point for " + riid.ToString("B"), unchecked((int)0x80040200));
            ppCP = point;
        }

        /// <summary>Stand-in: calls every sink joined to the event interface T (in the order of Advise).</summary>
        public void Raise<T>(Action<T> call) where T : class
        {
            foreach (T sink in Sinks<T>())
                call(sink);
        }

        /// <summary>Stand-in: the sinks joined to the event interface T.</summary>
        public List<T> Sinks<T>() where T : class
        {
            ConnectionPoint point;
            if (!_points.TryGetValue(typeof(T).GUID, out point))
                throw new InvalidOperationException(GetType().Name + " does not source " + typeof(T).Name);
            return point.Sinks.Values.OfType<T>().ToList();
        }

        private sealed class ConnectionPoint : IConnectionPoint
        {
            private readonly EventSource _container;
            private readonly Type _interface;
            private int _nextCookie = 1;
            internal readonly SortedDictionary<int, object> Sinks = new SortedDictionary<int, object>();

            internal ConnectionPoint(EventSource container, Type eventInterface)
            {
                _container = container;
                _interface = eventInterface;
            }

            public void GetConnectionInterface(out Guid pIID)
            {
                pIID = _interface.GUID;
            }

            public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC)
            {
                ppCPC = _container;
            }

            public void Advise(object pUnkSink, out int pdwCookie)
            {
                if (pUnkSink == null || !_interface.IsInstanceOfType(pUnkSink))
                    throw new InvalidCastException("The sink does not implement " + _interface.FullName);
                pdwCookie = _nextCookie++;
                Sinks.Add(pdwCookie, pUnkSink);
            }

            public void Unadvise(int dwCookie)
            {
                if (!Sinks.Remove(dwCookie))
                    throw new COMException("Unknown cookie " + dwCookie, unchecked((int)0x80040200));
            }

            public void EnumConnections(out IEnumConnections ppEnum)
            {
                throw new NotSupportedException();
            }
        }
    }
}
