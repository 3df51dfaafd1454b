/*
 * Connects .NET handlers to a COM server's outgoing event interfaces, and declares the COM
 * interfaces and coclass used to reach that server. Each event provider wraps the server object as
 * an IConnectionPointContainer. When the first handler is added, the provider looks up one
 * connection point by interface id and keeps it. Every added handler gets its own sink helper,
 * which is advised to that connection point and kept in a list together with the cookie the server
 * returns. The sink forwards incoming calls to its stored delegate, and removing the last sink
 * releases the connection point so the next add starts over.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Collections;
using System.Threading;
using XPlmComDataTypes;

namespace XPlmComService
{
	/// <summary>
	/// Sink object handed to the server for the licence-server event interface; it holds the advise
	/// cookie.
	/// </summary>
	[TypeLibType(TypeLibTypeFlags.FHidden)]
	[ClassInterface(ClassInterfaceType.None)]
	public sealed class _ILicenceServerEvents_SinkHelper : _ILicenceServerEvents
	{
		/// <summary>
		/// Cookie returned by IConnectionPoint.Advise for this sink; it is zero until the sink has
		/// been advised and is the value passed to Unadvise on removal.
		/// </summary>
		public int m_dwCookie;

		internal _ILicenceServerEvents_SinkHelper()
		{
			m_dwCookie = 0;
		}
	}
	internal sealed partial class _ILicenceServerEvents_EventProvider : _ILicenceServerEvents_Event, IDisposable
	{
		/// <summary>
		/// Server object cast from the constructor argument; the cast throws InvalidCastException
		/// if A_1 does not implement IConnectionPointContainer.
		/// </summary>
		private IConnectionPointContainer m_ConnectionPointContainer;

		/// <summary>
		/// Advised sink helpers; the list is created by Init and set back to null once the last
		/// sink is removed.
		/// </summary>
		private ArrayList m_aEventSinkHelpers;

		/// <summary>
		/// Connection point for the event interface; it is null until the first add and null again
		/// after the last remove, and that null is what makes the next add call Init.
		/// </summary>
		private IConnectionPoint m_ConnectionPoint;

		/// <summary>
		/// Looks up the connection point for the interface id given as a byte array and starts an
		/// empty sink list.
		/// </summary>
		private void Init()
		{
			IConnectionPoint ppCP = null;
			Guid riid = new Guid(new byte[]
			{
				147,
				53,
				206,
				243,
				223,
				53,
				143,
				71,
				187,
				166,
				189,
				220,
				126,
				104,
				216,
				223
			});
			// FindConnectionPoint fills ppCP; the id must name an outgoing interface the server
			// supports.
			m_ConnectionPointContainer.FindConnectionPoint(ref riid, out ppCP);
			m_ConnectionPoint = ppCP;
			m_aEventSinkHelpers = new ArrayList();
		}

		/// <summary>
		/// Only stores the server; no connection point is looked up and no advise is made until a
		/// handler is added.
		/// </summary>
		public _ILicenceServerEvents_EventProvider(object A_1)
		{
			m_ConnectionPointContainer = (IConnectionPointContainer)A_1;
		}

		/// <summary>
		/// Calls ReleaseSinks, then tells the garbage collector not to run a finalizer for this
		/// object.
		/// </summary>
		public void Dispose()
		{
			ReleaseSinks();
			GC.SuppressFinalize(this);
		}
	}
	/// <summary>
	/// Sink for the batch-queue events; one instance exists per added Ready handler, and the server
	/// calls its Ready method through the connection point.
	/// </summary>
	[TypeLibType(TypeLibTypeFlags.FHidden)]
	[ClassInterface(ClassInterfaceType.None)]
	public sealed class _IBatchQueueServiceEvents_SinkHelper : _IBatchQueueServiceEvents
	{
		/// <summary>
		/// Handler this sink forwards to; set by the add accessor right after Advise, and compared
		/// by remove to find the sink.
		/// </summary>
		public _IBatchQueueServiceEvents_ReadyEventHandler m_ReadyDelegate;

		public int m_dwCookie;

		/// <summary>
		/// Forwards the job list to the stored handler; while no handler is set the call is
		/// ignored.
		/// </summary>
		public void Ready(IParameterList pJob)
		{
			if (m_ReadyDelegate != null)
			{
				m_ReadyDelegate(pJob);
			}
		}

		internal _IBatchQueueServiceEvents_SinkHelper()
		{
			m_dwCookie = 0;
			m_ReadyDelegate = null;
		}
	}
	/// <summary>
	/// Handler type for Ready; it is hidden from COM, and the job list is marshalled as a COM
	/// interface pointer.
	/// </summary>
	[ComVisible(false)]
	public delegate void _IBatchQueueServiceEvents_ReadyEventHandler([In] [MarshalAs(UnmanagedType.Interface)] IParameterList pJob);
	internal sealed partial class _IBatchQueueServiceEvents_EventProvider : _IBatchQueueServiceEvents_Event, IDisposable
	{
		private IConnectionPointContainer m_ConnectionPointContainer;

		private ArrayList m_aEventSinkHelpers;

		private IConnectionPoint m_ConnectionPoint;

		/// <summary>
		/// Same lookup as the licence provider, with the batch-queue event interface id; add calls
		/// it under the lock only when no connection point is held.
		/// </summary>
		private void Init()
		{
			IConnectionPoint ppCP = null;
			Guid riid = new Guid(new byte[]
			{
				161,
				98,
				42,
				56,
				26,
				122,
				148,
				69,
				187,
				20,
				246,
				24,
				10,
				204,
				84,
				17
			});
			m_ConnectionPointContainer.FindConnectionPoint(ref riid, out ppCP);
			m_ConnectionPoint = ppCP;
			m_aEventSinkHelpers = new ArrayList();
		}

		public event _IBatchQueueServiceEvents_ReadyEventHandler Ready
		{
			add
			{
				// Locks on the provider itself so that adds and removes do not interleave with
				// Init or with each other's list changes.
				Monitor.Enter(this);
				try
				{
					if (m_ConnectionPoint == null)
					{
						Init();
					}
					int pdwCookie = 0;
					_IBatchQueueServiceEvents_SinkHelper sinkHelper = new _IBatchQueueServiceEvents_SinkHelper();
					// Advise registers the sink and returns its cookie; if Advise throws, the sink
					// is never added to the list and the handler stays unregistered.
					m_ConnectionPoint.Advise(sinkHelper, out pdwCookie);
					sinkHelper.m_dwCookie = pdwCookie;
					// The delegate is stored after Advise, so an event fired in between reaches a
					// sink with a null delegate and is dropped by the null check in Ready.
					sinkHelper.m_ReadyDelegate = value;
					m_aEventSinkHelpers.Add(sinkHelper);
				}
				finally
				{
					Monitor.Exit(this);
				}
			}
			remove
			{
				Monitor.Enter(this);
				try
				{
					// A null list means no handler was added or the last one was removed; removing
					// then does nothing.
					if (m_aEventSinkHelpers != null)
					{
						// count is read once before the loop and not updated after RemoveAt, so
						// the check below still sees the size before removal.
						int count = m_aEventSinkHelpers.Count;
						int num = 0;
						if (0 < count)
						{
							while (true)
							{
								_IBatchQueueServiceEvents_SinkHelper sinkHelper = (_IBatchQueueServiceEvents_SinkHelper)m_aEventSinkHelpers[num];
								// Picks the first sink whose delegate equals value, so a handler
								// added twice has two sinks and needs two removes. A handler that
								// was never added matches nothing, and the loop ends when num
								// reaches count.
								if (sinkHelper.m_ReadyDelegate != null && sinkHelper.m_ReadyDelegate.Equals(value))
								{
									m_aEventSinkHelpers.RemoveAt(num);
									// The sink leaves the list before Unadvise runs, so if
									// Unadvise throws, the sink is already gone from the list.
									m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
									// Example: with two sinks count is 2, so one remove keeps the
									// connection point. With one sink count is 1, so the
									// connection point is released and both fields are cleared,
									// and the next add calls Init again.
									if (count <= 1)
									{
										Marshal.ReleaseComObject(m_ConnectionPoint);
										m_ConnectionPoint = null;
										m_aEventSinkHelpers = null;
									}
									break;
								}
								num++;
								if (num >= count)
								{
									break;
								}
							}
						}
					}
				}
				finally
				{
					Monitor.Exit(this);
				}
			}
		}

		public _IBatchQueueServiceEvents_EventProvider(object A_1)
		{
			m_ConnectionPointContainer = (IConnectionPointContainer)A_1;
		}

		public void Dispose()
		{
			ReleaseSinks();
			GC.SuppressFinalize(this);
		}
	}
	/// <summary>
	/// Sink for the work-space events; each added NewWorkDirectoryNotify handler gets its own
	/// instance.
	/// </summary>
	[TypeLibType(TypeLibTypeFlags.FHidden)]
	[ClassInterface(ClassInterfaceType.None)]
	public sealed class _IWorkSpaceServiceEvents_SinkHelper : _IWorkSpaceServiceEvents
	{
		public _IWorkSpaceServiceEvents_NewWorkDirectoryNotifyEventHandler m_NewWorkDirectoryNotifyDelegate;

		public int m_dwCookie;

		/// <summary>
		/// Passes the work-directory field to the stored handler, or ignores the call while none is
		/// set.
		/// </summary>
		public void NewWorkDirectoryNotify(IField pWorkDirectory)
		{
			if (m_NewWorkDirectoryNotifyDelegate != null)
			{
				m_NewWorkDirectoryNotifyDelegate(pWorkDirectory);
			}
		}

		internal _IWorkSpaceServiceEvents_SinkHelper()
		{
			m_dwCookie = 0;
			m_NewWorkDirectoryNotifyDelegate = null;
		}
	}
	internal sealed partial class _IWorkSpaceServiceEvents_EventProvider : _IWorkSpaceServiceEvents_Event, IDisposable
	{
		private IConnectionPointContainer m_ConnectionPointContainer;

		private ArrayList m_aEventSinkHelpers;

		private IConnectionPoint m_ConnectionPoint;

		private void Init()
		{
			IConnectionPoint ppCP = null;
			Guid riid = new Guid(new byte[]
			{
				252,
				29,
				85,
				47,
				78,
				95,
				158,
				65,
				129,
				170,
				105,
				216,
				66,
				243,
				248,
				14
			});
			m_ConnectionPointContainer.FindConnectionPoint(ref riid, out ppCP);
			m_ConnectionPoint = ppCP;
			m_aEventSinkHelpers = new ArrayList();
		}

		/// <summary>
		/// Add and remove follow the batch-queue Ready pattern: lazy Init under the lock, one
		/// advised sink per handler, and release of the connection point when the last sink goes.
		/// </summary>
		public event _IWorkSpaceServiceEvents_NewWorkDirectoryNotifyEventHandler NewWorkDirectoryNotify
		{
			add
			{
				Monitor.Enter(this);
				try
				{
					if (m_ConnectionPoint == null)
					{
						Init();
					}
					int pdwCookie = 0;
					_IWorkSpaceServiceEvents_SinkHelper sinkHelper = new _IWorkSpaceServiceEvents_SinkHelper();
					m_ConnectionPoint.Advise(sinkHelper, out pdwCookie);
					sinkHelper.m_dwCookie = pdwCookie;
					sinkHelper.m_NewWorkDirectoryNotifyDelegate = value;
					m_aEventSinkHelpers.Add(sinkHelper);
				}
				finally
				{
					Monitor.Exit(this);
				}
			}
			remove
			{
				Monitor.Enter(this);
				try
				{
					if (m_aEventSinkHelpers != null)
					{
						int count = m_aEventSinkHelpers.Count;
						int num = 0;
						if (0 < count)
						{
							while (true)
							{
								_IWorkSpaceServiceEvents_SinkHelper sinkHelper = (_IWorkSpaceServiceEvents_SinkHelper)m_aEventSinkHelpers[num];
								if (sinkHelper.m_NewWorkDirectoryNotifyDelegate != null && sinkHelper.m_NewWorkDirectoryNotifyDelegate.Equals(value))
								{
									m_aEventSinkHelpers.RemoveAt(num);
									m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
									if (count <= 1)
									{
										Marshal.ReleaseComObject(m_ConnectionPoint);
										m_ConnectionPoint = null;
										m_aEventSinkHelpers = null;
									}
									break;
								}
								num++;
								if (num >= count)
								{
									break;
								}
							}
						}
					}
				}
				finally
				{
					Monitor.Exit(this);
				}
			}
		}

		public _IWorkSpaceServiceEvents_EventProvider(object A_1)
		{
			m_ConnectionPointContainer = (IConnectionPointContainer)A_1;
		}

		public void Dispose()
		{
			ReleaseSinks();
			GC.SuppressFinalize(this);
		}
	}
	/// <summary>
	/// Sink for the global-service events with a slot for each of its two handler types; each
	/// instance gets only the one delegate its add accessor sets, so its other method ignores
	/// calls.
	/// </summary>
	[TypeLibType(TypeLibTypeFlags.FHidden)]
	[ClassInterface(ClassInterfaceType.None)]
	public sealed class _IGlobalServiceEvents_SinkHelper : _IGlobalServiceEvents
	{
		public _IGlobalServiceEvents_ParameterListEventHandler m_ParameterListDelegate;

		public _IGlobalServiceEvents_FieldCollectionEventHandler m_FieldCollectionDelegate;

		public int m_dwCookie;

		public void ParameterList(IParameterList pParameterList)
		{
			if (m_ParameterListDelegate != null)
			{
				m_ParameterListDelegate(pParameterList);
			}
		}

		public void FieldCollection(IFieldCollection pFieldCollection)
		{
			if (m_FieldCollectionDelegate != null)
			{
				m_FieldCollectionDelegate(pFieldCollection);
			}
		}

		internal _IGlobalServiceEvents_SinkHelper()
		{
			m_dwCookie = 0;
			m_ParameterListDelegate = null;
			m_FieldCollectionDelegate = null;
		}
	}
	[ComVisible(false)]
	public delegate void _IGlobalServiceEvents_ParameterListEventHandler([In] [MarshalAs(UnmanagedType.Interface)] IParameterList pParameterList);
	[ComVisible(false)]
	public delegate void _IGlobalServiceEvents_FieldCollectionEventHandler([In] [MarshalAs(UnmanagedType.Interface)] IFieldCollection pFieldCollection);
	internal sealed partial class _IGlobalServiceEvents_EventProvider : _IGlobalServiceEvents_Event, IDisposable
	{
		private IConnectionPointContainer m_ConnectionPointContainer;

		private ArrayList m_aEventSinkHelpers;

		private IConnectionPoint m_ConnectionPoint;

		private void Init()
		{
			IConnectionPoint ppCP = null;
			Guid riid = new Guid(new byte[]
			{
				254,
				164,
				3,
				24,
				203,
				65,
				149,
				74,
				139,
				12,
				226,
				8,
				97,
				132,
				103,
				254
			});
			m_ConnectionPointContainer.FindConnectionPoint(ref riid, out ppCP);
			m_ConnectionPoint = ppCP;
			m_aEventSinkHelpers = new ArrayList();
		}

		/// <summary>
		/// ParameterList and FieldCollection share one connection point and one sink list in this
		/// provider.
		/// </summary>
		public event _IGlobalServiceEvents_ParameterListEventHandler ParameterList
		{
			add
			{
				Monitor.Enter(this);
				try
				{
					if (m_ConnectionPoint == null)
					{
						Init();
					}
					int pdwCookie = 0;
					_IGlobalServiceEvents_SinkHelper sinkHelper = new _IGlobalServiceEvents_SinkHelper();
					m_ConnectionPoint.Advise(sinkHelper, out pdwCookie);
					sinkHelper.m_dwCookie = pdwCookie;
					sinkHelper.m_ParameterListDelegate = value;
					m_aEventSinkHelpers.Add(sinkHelper);
				}
				finally
				{
					Monitor.Exit(this);
				}
			}
			remove
			{
				Monitor.Enter(this);
				try
				{
					if (m_aEventSinkHelpers != null)
					{
						int count = m_aEventSinkHelpers.Count;
						int num = 0;
						if (0 < count)
						{
							while (true)
							{
								_IGlobalServiceEvents_SinkHelper sinkHelper = (_IGlobalServiceEvents_SinkHelper)m_aEventSinkHelpers[num];
								// Only sinks holding a ParameterList delegate can match here, but
								// count covers sinks of both events. The connection point is
								// therefore released only when this is the last sink of either
								// kind. For example, with one ParameterList sink and one
								// FieldCollection sink, count is 2, and removing the ParameterList
								// handler keeps the connection point for the other.
								if (sinkHelper.m_ParameterListDelegate != null && sinkHelper.m_ParameterListDelegate.Equals(value))
								{
									m_aEventSinkHelpers.RemoveAt(num);
									m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
									if (count <= 1)
									{
										Marshal.ReleaseComObject(m_ConnectionPoint);
										m_ConnectionPoint = null;
										m_aEventSinkHelpers = null;
									}
									break;
								}
								num++;
								if (num >= count)
								{
									break;
								}
							}
						}
					}
				}
				finally
				{
					Monitor.Exit(this);
				}
			}
		}

		/// <summary>
		/// Advises a sink separate from any ParameterList sink even though both use the same
		/// connection point; each sink forwards only the event whose delegate it holds.
		/// </summary>
		public event _IGlobalServiceEvents_FieldCollectionEventHandler FieldCollection
		{
			add
			{
				Monitor.Enter(this);
				try
				{
					if (m_ConnectionPoint == null)
					{
						Init();
					}
					int pdwCookie = 0;
					_IGlobalServiceEvents_SinkHelper sinkHelper = new _IGlobalServiceEvents_SinkHelper();
					m_ConnectionPoint.Advise(sinkHelper, out pdwCookie);
					sinkHelper.m_dwCookie = pdwCookie;
					sinkHelper.m_FieldCollectionDelegate = value;
					m_aEventSinkHelpers.Add(sinkHelper);
				}
				finally
				{
					Monitor.Exit(this);
				}
			}
			remove
			{
				Monitor.Enter(this);
				try
				{
					if (m_aEventSinkHelpers != null)
					{
						int count = m_aEventSinkHelpers.Count;
						int num = 0;
						if (0 < count)
						{
							while (true)
							{
								_IGlobalServiceEvents_SinkHelper sinkHelper = (_IGlobalServiceEvents_SinkHelper)m_aEventSinkHelpers[num];
								// Same count rule as ParameterList: the connection point is kept
								// while any sink of either event remains.
								if (sinkHelper.m_FieldCollectionDelegate != null && sinkHelper.m_FieldCollectionDelegate.Equals(value))
								{
									m_aEventSinkHelpers.RemoveAt(num);
									m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
									if (count <= 1)
									{
										Marshal.ReleaseComObject(m_ConnectionPoint);
										m_ConnectionPoint = null;
										m_aEventSinkHelpers = null;
									}
									break;
								}
								num++;
								if (num >= count)
								{
									break;
								}
							}
						}
					}
				}
				finally
				{
					Monitor.Exit(this);
				}
			}
		}

		public _IGlobalServiceEvents_EventProvider(object A_1)
		{
			m_ConnectionPointContainer = (IConnectionPointContainer)A_1;
		}

		public void Dispose()
		{
			ReleaseSinks();
			GC.SuppressFinalize(this);
		}
	}
	/// <summary>
	/// Dual COM interface of the batch-queue service; AddJob, at dispatch id 1, takes a job as a
	/// parameter list.
	/// </summary>
	[TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
	[ComImport]
	[Guid("6A5D4B14-4146-44D3-BF96-42005363" + "B63C")]
	public interface IBatchQueueService
	{
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		[DispId(1)]
		void AddJob([MarshalAs(UnmanagedType.Interface)] [In] IParameterList pJob);
	}
	/// <summary>
	/// Outgoing dispatch-only interface for the batch-queue service; its Ready method, at dispatch
	/// id 1, is the one the sink helper implements.
	/// </summary>
	[ComImport]
	[Guid("382A62A1-7A1A-4594-BB14-F6180ACC5411")]
	[TypeLibType(TypeLibTypeFlags.FDispatchable)]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	public interface _IBatchQueueServiceEvents
	{
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		[DispId(1)]
		void Ready([In] [MarshalAs(UnmanagedType.Interface)] IParameterList pJob);
	}
	/// <summary>
	/// Creatable coclass for the batch-queue service; ComSourceInterfaces names its event
	/// interface, and its extern members are supplied at run time rather than by C# bodies.
	/// </summary>
	[ClassInterface(ClassInterfaceType.None)]
	[TypeLibType(TypeLibTypeFlags.FCanCreate)]
	[Guid("37FD4A9F-65E2-47DC-81AB-480F779A" + "F0A2")]
	[ComSourceInterfaces("XPlmComService._IBatchQueueServiceEvents\0\0")]
	[ComImport]
	public class CBatchQueueServiceClass : IBatchQueueService, CBatchQueueService, _IBatchQueueServiceEvents_Event
	{
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		[DispId(1)]
		public virtual extern void AddJob([MarshalAs(UnmanagedType.Interface)] [In] IParameterList pJob);

		/// <summary>
		/// Ready subscriptions on this class go through the COM event interface named in
		/// ComSourceInterfaces.
		/// </summary>
		public virtual extern event _IBatchQueueServiceEvents_ReadyEventHandler Ready;
	}
	/// <summary>
	/// Outgoing dispatch interface for the global service, with ParameterList at dispatch id 1 and
	/// FieldCollection at 2, matching the two methods of its sink helper.
	/// </summary>
	[ComImport]
	[Guid("1803A4FE-41CB-4A95-8B0C-E2086184" + "67FE")]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	[TypeLibType(TypeLibTypeFlags.FDispatchable)]
	public interface _IGlobalServiceEvents
	{
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		[DispId(1)]
		void ParameterList([MarshalAs(UnmanagedType.Interface)] [In] IParameterList pParameterList);

		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		[DispId(2)]
		void FieldCollection([MarshalAs(UnmanagedType.Interface)] [In] IFieldCollection pFieldCollection);
	}
}
