/*
 * Connects an add-in module to its host and passes the host's lifecycle calls on to COM sinks and
 * .NET handlers. OnConnection, OnStartupComplete, OnBeginShutdown and OnDisconnection each go
 * through RaiseAddinEvent, which reaches the sinks held by the module's single connection point
 * before the module's own events. AddinEvents implements the sink interface and forwards each
 * event to the task panes manager. ExcelApplicationEvents forwards Excel's WindowActivate to the
 * same manager, and ADXXXlExceptionManager routes errors there. The connection point keeps sinks
 * by increasing cookie, and the enumerators walk array snapshots for COM clients.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using CONNECTDATA = System.Runtime.InteropServices.ComTypes.CONNECTDATA;
using ObroVik.Extensions;

namespace ObroVik.XL
{
    #region IOBDELIXAddinModuleEvents

    /// <summary>
    /// The events of an add-in module, as its connection point hands them to the sinks.
    /// </summary>
    [ComVisible(true)]
    [Guid("441D6D15-71C6-43f7-89AF-B56EA1516DAE")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IOBDELIXAddinModuleEvents
    {
        [DispId(1)]
        void AddinInitialize(object sender, EventArgs e);
        [DispId(2)]
        void AddinStartupComplete(object sender, EventArgs e);
        [DispId(3)]
        void AddinBeginShutdown(object sender, EventArgs e);
        [DispId(4)]
        void AddinFinalize(object sender, EventArgs e);
    }

    #endregion

    #region OBDELIXAddinHostType

    /// <summary>
    /// The application that loaded the add-in.
    /// </summary>
    public enum OBDELIXAddinHostType { Unknown = 0, ExcelApplication = 1 }

    #endregion

    #region OBDELIXAddinModule

    /// <summary>
    /// Base class of an add-in module. The host connects it with OnConnection and the other On*
    /// methods; the module raises its events and hands them to the sinks of its connection point.
    /// </summary>
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    public class OBDELIXAddinModule : IConnectionPointContainer
    {
        #region Fields
        /// <summary>
        /// Set by OnConnection, then released if it is a COM object and cleared by OnDisconnection;
        /// null before connection and after disconnection.
        /// </summary>
        private object hostApplication = null;
        /// <summary>
        /// Unknown until OnConnection finds Excel in the host's Name, and reset to Unknown by
        /// OnDisconnection.
        /// </summary>
        private OBDELIXAddinHostType hostType = OBDELIXAddinHostType.Unknown;
        private string addinName = string.Empty;
        private string registryKey = string.Empty;
        /// <summary>
        /// The module's only connection point, created once in the constructor, so it exists before
        /// any host call reaches the module.
        /// </summary>
        private OBDELIXConnectionPoint eventsPoint = null;
        #endregion

        #region Constructor
        public OBDELIXAddinModule()
        {
            // The point is bound to the GUID of the events interface, the same one
            // FindConnectionPoint accepts, and has the module as its container.
            eventsPoint = new OBDELIXConnectionPoint(this, typeof(IOBDELIXAddinModuleEvents).GUID);
        }
        #endregion

        #region Events
        [Description("Occurs when the host has connected the add-in.")]
        public event EventHandler AddinInitialize;
        [Description("Occurs when the host has finished loading.")]
        public event EventHandler AddinStartupComplete;
        [Description("Occurs when the host begins to shut down.")]
        public event EventHandler AddinBeginShutdown;
        [Description("Occurs when the host disconnects the add-in.")]
        public event EventHandler AddinFinalize;
        #endregion

        #region Properties
        /// <summary>
        /// The application object the host handed to OnConnection.
        /// </summary>
        public object HostApplication
        {
            get { return hostApplication; }
        }

        public OBDELIXAddinHostType HostType
        {
            get { return hostType; }
        }

        public string AddinName
        {
            get { return addinName; }
            set { addinName = value; }
        }

        /// <summary>
        /// The registry key of the add-in under HKEY_CURRENT_USER.
        /// </summary>
        public string RegistryKey
        {
            get { return registryKey; }
            set { registryKey = value; }
        }
        #endregion

        #region Host connection
        /// <summary>
        /// Called by the host when it loads the add-in. Excel is recognised by the Name of its
        /// application object.
        /// </summary>
        public void OnConnection(object application)
        {
            hostApplication = application;
            // Name is read by late binding, so any application object with a Name property works.
            // Convert.ToString turns a null result into an empty string, which gives Unknown. The
            // application must not be null, because its GetType is called first.
            string name = Convert.ToString(application.GetType().InvokeMember("Name", BindingFlags.GetProperty, null, application, null));
            // A case-insensitive substring test: any Name containing excel in any case gives
            // ExcelApplication, and every other name gives Unknown.
            hostType = name.IndexOf("Excel", StringComparison.OrdinalIgnoreCase) >= 0 ? OBDELIXAddinHostType.ExcelApplication : OBDELIXAddinHostType.Unknown;
            // The event is raised only after HostApplication and HostType are set, so sinks and
            // handlers can read them. If reading Name throws, the host object stays stored but no
            // event is raised.
            RaiseAddinEvent(AddinInitialize, delegate(IOBDELIXAddinModuleEvents sink) { sink.AddinInitialize(this, EventArgs.Empty); });
        }

        public void OnStartupComplete()
        {
            RaiseAddinEvent(AddinStartupComplete, delegate(IOBDELIXAddinModuleEvents sink) { sink.AddinStartupComplete(this, EventArgs.Empty); });
        }

        public void OnBeginShutdown()
        {
            RaiseAddinEvent(AddinBeginShutdown, delegate(IOBDELIXAddinModuleEvents sink) { sink.AddinBeginShutdown(this, EventArgs.Empty); });
        }

        /// <summary>
        /// Called by the host when it unloads the add-in; the application object is released.
        /// </summary>
        public void OnDisconnection()
        {
            // Sinks and handlers get AddinFinalize while HostApplication is still set; the release
            // happens only after they return.
            RaiseAddinEvent(AddinFinalize, delegate(IOBDELIXAddinModuleEvents sink) { sink.AddinFinalize(this, EventArgs.Empty); });
            // Only a COM wrapper is released; a plain .NET object passed in by a host is just
            // dropped.
            if (hostApplication != null && Marshal.IsComObject(hostApplication))
                Marshal.ReleaseComObject(hostApplication);
            hostApplication = null;
            hostType = OBDELIXAddinHostType.Unknown;
        }

        // The sinks (the task panes manager) get the event before the handlers of the module.
        private void RaiseAddinEvent(EventHandler handler, Action<IOBDELIXAddinModuleEvents> callSink)
        {
            // Sinks are called in cookie order, which is the order in which they advised. Each
            // entry is cast to the events interface, so an object of another type throws
            // InvalidCastException, and the remaining sinks and the handler are then not called.
            foreach (object sink in eventsPoint.Sinks)
                callSink((IOBDELIXAddinModuleEvents)sink);
            // The handler is the delegate value read when the caller passed the event field, so
            // handlers added during the sink calls are not called this time.
            if (handler != null)
                handler(this, EventArgs.Empty);
        }
        #endregion

        #region IConnectionPointContainer
        public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum)
        {
            // Each call builds a new enumerator at position 0 over the one events point, so
            // callers never share a position.
            ppEnum = new OBDELIXEnumConnectionPoints(new IConnectionPoint[] { eventsPoint }, 0);
        }

        public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP)
        {
            // Only the events interface has a point. Any other interface id fails with
            // CONNECT_E_NOCONNECTION as the HRESULT, and the message shows the id in braced form.
            if (riid != typeof(IOBDELIXAddinModuleEvents).GUID)
                throw new COMException("No connection point for " + riid.ToString("B"), OBDELIXConnectionPoint.CONNECT_E_NOCONNECTION);
            ppCP = eventsPoint;
        }
        #endregion
    }

    #endregion

    #region OBDELIXConnectionPoint

    /// <summary>
    /// A connection point that keeps its sinks by cookie.
    /// </summary>
    internal class OBDELIXConnectionPoint : IConnectionPoint
    {
        /// <summary>
        /// The HRESULT carried by the COMException that Unadvise and the module's
        /// FindConnectionPoint throw.
        /// </summary>
        internal const int CONNECT_E_NOCONNECTION = unchecked((int)0x80040200);
        private IConnectionPointContainer container = null;
        private Guid iid;
        /// <summary>
        /// Sinks keyed by cookie; the sorted keys make every enumeration follow cookie order.
        /// </summary>
        private SortedDictionary<int, object> sinks = new SortedDictionary<int, object>();
        /// <summary>
        /// The last cookie handed out. The first Advise returns 1 and the next returns 2, and
        /// cookies of removed sinks are not reused.
        /// </summary>
        private int lastCookie = 0;

        internal OBDELIXConnectionPoint(IConnectionPointContainer container, Guid iid)
        {
            this.container = container;
            this.iid = iid;
        }

        // A copy, so a sink can unadvise while the event is raised.
        internal object[] Sinks
        {
            // Builds a new array from the values on every read. With sinks at cookies 1 and 3, it
            // returns those two objects, the one at 1 first.
            get { return new List<object>(sinks.Values).ToArray(); }
        }

        public void GetConnectionInterface(out Guid pIID)
        {
            pIID = iid;
        }

        public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC)
        {
            ppCPC = container;
        }

        public void Advise(object pUnkSink, out int pdwCookie)
        {
            // Neither the sink's type nor null is checked here; a sink is only cast when an event
            // is raised.
            pdwCookie = ++lastCookie;
            sinks.Add(pdwCookie, pUnkSink);
        }

        public void Unadvise(int dwCookie)
        {
            // Removing a cookie twice, or removing one that was never given, throws COMException
            // with CONNECT_E_NOCONNECTION.
            if (!sinks.Remove(dwCookie))
                throw new COMException("Unknown cookie", CONNECT_E_NOCONNECTION);
        }

        public void EnumConnections(out IEnumConnections ppEnum)
        {
            // The connection data is copied into an array now, so sinks advised or unadvised after
            // this call do not show in the returned enumerator.
            List<CONNECTDATA> data = new List<CONNECTDATA>();
            foreach (KeyValuePair<int, object> pair in sinks)
            {
                CONNECTDATA item = new CONNECTDATA();
                item.dwCookie = pair.Key;
                item.pUnk = pair.Value;
                data.Add(item);
            }
            ppEnum = new OBDELIXEnumConnections(data.ToArray(), 0);
        }
    }

    #endregion

    #region Enumerators

    /// <summary>
    /// Enumerates an array from a position; the COM enumerators below give it their interfaces.
    /// </summary>
    internal class OBDELIXArrayEnumerator<T>
    {
        protected T[] items;
        protected int index;

        internal OBDELIXArrayEnumerator(T[] items, int index)
        {
            this.items = items;
            this.index = index;
        }

        /// <summary>
        /// Copies up to celt items from the current position into rgelt, which needs room for celt
        /// items, and writes the count to pceltFetched when that pointer is not zero. It returns 0
        /// when celt items were fetched and 1 when the array ran out first: with 3 items, index 2
        /// and celt 2, it fetches one item, writes 1 and returns 1.
        /// </summary>
        public int Next(int celt, T[] rgelt, IntPtr pceltFetched)
        {
            int fetched = 0;
            while (fetched < celt && index < items.Length)
                rgelt[fetched++] = items[index++];
            if (pceltFetched != IntPtr.Zero)
                Marshal.WriteInt32(pceltFetched, fetched);
            return fetched == celt ? 0 : 1;
        }

        public int Skip(int celt)
        {
            // The position moves forward, clamped to the array length. With 3 items, index 0 and
            // celt 1, the index becomes 1 and 0 is returned; celt 5 from index 1 clamps to 3 and
            // returns 1.
            index = Math.Min(index + celt, items.Length);
            return index < items.Length ? 0 : 1;
        }

        public void Reset()
        {
            // Only the position goes back; the array is not rebuilt, so a reset enumerator still
            // shows the snapshot it was made with.
            index = 0;
        }
    }

    internal class OBDELIXEnumConnectionPoints : OBDELIXArrayEnumerator<IConnectionPoint>, IEnumConnectionPoints
    {
        internal OBDELIXEnumConnectionPoints(IConnectionPoint[] points, int index) : base(points, index)
        {
        }

        public void Clone(out IEnumConnectionPoints ppenum)
        {
            // The clone shares the array but gets its own copy of the current position, so the two
            // move independently afterwards.
            ppenum = new OBDELIXEnumConnectionPoints(items, index);
        }
    }

    internal class OBDELIXEnumConnections : OBDELIXArrayEnumerator<CONNECTDATA>, IEnumConnections
    {
        internal OBDELIXEnumConnections(CONNECTDATA[] connections, int index) : base(connections, index)
        {
        }

        public void Clone(out IEnumConnections ppenum)
        {
            // As with the connection points enumerator, the clone shares the array and copies the
            // position.
            ppenum = new OBDELIXEnumConnections(items, index);
        }
    }

    #endregion

    #region AddinEvents

    /// <summary>
    /// Sink of the add-in module's events; it hands them to the task panes manager.
    /// </summary>
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    internal class AddinEvents : IOBDELIXAddinModuleEvents
    {
        /// <summary>
        /// Null after Dispose, after which every event is ignored.
        /// </summary>
        private OBDELIXExcelTaskPanesManager manager = null;

        internal AddinEvents(OBDELIXExcelTaskPanesManager manager)
        {
            this.manager = manager;
        }

        public void AddinInitialize(object sender, EventArgs e)
        {
            if (manager != null)
                manager.DoAddinInitialize(sender, e);
        }

        public void AddinStartupComplete(object sender, EventArgs e)
        {
            if (manager != null)
                manager.DoAddinStartupComplete(sender, e);
        }

        public void AddinBeginShutdown(object sender, EventArgs e)
        {
            if (manager != null)
                manager.DoAddinBeginShutdown(sender, e);
        }

        public void AddinFinalize(object sender, EventArgs e)
        {
            if (manager != null)
                manager.DoAddinFinalize(sender, e);
        }

        /// <summary>
        /// Only drops the manager reference; further events reach the sink but do nothing.
        /// </summary>
        public void Dispose()
        {
            manager = null;
        }
    }

    #endregion

    #region ExcelApplicationEvents

    /// <summary>
    /// The part of Excel's AppEvents dispinterface the manager listens to.
    /// </summary>
    [ComVisible(true)]
    [Guid("00024413-0000-0000-C000-000000000046")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IOBDELIXExcelAppEvents
    {
        [DispId(0x614)]
        void WindowActivate(object Wb, object Wn);
    }

    /// <summary>
    /// Sink of Excel's application events. In MDI mode every workbook has its own main window, so
    /// an activated window gets the panes it does not show yet.
    /// </summary>
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    internal class ExcelApplicationEvents : IOBDELIXExcelAppEvents
    {
        private OBDELIXExcelTaskPanesManager manager = null;

        internal ExcelApplicationEvents(OBDELIXExcelTaskPanesManager manager)
        {
            this.manager = manager;
        }

        /// <summary>
        /// Only in MDI mode does an activated window need panes. The window's Hwnd is read by late
        /// binding, converted to a handle and passed to DoShowAllForms.
        /// </summary>
        public void WindowActivate(object Wb, object Wn)
        {
            try
            {
                if (manager != null && manager.IsMDI && Wn != null)
                {
                    int hwnd = Convert.ToInt32(Wn.GetType().InvokeMember("Hwnd", BindingFlags.GetProperty, null, Wn, null));
                    manager.DoShowAllForms(new IntPtr(hwnd));
                }
            }
            catch (Exception err)
            {
                // Errors are reported instead of thrown, so none goes back into Excel through the
                // event call.
                ExceptionManager.ProcessError(err, this, "ExcelApplicationEvents.WindowActivate");
            }
            finally
            {
                // The COM wrappers of the window and the workbook are released on every path,
                // including when the manager is null or the host is not in MDI mode.
                if (Wn != null && Marshal.IsComObject(Wn))
                    Marshal.ReleaseComObject(Wn);
                if (Wb != null && Marshal.IsComObject(Wb))
                    Marshal.ReleaseComObject(Wb);
            }
        }

        public void Dispose()
        {
            manager = null;
        }
    }

    #endregion

    #region ADXXXlExceptionManager

    /// <summary>
    /// Hands errors to the task panes manager, which raises OBDELIXError.
    /// </summary>
    internal class ADXXXlExceptionManager : ExceptionManager
    {
        private OBDELIXExcelTaskPanesManager manager = null;

        internal ADXXXlExceptionManager(OBDELIXExcelTaskPanesManager manager)
        {
            this.manager = manager;
        }

        /// <summary>
        /// While a manager is set, errors go to its ProcessError; once Dispose has cleared it, the
        /// base class handles them.
        /// </summary>
        internal override void DoProcessError(Exception e, object sender, string whereHappened)
        {
            if (manager != null)
                manager.ProcessError(e, sender, whereHappened);
            else
                base.DoProcessError(e, sender, whereHappened);
        }

        public override void Dispose()
        {
            // The manager is cleared before the base Dispose runs, so later errors take the base
            // path.
            manager = null;
            base.Dispose();
        }
    }

    #endregion

    #region ObdelixExcelAppWindowBehaviour

    /// <summary>
    /// The application window behaviour of Excel hosts.
    /// </summary>
    internal class ObdelixExcelAppWindowBehaviour : ObdelixAppWindowBehaviour
    {
    }

    #endregion
}
