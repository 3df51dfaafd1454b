/*
 * Declares the COM event interfaces of the licence server, batch queue, global service and
 * workspace service, each paired with an event provider class, and a coclass interface for the
 * batch queue service. The four providers share one release routine. Each finalizer hands
 * EventProviderRelease.Release its connection point, its list of sink helpers and a way to read a
 * helper's cookie. Release then unadvises the sinks under a lock on the provider and drops the
 * connection point.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Threading;

namespace XPlmComService
{
    // The event interfaces and coclass interface that Interop.XPlmComService.cs and
    // workspace_service.cs use, in the form of the other interop types there.

    [ComImport]
    [Guid("F3CE3593-35DF-478F-BBA6-BDDC7E68D8DF")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [TypeLibType(TypeLibTypeFlags.FDispatchable)]
    public interface _ILicenceServerEvents { }

    /// <summary>
    /// ComEventInterface ties the .NET event interface to its source dispatch interface and to the
    /// provider class that implements add and remove for it. The licence server's event interface
    /// declares no events.
    /// </summary>
    [ComEventInterface(typeof(_ILicenceServerEvents), typeof(_ILicenceServerEvents_EventProvider))]
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ComVisible(false)]
    public interface _ILicenceServerEvents_Event { }

    [ComEventInterface(typeof(_IBatchQueueServiceEvents), typeof(_IBatchQueueServiceEvents_EventProvider))]
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ComVisible(false)]
    public interface _IBatchQueueServiceEvents_Event
    {
        /// <summary>
        /// Raised through the batch queue service's source interface; handlers attach through
        /// _IBatchQueueServiceEvents_EventProvider.
        /// </summary>
        event _IBatchQueueServiceEvents_ReadyEventHandler Ready;
    }

    [ComEventInterface(typeof(_IGlobalServiceEvents), typeof(_IGlobalServiceEvents_EventProvider))]
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ComVisible(false)]
    public interface _IGlobalServiceEvents_Event
    {
        event _IGlobalServiceEvents_ParameterListEventHandler ParameterList;
        event _IGlobalServiceEvents_FieldCollectionEventHandler FieldCollection;
    }

    [ComEventInterface(typeof(_IWorkSpaceServiceEvents), typeof(_IWorkSpaceServiceEvents_EventProvider))]
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ComVisible(false)]
    public interface _IWorkSpaceServiceEvents_Event
    {
        event _IWorkSpaceServiceEvents_NewWorkDirectoryNotifyEventHandler NewWorkDirectoryNotify;
    }

    /// <summary>
    /// With CoClass, C# code can write new CBatchQueueService() and get an instance of
    /// CBatchQueueServiceClass typed as this interface, which exposes both the service methods and
    /// the Ready event.
    /// </summary>
    [ComImport]
    [Guid("6A5D4B14-4146-44D3-BF96-42005363B63C")]
    [CoClass(typeof(CBatchQueueServiceClass))]
    public interface CBatchQueueService : IBatchQueueService, _IBatchQueueServiceEvents_Event { }

    // The finalizers of the event providers: they unadvise the sinks still connected. Dispose runs
    // the same and suppresses the finalizer.

    internal static class EventProviderRelease
    {
        internal static void Release(object provider, ref IConnectionPoint connectionPoint, ArrayList sinks, Func<object, int> cookie)
        {
            // Locks on the provider object itself, so any other code that locks the same instance
            // waits until the sinks are unadvised.
            Monitor.Enter(provider);
            try
            {
                // A null connection point means Release already ran, so a second call does
                // nothing.
                if (connectionPoint == null) return;
                if (sinks != null)
                    foreach (object sink in sinks) connectionPoint.Unadvise(cookie(sink));
                // ReleaseComObject accepts only runtime callable wrappers, hence the IsComObject
                // check.
                if (Marshal.IsComObject(connectionPoint)) Marshal.ReleaseComObject(connectionPoint);
                // Clearing the field through the ref parameter clears the provider's own field,
                // which makes the early return above take effect next time.
                connectionPoint = null;
            }
            catch (Exception)
            {
            }
            finally
            {
                Monitor.Exit(provider);
            }
        }
    }

    internal sealed partial class _ILicenceServerEvents_EventProvider
    {
        ~_ILicenceServerEvents_EventProvider() => ReleaseSinks();
        /// <summary>
        /// The lambda lets the shared routine read the cookie from this provider's own sink helper
        /// type.
        /// </summary>
        private void ReleaseSinks() => EventProviderRelease.Release(this, ref m_ConnectionPoint, m_aEventSinkHelpers, s => ((_ILicenceServerEvents_SinkHelper)s).m_dwCookie);
    }

    internal sealed partial class _IBatchQueueServiceEvents_EventProvider
    {
        ~_IBatchQueueServiceEvents_EventProvider() => ReleaseSinks();
        private void ReleaseSinks() => EventProviderRelease.Release(this, ref m_ConnectionPoint, m_aEventSinkHelpers, s => ((_IBatchQueueServiceEvents_SinkHelper)s).m_dwCookie);
    }

    internal sealed partial class _IWorkSpaceServiceEvents_EventProvider
    {
        ~_IWorkSpaceServiceEvents_EventProvider() => ReleaseSinks();
        private void ReleaseSinks() => EventProviderRelease.Release(this, ref m_ConnectionPoint, m_aEventSinkHelpers, s => ((_IWorkSpaceServiceEvents_SinkHelper)s).m_dwCookie);
    }

    internal sealed partial class _IGlobalServiceEvents_EventProvider
    {
        ~_IGlobalServiceEvents_EventProvider() => ReleaseSinks();
        private void ReleaseSinks() => EventProviderRelease.Release(this, ref m_ConnectionPoint, m_aEventSinkHelpers, s => ((_IGlobalServiceEvents_SinkHelper)s).m_dwCookie);
    }
}
