/*
 * Keeps one tracker per host main window, and under each a set of trackers for its pane child
 * windows, so that position, visibility and state changes reaching the host can be passed on to
 * the panes. TrackWindows looks up the entry by host handle and creates explorer or inspector
 * entries on demand; the explorer variant depends on the host version. Each TrackMainWindow fans a
 * change to its own handle out to every pane, and sends a change to a pane handle to that pane
 * alone. A pane being shown for the first time may be added through TryAddTrack. TrackExplorer
 * looks for its known panes at init and forgets a pane when that pane is removed.
 */
#region

using System;
using System.Collections.Generic;

#endregion

namespace ObroVik.Extensions
{
  #region TrackWindows class

  internal class TrackWindows
  {
    #region Constants

    /// <summary>
    /// Posted as wParam, with the host handle as lParam, when InitHost meets a host that is not
    /// tracked yet.
    /// </summary>
    private const int CommandInitHost = 399;

    #endregion

    #region Internal properties

    internal OBDELIXHostVersion HostVersion
    {
      get { return hostVersion; }
    }
    #endregion

    #region Fields

    /// <summary>
    /// Entries are only added after FindWindow misses, so a host handle appears at most once.
    /// </summary>
    private List<TrackMainWindow> windows = null;
    /// <summary>
    /// Guards against re-entry: a call that arrives while an earlier one of the same kind is still
    /// running returns false and does nothing.
    /// </summary>
    private bool updating = false;
    private bool updatingState = false;
    private OBDELIXHostVersion hostVersion = OBDELIXHostVersion.vUnknown;

    #endregion

    #region constructor/destructor

    internal TrackWindows(OBDELIXHostVersion version)
    {
      hostVersion = version;
      windows = new List<TrackMainWindow>();
    }

    #endregion

    private TrackMainWindow FindWindow(IntPtr hostHandle)
    {
      foreach (TrackMainWindow window in windows)
        if (window.MainHandle == hostHandle)
          return window;

      return null;
    }

    /// <summary>
    /// An unknown host is not created here; a command is posted to the hook receiver so that
    /// initialization happens later. A known host has its panes searched again.
    /// </summary>
    internal void InitHost(IntPtr hostHandle)
    {
      TrackMainWindow window = FindWindow(hostHandle);
      if (window == null)
        SubclassMessages.msgObdelixManagerCommand.PostMessage(ADXOLHook.Instance.ReceiverHandle, (IntPtr)CommandInitHost, hostHandle);
      else
        window.InitTrackWindows(false);
    }

    internal void InitExplorer(IntPtr hostHandle)
    {
      TrackMainWindow window = FindWindow(hostHandle);
      if (window == null)
      {
        // Relies on the version enum being ordered, so v2010 and every later value get the 2010
        // explorer.
        if (hostVersion >= OBDELIXHostVersion.v2010) 
          window = new TrackExplorer2010(this, hostHandle);
        else 
          window = new TrackExplorer(this, hostHandle);
        windows.Add(window);
      }

      // Runs for new and existing entries alike, so panes that were missing before are looked for
      // again.
      window.InitTrackWindows(false);
    }

    internal void InitInspector(IntPtr hostHandle, ObdelixItemType itemType, bool updateState)
    {
      TrackMainWindow window = FindWindow(hostHandle);
      if (window == null)
      {
        // An existing inspector is reused as is, and itemType is then ignored.
        window = new TrackInspector(this, hostHandle, itemType);
        windows.Add(window);
      }

      window.InitTrackWindows(updateState);
    }

    private bool IsExplorer(IntPtr hostHandle)
    {
      return Utils.FindAnyChildWindow(hostHandle, "", XLAPIWindows.CLASS_RCTRLRENWND, false) != IntPtr.Zero;
    }

    /// <summary>
    /// Returns true when a tracked host claimed the handle, or when an untracked host of the
    /// reading-pane class is shown and its initialization was requested.
    /// </summary>
    internal bool UpdateWindowParams(IntPtr hostHandle, IntPtr trackHandle, ref WindowsAPI.WINDOWPOS wPos)
    {
      bool res = false;

      if (updating == false)
      {
        updating = true;
        
        try
        {
          TrackMainWindow window = FindWindow(hostHandle);
          if (window != null)
          {
            //#108: (Olk2007) when switching between 2 visible explorers, the {hwnd=workwndc, flags=0x4040} activation message is proccessed before another hosthwnd=rctrl_renwnd32 message is received.
            if (hostHandle == trackHandle && ((wPos.flags & Constants.SWP_SHOWWINDOW) > 0))
              window.InitTrackWindows(false);
            
            res = window.UpdateTrackParams(trackHandle, ref wPos);
          }
          else
          {
            // An untracked host is only considered when the window being shown is the host itself;
            // otherwise res stays false.
            if (hostHandle == trackHandle && ((wPos.flags & Constants.SWP_SHOWWINDOW) > 0))
              // #80: when olExplorer is shown, the host may not be initialized yet
              if (WindowsAPI.GetClassName(trackHandle) == XLAPIWindows.CLASS_RCTRLRENWND)
              {
                InitHost(hostHandle);
                res = true;
              }
          }
        }
        finally
        {
          updating = false;
        }
      }

      return res;
    }

    internal bool UpdateWindowState(IntPtr hostHandle, IntPtr trackHandle)
    {
      bool res = false;
      
      if (updatingState == false)
      {
        updatingState = true;
        
        try
        {
          TrackMainWindow window = FindWindow(hostHandle);
          if (window != null)
            res = window.UpdateTrackState(trackHandle);
        }
        finally
        {
          updatingState = false;
        }
      }
      
      return res;
    }

    /// <summary>
    /// The handle may be a host or a pane. Hosts are removed outright. For a pane, only windows
    /// that have a parent are offered to each host, and the search stops at the first RemoveTrack
    /// that returns true.
    /// </summary>
    internal void DeleteWindow(IntPtr handle)
    {
      TrackMainWindow window = FindWindow(handle);
      if (window != null)
      {
        TrackMainWindow removedWindow = null;
        List<TrackMainWindow> remainingWindows = new List<TrackMainWindow>();
        foreach (TrackMainWindow window1 in windows)
          if (window1.MainHandle != handle)
            remainingWindows.Add(window1);
          else
            removedWindow = window1;

        // The list is replaced rather than changed in place, and the entry leaves it before it is
        // disposed.
        windows = remainingWindows;

        if (removedWindow != null)
          removedWindow.Dispose();
      }
      else
        if (WindowsAPI.GetParent(handle) != IntPtr.Zero)
          foreach (TrackMainWindow wnd in windows)
            if (wnd.RemoveTrack(handle))
              break;
    }
  }

    #endregion

  #region TrackMainWindow class

  internal class TrackMainWindow
  {
    #region Inernal properties

    internal IntPtr MainHandle
    {
      get { return mainHandle; }
    }

    #endregion

    #region Fields

    protected List<TrackWindow> windows = null;
    protected IntPtr mainHandle = IntPtr.Zero;
    protected TrackWindows owner = null;
    /// <summary>
    /// Reused for every fan-out. Only its flags are ever set, so its geometry fields keep their
    /// defaults.
    /// </summary>
    private WindowsAPI.WINDOWPOS refreshPos = new WindowsAPI.WINDOWPOS();
    #endregion

    #region Constructor/Destructor

    internal TrackMainWindow(TrackWindows _owner, IntPtr _handle)
    {
      owner = _owner;
      mainHandle = _handle;
      windows = new List<TrackWindow>();
    }

    #endregion

    #region Methods

    /// <summary>
    /// The base version ignores updateState and only refreshes the state of every pane already
    /// known.
    /// </summary>
    internal virtual void InitTrackWindows(bool updateState)
    {
      UpdateTrackState(mainHandle);
    }

    protected TrackWindow FindWindow(IntPtr handle)
    {
      foreach (TrackWindow window in windows)
        if (window.Handle == handle)
          return window;

      return null;
    }

    internal virtual bool UpdateTrackParams(IntPtr handle, ref WindowsAPI.WINDOWPOS wPos)
    {
      if (handle == mainHandle)
      {
        // For example, flags SWP_SHOWWINDOW become SWP_SHOWWINDOW|SWP_NOMOVE|SWP_NOSIZE, so the
        // panes see the show without any move or resize.
        refreshPos.flags = wPos.flags | Constants.SWP_NOMOVE | Constants.SWP_NOSIZE;
        foreach (TrackWindow window in windows)
          window.UpdateParams(ref refreshPos);
        return true;
      }

      TrackWindow track = FindWindow(handle);
      
      // An unknown handle is only offered for adding while it is being shown; in every other case
      // the result is false.
      if (track != null)
        track.UpdateParams(ref wPos);
      else if ((wPos.flags & Constants.SWP_SHOWWINDOW) > 0) // #79
        track = TryAddTrack(handle, ref wPos);

      return (track != null);
    }

    internal virtual bool UpdateTrackState(IntPtr handle)
    {
      if (handle == mainHandle)
      {
        foreach (TrackWindow window in windows)
          window.UpdateState();
        return true;
      }

      TrackWindow track = FindWindow(handle);
      if (track != null)
        track.UpdateState();

      return (track != null);
    }

    /// <summary>
    /// Returns the existing tracker for a known handle whatever windowType is passed. An unlisted
    /// type yields null and adds nothing.
    /// </summary>
    internal TrackWindow Add(IntPtr trackHandle, ref WindowsAPI.WINDOWPOS pos, Type windowType)
    {
      TrackWindow res = FindWindow(trackHandle);

      if (res == null)
      {
        if (windowType == typeof(OLReadingPaneTrackWindow))
          windows.Add(res = new OLReadingPaneTrackWindow(trackHandle, ref pos));
        else if (windowType == typeof(OLNavigationPaneTrackWindow))
          windows.Add(res = new OLNavigationPaneTrackWindow(trackHandle, ref pos));
        else if (windowType == typeof(OLTodoBarTrackWindow))
          windows.Add(res = new OLTodoBarTrackWindow(trackHandle, ref pos));
      }

      return res;
    }

    /// <summary>
    /// The base class adds no panes; subclasses decide which windows qualify.
    /// </summary>
    protected virtual TrackWindow TryAddTrack(IntPtr handle, ref WindowsAPI.WINDOWPOS wPos)
    {
      return null;
    }

    /// <summary>
    /// The base version returns true without removing anything, which ends the DeleteWindow search
    /// at this host.
    /// </summary>
    internal virtual bool RemoveTrack(IntPtr handle)
    {
      return true;
    }

    /// <summary>
    /// Disposes each pane, but the list itself is left as it is.
    /// </summary>
    internal virtual void Dispose()
    {
      foreach (TrackWindow window in windows)
        window.Dispose();
    }
    #endregion
  }

  #endregion

  #region TrackExplorer class

  internal class TrackExplorer : TrackMainWindow
  {
    #region Fields

    protected TrackWindow readingPane = null;
    protected TrackWindow navigationPane = null;
    protected TrackWindow todoBar = null;

    #endregion

    #region Constructor

    internal TrackExplorer(TrackWindows _owner, IntPtr _handle) : base(_owner, _handle) {}
    #endregion
    #region Methods

    internal override void InitTrackWindows(bool updateState)
    {
      // One winPos is shared by the three lookups. Its flags are reset before each lookup, and its
      // geometry is filled from the child rectangle taken with MainHandle.
      WindowsAPI.WINDOWPOS winPos = new WindowsAPI.WINDOWPOS();
      IntPtr wnd = IntPtr.Zero;

      if (readingPane == null)
      {
        // The reading pane lies two levels down, a child of the same class under the first match.
        // If either level is missing, readingPane stays null and the next init retries.
        wnd = Utils.FindAnyChildWindow(MainHandle, "", XLAPIWindows.CLASS_RCTRLRENWND, false);
        if (wnd != IntPtr.Zero)
        {
          wnd = Utils.FindAnyChildWindow(wnd, "", XLAPIWindows.CLASS_RCTRLRENWND, false);
          if (wnd != IntPtr.Zero)
          {
            winPos.flags = 0;
            if (WindowsAPI.CheckVisibleStyle(wnd))
              winPos.flags = winPos.flags | Constants.SWP_SHOWWINDOW;
            WindowsAPI.RectToWindowPos(WindowsAPI.GetWindowRect(wnd, MainHandle), ref winPos);
            readingPane = Add(wnd, ref winPos, typeof (OLReadingPaneTrackWindow));
          }
        }
      }

      if (navigationPane == null)
      {
        // The child is identified by class and control id.
        wnd = Utils.FindChildWindowWithControlID(MainHandle, "", XLAPIWindows.CLASS_AFXWNDW, "", false, 103);
        if (wnd != IntPtr.Zero)
        {
          winPos.flags = 0;
          if (WindowsAPI.CheckVisibleStyle(wnd))
            winPos.flags = winPos.flags | Constants.SWP_SHOWWINDOW;
          WindowsAPI.RectToWindowPos(WindowsAPI.GetWindowRect(wnd, MainHandle), ref winPos);
          navigationPane = Add(wnd, ref winPos, typeof(OLNavigationPaneTrackWindow));
        }
      }

      // The to-do bar is only searched for when the host version equals v2007.
      if (todoBar == null && owner.HostVersion == OBDELIXHostVersion.v2007)
      {
        wnd = Utils.FindChildWindowWithControlID(MainHandle, "", XLAPIWindows.CLASS_AFXWNDW, "", false, 104);
        if (wnd != IntPtr.Zero)
        {
          winPos.flags = 0;
          if (WindowsAPI.CheckVisibleStyle(wnd))
            winPos.flags = winPos.flags | Constants.SWP_SHOWWINDOW;
          WindowsAPI.RectToWindowPos(WindowsAPI.GetWindowRect(wnd, MainHandle), ref winPos);
          todoBar = Add(wnd, ref winPos, typeof(OLTodoBarTrackWindow));
        }
      }

      // Called last so that the state refresh also reaches the panes just added.
      base.InitTrackWindows(updateState);
    }

    protected override TrackWindow TryAddTrack(IntPtr trackHandle, ref WindowsAPI.WINDOWPOS wPos)
    {
      TrackWindow res = null;
     
      string className = WindowsAPI.GetClassName(trackHandle);
      
      // Only a window of this class with control id 102 is taken as a reading pane. The tracker is
      // added to the list but is not stored in readingPane.
      if (className == XLAPIWindows.CLASS_RCTRLRENWND)
      {
        int cID = (int)WindowsAPI.GetWindowLongCheckUnicode(trackHandle, Constants.GWL_ID);
        if (cID == 102)
          res = Add(trackHandle, ref wPos, typeof (OLReadingPaneTrackWindow));
      }

      return res;
    }

    /// <summary>
    /// Disposes the tracker, drops it from the list and clears the field that pointed to it, so the
    /// next InitTrackWindows searches for that pane again. Returns false for a handle that is not
    /// tracked.
    /// </summary>
    internal override bool RemoveTrack(IntPtr handle)
    {
      TrackWindow window = null;
      foreach (TrackWindow track in windows)
        if (track.Handle == handle)
        {
          window = track;
          break;
        }

      if (window != null)
      {
        window.Dispose();
        windows.Remove(window);

        if (window == readingPane)
          readingPane = null;
        if (window == navigationPane)
          navigationPane = null;
        if (window == todoBar)
          todoBar = null;

        return true;
      }

      return false;
    }

    #endregion
  }
  #endregion
}
