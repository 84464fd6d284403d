/*
 * Embeds add-in task panes in the Excel windows of the current process, as a component owned by
 * one add-in module. SetOwner records the module and connects to its events, and DoAddinInitialize
 * then detects the Excel version, creates a receiver window and a hook on the main window,
 * connects to application events and shows configured panes on every main Excel window. Messages
 * reaching the receiver window route close-button clicks, host visibility changes and custom
 * commands back into this class. Cell-edit events from the hook go only to panes on the current
 * host window. Static State flags and the singleton field are shared with other code, and
 * begin-shutdown deletes all forms before disposing the manager, which tears down the hook,
 * connectors and the global managers.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.ComponentModel.Design.Serialization;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using ObroVik.Extensions;

namespace ObroVik.XL {
  /// <summary>
  /// Component that one add-in module owns through SetOwner. Outside design mode, construction
  /// makes it the process-wide singleton and installs the global exception manager and app-window
  /// behaviour when none exist yet.
  /// </summary>
  [
  OBDELIXToolBoxItem(typeof(OBDELIXExcelTaskPanesManager), "Resources.OBDELIXExcelTaskPanesManager.ico", "Resources.OBDELIXExcelTaskPanesManager-11.ico"),
  DefaultProperty("Items"),
  DesignerSerializer("ObroVik.XL.Design.OBDELIXExcelTaskPanesManagerCodeDomSerializer, ObroVik.XL.2005.Design", "System.ComponentModel.Design.Serialization.CodeDomSerializer, System.Design"),
  Designer("ObroVik.XL.Design.OBDELIXExcelTaskPanesManagerDesigner, ObroVik.XL.2005.Design"),
  Guid("ADE6F0D5-1005-406d-B1BF-F9879F000001"),
  ToolboxItem(false), DesignTimeVisible(true), ComVisible(true)
  ]
  public sealed class OBDELIXExcelTaskPanesManager : Component {
    /// <summary>
    /// Add-in module passed to SetOwner, which sets it only once. HostType and HostApplication are
    /// read from it by reflection.
    /// </summary>
    private object owner = null;
    private OBDELIXExcelTaskPanesCollection items = null;
    private Container components = null;
    /// <summary>
    /// When true on Excel 2013 or later, GetObdelixItemType returns XLMain7. The hook's
    /// Excel2Refresh is kept as the inverse of this flag.
    /// </summary>
    private bool useExcel7Window = false;
    private bool useChildActivate = false;
    /// <summary>
    /// Connects addinModuleEvents to the owner. Created in SetOwner and disposed in FinalizeClass
    /// before the sink itself.
    /// </summary>
    private ConnectionPointConnector addinModuleConnector = null;
    private AddinEvents addinModuleEvents = null;
    /// <summary>
    /// Connects excelApplicationEvents to the Excel application object. Created near the end of
    /// DoAddinInitialize.
    /// </summary>
    private ConnectionPointConnector excelApplicationConnector = null;
    private ExcelApplicationEvents excelApplicationEvents = null;
    /// <summary>
    /// Created in DoAddinInitialize only when Excel and its version are found, so every use before
    /// then must allow for null.
    /// </summary>
    private ADXXLHook _excelHook = null;
    /// <summary>
    /// Cached main window handle, where zero means not resolved yet. The custom command, visibility
    /// changes and DoAddinInitialize overwrite it.
    /// </summary>
    private IntPtr _hostHandle = IntPtr.Zero;

    /// <summary>
    /// Ensures that Dispose tears the manager down only once.
    /// </summary>
    private bool disposed = false;
    /// <summary>
    /// Cache for the Excel application COM object, filled lazily by ExcelApplication.
    /// </summary>
    private object excelApp = null;
    /// <summary>
    /// Window whose registered messages call OnRegionCloseButtonClick, OnHostVisibleChanged and
    /// OnCustomCommand. Its handle is given to the hook and to each item's window properties.
    /// </summary>
    private ADXXReceiverWindow _receiverWindow = null;
    /// <summary>
    /// Holds either the Version property string or the registry CurVer value, whichever source was
    /// read last. It is logged at the end of SetExcelVersion.
    /// </summary>
    private string hostVersion = String.Empty;
    /// <summary>
    /// Set in DoAddinInitialize from a range check on the version enum.
    /// </summary>
    private bool isMDI = false;

    private OBDELIXExcelVersion _excelVersion = OBDELIXExcelVersion.vUnknown;
    /// <summary>
    /// Assembly that called SetOwner. CreateForm instantiates pane types from it by name.
    /// </summary>
    private Assembly callingAssembly = null;
    private static OBDELIXExcelTaskPanesManager singleton = null;
    private OBDELIXExcelVisualStyle visualStyle = OBDELIXExcelVisualStyle.Office2007Plus;
    internal bool DesignModeInternal {
      get {
        return this.DesignMode;
      }
    }
    internal static OBDELIXExcelTaskPanesManager Singleton {
      get { return singleton; }
    }
    /// <summary>
    /// Pushes the inverse to an existing hook. Before the hook exists, only the field changes.
    /// </summary>
    internal bool UseExcel7Window {
      get { return useExcel7Window; }
      set { 
        useExcel7Window = value;
        if (_excelHook != null)
          _excelHook.Excel2Refresh = !useExcel7Window;
      }
    }
    /// <summary>
    /// Mirrors the flag onto the hook when there is one.
    /// </summary>
    internal bool UseChildActivate {
      get { return useChildActivate; }
      set { 
        useChildActivate = value;
        if (_excelHook != null)
          _excelHook.UseChildActivate = useChildActivate;
      }
    }
    internal ADXXLHook ExcelHook {
      get {
        return _excelHook;
      }
    }
    /// <summary>
    /// Process-wide flags held in static fields. DoAddinInitialize resets them, keeps isInitialize
    /// true while it runs and sets isInitializeComplete in its finally, even after an early return
    /// or an error. DoAddinBeginShutdown keeps isShutdown true only while forms are being deleted.
    /// </summary>
    internal class State {
      public static bool isShutdown = false;
      public static bool isInitializeComplete = false;
      public static bool isInitialize = false;

      /// <summary>
      /// Clears all three flags, so a new initialize does not see values left from an earlier
      /// session.
      /// </summary>
      public static void Restore() {
        isShutdown = false;
        isInitializeComplete = false;
        isInitialize = false;
      }
    }

    /// <summary>
    /// Called by both constructors. The item collection is created in design mode too, but the
    /// singleton, global managers and event sinks are set up only at run time.
    /// </summary>
    private void InitializeClass() {
      using (new LogIndent("InitializeClass")) {
        this.items = new OBDELIXExcelTaskPanesCollection(this);

        if (!this.DesignMode) {
          singleton = this;

          // The first manager to get here installs the exception manager. A later one only logs a
          // warning, and FinalizeClass still disposes whichever instance is installed.
          if (ExceptionManager.Instance == null)
            ExceptionManager.Instance = new ADXXXlExceptionManager(this);
          else {
            Log.AddWarning("ExceptionManager.Instance != null");
          }
          if (ObdelixAppWindowBehaviour.Singleton == null) 
            ObdelixAppWindowBehaviour.Singleton = new ObdelixExcelAppWindowBehaviour();
          else {
            Log.AddWarning("ObdelixAppWindowBehaviour.Singleton != null");
          }

          // These sinks are created here but connected later: add-in events in SetOwner and
          // application events in DoAddinInitialize.
          this.addinModuleEvents = new AddinEvents(this);
          this.excelApplicationEvents = new ExcelApplicationEvents(this);
        }
      }
    }
    /// <summary>
    /// Called once from Dispose at run time. The receiver window and hook go first, and the
    /// cell-edit handlers are detached before the hook is disposed. Each connector is disposed
    /// before its sink. Errors are routed to ProcessError rather than thrown out of Dispose.
    /// </summary>
    private void FinalizeClass() {
      try {
        if (!this.DesignMode) {
          if(_receiverWindow != null) {
            _receiverWindow.Dispose();
            _receiverWindow = null;
          }

          // Detaching needs new delegates that are equal to the ones added in DoAddinInitialize,
          // because delegate removal compares target and method.
          if (_excelHook != null) {
            _excelHook.BeforeCellEdit -= new ObdelixXLCellEventHandler(DoBeforeCellEdit);
            _excelHook.AfterCellEdit -= new ObdelixXLCellEventHandler(DoAfterCellEdit);
            _excelHook.Dispose();
            _excelHook = null;
          }

          owner = null;

          if (excelApplicationConnector != null) {
            Log.AddMessage("excelApplicationConnector.Dispose();");
            excelApplicationConnector.Dispose();
            excelApplicationConnector = null;
          }

          if(excelApplicationEvents != null) {
            Log.AddMessage("excelApplicationEvents.Dispose();");
            excelApplicationEvents.Dispose();
            excelApplicationEvents = null;
          }

          if (addinModuleConnector != null) {
            Log.AddMessage("addinModuleConnector.Dispose();");
            addinModuleConnector.Dispose();
            addinModuleConnector = null;
          }

          if(addinModuleEvents != null) {
            addinModuleEvents.Dispose();
            addinModuleEvents = null;
          }

          callingAssembly = null;
        }

        if (items != null) {
          items.Dispose();
          items = null;
        }

        // Global instances are released and cleared so that a later manager can install its own.
        if (ExceptionManager.Instance != null) {
          ExceptionManager.Instance.Dispose();
          ExceptionManager.Instance = null;
        }
        ObdelixAppWindowBehaviour.DisposeSingleton();

        singleton = null;
      }
      catch(Exception ex) {
        ExceptionManager.ProcessError(ex, this, this.GetType().Name + "." + MethodInfo.GetCurrentMethod().Name);
      }
    }
    /// <summary>
    /// Resolves the main window lazily from the version and the desktop window. The result is
    /// cached until a message or visibility change replaces it.
    /// </summary>
    internal IntPtr HostHandle { 
      get {
        if(_hostHandle == IntPtr.Zero)
          _hostHandle = Utils.GetAppWindowHandle((int)this.ExcelVersion, ObdelixItemType.XLMain, WindowsAPI.GetDesktopWindow());
        return _hostHandle;
      }
    }

    #region Excel
    /// <summary>
    /// Logs the location, then offers the exception to OBDELIXError subscribers. The args are
    /// disposed only after the fallback decision has been made.
    /// </summary>
    internal void ProcessError(Exception e, object sender, string whereHappened) {
      Log.AddWarning(String.Format("ProcessError {0}", whereHappened));

      using (OBDELIXErrorEventArgs args = new OBDELIXErrorEventArgs(e)) {
        OnOBDELIXError(args);
        // Falls back to the default error handling only when no OBDELIXError handler marked the error
        // handled.
        if(!args.Handled) {
          OBDELIXExceptionManager.DoError(e, this, whereHappened);
        }
      }
    }
    /// <summary>
    /// Returns the application only when the owner's HostType equals ExcelApplication, and then
    /// caches HostApplication. Before SetOwner, or for another host type, it returns null, and
    /// later reads retry the lookup.
    /// </summary>
    internal object ExcelApplication {
      get {
        if (excelApp == null) {
          if (this.AddinModule != null) {
            int hostType = Convert.ToInt32(owner.GetType().InvokeMember("HostType", BindingFlags.GetProperty, null, owner, new object[]{}));
            if (hostType == (int)OBDELIXAddinHostType.ExcelApplication)
              excelApp = owner.GetType().InvokeMember("HostApplication", BindingFlags.GetProperty, null, owner, new object[]{});
          }
        }
        return excelApp;
      }
    }
    /// <summary>
    /// Excel's UserControl false means the application is under automation. For example,
    /// UserControl true gives false here. Without an application the result is false.
    /// </summary>
    internal bool AutomationMode {
      get {
        if(ExcelApplication != null)
          return !((bool)excelApp.GetType().InvokeMember("UserControl", 
            BindingFlags.Instance | BindingFlags.GetProperty, null, ExcelApplication, null));
        else return false;
      }
    }
    internal bool InitializeComplete {
      get { return OBDELIXExcelTaskPanesManager.State.isInitializeComplete; }
    }
    internal string HostVersion {
      get { return hostVersion; }
    }
    internal bool IsMDI {
      get { return isMDI; }
    }
    internal OBDELIXExcelVersion ExcelVersion {
      get { return _excelVersion; }
    }
    /// <summary>
    /// Subscribers to the before-create event may cancel, which makes this return null, or may
    /// change TaskPaneClassType, which Item.CreateTaskPane receives. A null pane without a cancel
    /// is logged and thrown.
    /// </summary>
    internal OBDELIXExcelTaskPane CreateTaskPaneInstance(OBDELIXExcelTaskPanesCollectionItem Item) {
      OBDELIXExcelTaskPane taskPane = null;
      using (OBDELIXBeforeTaskPaneInstanceCreateEventArgs args = new OBDELIXBeforeTaskPaneInstanceCreateEventArgs(Item)) {
        OnOBDELIXBeforeFormInstanceCreate(args);
        if (!args.Cancel) {
          taskPane = Item.CreateTaskPane(args.TaskPaneClassType);
          if (taskPane == null) {
            Log.AddWarning(string.Format("A {0} task pane has not been created.", Item.AssemblyTaskPaneClassName));
            throw new Exception(string.Format("A {0} task pane has not been created.", Item.TaskPaneClassName));
          }
        }
      }
      return taskPane;
    }
    /// <summary>
    /// An item is shown only when its position is known, its class name is non-empty and it is
    /// enabled. The item fills the window properties for the context, and the receiver handle is
    /// added. If no target window results, nothing happens. Otherwise an existing pane for the
    /// context is reused before a new one is created. The pane is initialized and shown only if the
    /// sheet-window check passes, it is hidden, and it is not already injected.
    /// </summary>
    internal void DoShowForm(OBDELIXExcelTaskPanesCollectionItem Item, ExcelContextArgs ContextArgs) {
      Log.AddMessage("DoShowForm");

      bool PropertiesIsSetToShowUpForm = Item.Position != OBDELIXExcelTaskPanePosition.Unknown && Item.TaskPaneClassName.Length > 0 && Item.Enabled;

      if (!PropertiesIsSetToShowUpForm) {
        Log.AddMessage("!PropertiesIsSetToShowUpForm");
        return;
      }

      AppWindowProperty Aw;
      Aw = new AppWindowProperty();
      // Passed by ref so that the item can fill the structure in place.
      Item.SetAppWindowProperty(ContextArgs, ref Aw);
      Aw.ReceiverHandle = ReceiverWindowHandle;

      if (Aw.WindowHandle != IntPtr.Zero) {
        OBDELIXExcelTaskPane taskPane = Item.FindForm(ContextArgs);

        // Can still be null when a before-create subscriber cancels, which the null check below
        // allows for.
        if (taskPane == null)
          taskPane = this.CreateTaskPaneInstance(Item);

        if (CheckSheetWindow(Aw.WindowHandle)) {
          if (taskPane != null && !taskPane.Visible) {
            if (!taskPane.Injected) {
              taskPane.InitializeForm(ContextArgs, Aw);
              taskPane.ObdelixXlShow(Aw, true);
            }
          }
        }
      }
    }
    /// <summary>
    /// Applies only to Excel 2013 and later. The EXCEL7-class window is the given window itself or
    /// the first matching child, and it must be visible. Earlier versions, or the case where no
    /// such window is found, pass the check.
    /// </summary>
    private bool CheckSheetWindow(IntPtr appWindow) {
      if (ExcelVersion >= OBDELIXExcelVersion.v2013) {
        IntPtr sheetWindow = IntPtr.Zero;
        if (WindowsAPI.GetClassName(appWindow) == XLAPIWindows.CLASS_EXCEL7)
          sheetWindow = appWindow;
        else
          sheetWindow = Utils.FindChildWindow(appWindow, String.Empty, XLAPIWindows.CLASS_EXCEL7, string.Empty, false);
        if (sheetWindow != IntPtr.Zero)
          return WindowsAPI.IsWindowVisible(sheetWindow);
      }
      return true;
    }
    /// <summary>
    /// Skips visible panes. It prefers the pane's own host handle while that is still a valid
    /// window, and locks redraw around the show with the unlock always done in finally.
    /// </summary>
    internal void TryShow(OBDELIXExcelTaskPane form) {
      if (!form.Visible) {
        using (ExcelContextArgs ContextArgs = new ExcelContextArgs(this)) {
          if (WindowsAPI.IsWindow(form.HostHandle))
            ContextArgs.HostHandle = form.HostHandle;
          ObdelixLockWindowUpdate(ContextArgs.HostHandle);
          try {
            DoShowForm(form.Item, ContextArgs);
          }
          finally {
            ObdelixLockWindowUpdate(IntPtr.Zero);
          }
        }
      }
    }
    /// <summary>
    /// Linear search across every instance of every item. Returns null when no pane has that
    /// handle.
    /// </summary>
    internal OBDELIXExcelTaskPane FindFormByHandle(IntPtr formHandle) {
      for (int i = 0; i < this.Items.Count; i++) {
        foreach (OBDELIXExcelTaskPane ExcelTaskPane in this.Items[i].taskPaneInstances) {
          if (ExcelTaskPane.Handle == formHandle)
            return ExcelTaskPane;
        }
      }
      return null;
    }
    /// <summary>
    /// Receiver-window handler for the close-button message, where the first argument is the form
    /// handle. It always returns zero.
    /// </summary>
    internal IntPtr OnRegionCloseButtonClick(IntPtr formHandle, IntPtr param) {
      OBDELIXExcelTaskPane form = FindFormByHandle(formHandle);
      DoRegionCloseButtonClick(form);
      return IntPtr.Zero;
    }
    /// <summary>
    /// A handle with no matching pane gives a null form. The resulting exception is caught here and
    /// routed to ProcessError. CloseForm hides the pane, and DisableItem disables its item, so
    /// DoShowForm skips that item afterwards.
    /// </summary>
    internal void DoRegionCloseButtonClick(OBDELIXExcelTaskPane form) {
      try {
        using (OBDELIXCloseButtonClickEventArgs OBDELIXCloseButtonClickArgs = new OBDELIXCloseButtonClickEventArgs()) {
          form.OnOBDELIXCloseButtonClick(OBDELIXCloseButtonClickArgs);
          if (OBDELIXCloseButtonClickArgs.CloseForm)
            form.Hide();
          if (OBDELIXCloseButtonClickArgs.DisableItem) {
            form.Item.Enabled = false;
          }
        }
      }
      catch (Exception ex) {
        ExceptionManager.ProcessError(ex, this, this.GetType().Name + "." + MethodInfo.GetCurrentMethod().Name);
      }
    }

    /// <summary>
    /// Fallback that reads the default value of Excel.Application\CurVer under ClassesRoot. For
    /// example, "Excel.Application.15" maps to v2013. A value with no match leaves the version
    /// unknown, and a missing key only logs a warning.
    /// </summary>
    private void SetExcelVersionFromRegistry() {
      Log.AddMessage("SetExcelVersionFromRegistry");

      RegistryKey regVer = null;
      try {
        // If the Excel.Application key or its CurVer key is missing, regVer stays null.
        regVer = Registry.ClassesRoot.OpenSubKey(@"Excel.Application\CurVer", false);
      }
      catch (Exception ex) {
        Log.AddException(@"Could not open the ClassesRoot.[Excel.Application].CurVer key" + ex.Message, ex.StackTrace);
      }

      if (regVer != null) {
        // GetValue with an empty name reads the key's default value. Convert.ToString turns a
        // missing value into an empty string, which skips the matching.
        hostVersion = Convert.ToString(regVer.GetValue(String.Empty));
        if(hostVersion.Length > 0) {
          if(Globals.CompareOBDELIXStrings(hostVersion, "Excel.Application.9"))
            _excelVersion = OBDELIXExcelVersion.v2000;
          else if(Globals.CompareOBDELIXStrings(hostVersion, "Excel.Application.10"))
            _excelVersion = OBDELIXExcelVersion.v2002;
          else if(Globals.CompareOBDELIXStrings(hostVersion, "Excel.Application.11"))
            _excelVersion = OBDELIXExcelVersion.v2003;
          else if(Globals.CompareOBDELIXStrings(hostVersion, "Excel.Application.12"))
            _excelVersion = OBDELIXExcelVersion.v2007;
          else if(Globals.CompareOBDELIXStrings(hostVersion, "Excel.Application.14"))
            _excelVersion = OBDELIXExcelVersion.v2010;
          else if(Globals.CompareOBDELIXStrings(hostVersion, "Excel.Application.15"))
            _excelVersion = OBDELIXExcelVersion.v2013;
          else if (Globals.CompareOBDELIXStrings(hostVersion, "Excel.Application.16"))
            _excelVersion = OBDELIXExcelVersion.v2016;
        }
        regVer.Close();
      }
      else {
        Log.AddWarning(@"ClassesRoot.[Excel.Application].CurVer is null");
      }
    }
    /// <summary>
    /// Prefers the running application's Version property, matched by substring: a version string
    /// containing "15.0" maps to v2013. Errors from the COM call are swallowed, and the registry is
    /// consulted only while the version is still unknown. The version string is logged in finally,
    /// even when it is empty.
    /// </summary>
    private void SetExcelVersion() {
      Log.AddMessage("SetExcelVersion");
      try {
        if(ExcelApplication != null) {
          try {
            // GetModuleFileName with a null module returns the path of the current process's
            // executable. Only its file name is kept.
            string exeName = Path.GetFileName(WindowsAPI.GetModuleFileName(IntPtr.Zero));
            hostVersion = Convert.ToString(ExcelApplication.GetType().InvokeMember("Version", 
              BindingFlags.GetProperty, null, ExcelApplication, new object[]{}, 
              System.Globalization.CultureInfo.CurrentUICulture));
            if(hostVersion.Length > 0) {
              if(Globals.IndexOfOBDELIXString(hostVersion, "9.0") >= 0)
                _excelVersion = OBDELIXExcelVersion.v2000;
              else if(Globals.IndexOfOBDELIXString(hostVersion, "10.0") >= 0)
                _excelVersion = OBDELIXExcelVersion.v2002;
              else if(Globals.IndexOfOBDELIXString(hostVersion, "11.0") >= 0)
                _excelVersion = OBDELIXExcelVersion.v2003;
              else if(Globals.IndexOfOBDELIXString(hostVersion, "12.0") >= 0)
                _excelVersion = OBDELIXExcelVersion.v2007;
              else if(Globals.IndexOfOBDELIXString(hostVersion, "14.0") >= 0)
                _excelVersion = OBDELIXExcelVersion.v2010;
              else if(Globals.IndexOfOBDELIXString(hostVersion, "15.0") >= 0)
                _excelVersion = OBDELIXExcelVersion.v2013;
              else if (Globals.IndexOfOBDELIXString(hostVersion, "16.0") >= 0)
                _excelVersion = OBDELIXExcelVersion.v2016;
            }
            // Overrides whatever the Version property produced when the host executable is et.exe.
            if (exeName == "et.exe")
              _excelVersion = OBDELIXExcelVersion.v2007WPS;
          }
          catch(Exception) {}
        }
        if(_excelVersion == OBDELIXExcelVersion.vUnknown)
          SetExcelVersionFromRegistry();
      }
      finally {
        Log.AddSystemInfo("Excel version: " + hostVersion);
      }
    }
    /// <summary>
    /// Reads ActiveWindow.Hwnd by late binding and releases the window COM object. No active
    /// window, or any exception, yields IntPtr.Zero.
    /// </summary>
    internal IntPtr GetExcelActiveWindowHandle() {
      IntPtr  activeWindow = IntPtr.Zero;
      try {
        object activeWindowObj = this.ExcelAppObj.GetType().InvokeMember("ActiveWindow", 
          BindingFlags.Instance | BindingFlags.GetProperty, null, this.ExcelAppObj, null);
        if (activeWindowObj != null) {
          int Hwnd = (int)activeWindowObj.GetType().InvokeMember("Hwnd", 
            BindingFlags.Instance | BindingFlags.GetProperty, null, activeWindowObj, null);
          activeWindow = new IntPtr(Hwnd);
          Marshal.ReleaseComObject(activeWindowObj);
        }
      }
      catch (Exception) { }
      return  activeWindow;
    }
    /// <summary>
    /// XLMain7 is chosen only when UseExcel7Window is set and the version is 2013 or later. Every
    /// other case gives XLMain.
    /// </summary>
    internal ObdelixItemType GetObdelixItemType(OBDELIXExcelTaskPanesCollectionItem Item) {
      return useExcel7Window && (ExcelVersion >= OBDELIXExcelVersion.v2013) ? ObdelixItemType.XLMain7 : ObdelixItemType.XLMain;
    }
    /// <summary>
    /// Maps each side by name. Unknown and any unexpected value map to Unknown.
    /// </summary>
    internal static OBDELIXExcelAllowedDropPositions ConvertPositionToAllowedDropPosition(OBDELIXExcelTaskPanePosition Position) {
      switch (Position) {
        case OBDELIXExcelTaskPanePosition.Bottom:
          return OBDELIXExcelAllowedDropPositions.Bottom;
        case OBDELIXExcelTaskPanePosition.Left:
          return OBDELIXExcelAllowedDropPositions.Left;
        case OBDELIXExcelTaskPanePosition.Right:
          return OBDELIXExcelAllowedDropPositions.Right;
        case OBDELIXExcelTaskPanePosition.Top:
          return OBDELIXExcelAllowedDropPositions.Top;
        case OBDELIXExcelTaskPanePosition.Unknown:
          return OBDELIXExcelAllowedDropPositions.Unknown;
        default:
          return OBDELIXExcelAllowedDropPositions.Unknown;
      }
    }
    /// <summary>
    /// Only items that allow drag-and-drop restore a saved position.
    /// </summary>
    internal void LoadPositionsFromRegistry() {
      foreach (OBDELIXExcelTaskPanesCollectionItem Item in Items) {
        if (Item.IsDragDropAllowed)
          Item.LoadPositionFromRegistry();
      }
    }
    /// <summary>
    /// True when any side is both allowed for the item and maps to the given layout. Sides are
    /// checked in the order Bottom, Left, Right, Top. For example, allowed Left|Right with a Right
    /// layout succeeds at the third check.
    /// </summary>
    internal bool CheckAllowedDropPosition(OBDELIXExcelTaskPanesCollectionItem Item, OBDELIXWindowLayout WindowLayout) {
      if (CompareAllowedDropPositionsAndWindowLayout(Item, WindowLayout, OBDELIXExcelAllowedDropPositions.Bottom))
        return true;
      else if (CompareAllowedDropPositionsAndWindowLayout(Item, WindowLayout, OBDELIXExcelAllowedDropPositions.Left))
        return true;
      else if (CompareAllowedDropPositionsAndWindowLayout(Item, WindowLayout, OBDELIXExcelAllowedDropPositions.Right))
        return true;
      else if (CompareAllowedDropPositionsAndWindowLayout(Item, WindowLayout, OBDELIXExcelAllowedDropPositions.Top))
        return true;
      else
        return false;
    }
    /// <summary>
    /// Flag test in which every bit of AllowedDropPosition must be set in the item's allowed
    /// positions, for example Left within Left|Top.
    /// </summary>
    internal bool CompareAllowedDropPositionsAndWindowLayout(OBDELIXExcelTaskPanesCollectionItem Item, 
      OBDELIXWindowLayout WindowLayout, OBDELIXExcelAllowedDropPositions AllowedDropPosition) {
      if ((Item.AllowedDropPositions & AllowedDropPosition) == AllowedDropPosition) {
        if (GetOBDELIXWindowLayout(AllowedDropPosition) == WindowLayout)
          return true;
      }
      return false;
    }
    /// <summary>
    /// Accepts only the four single sides. Unknown or a combined flag value throws.
    /// </summary>
    internal OBDELIXWindowLayout GetOBDELIXWindowLayout(OBDELIXExcelAllowedDropPositions AllowedDropPosition) {
      switch (AllowedDropPosition) {
        case OBDELIXExcelAllowedDropPositions.Top:
          return OBDELIXWindowLayout.Top;
        case OBDELIXExcelAllowedDropPositions.Bottom:
          return OBDELIXWindowLayout.Bottom;
        case OBDELIXExcelAllowedDropPositions.Right:
          return OBDELIXWindowLayout.Right;
        case OBDELIXExcelAllowedDropPositions.Left:
          return OBDELIXWindowLayout.Left;
        default:
          throw new Exception("GetObdelixLayout: The OBDELIXWindowLayout is not found.");
      }
    }
    /// <summary>
    /// Only the XLMain item type is mapped. Any other item type, XLMain7 included, throws, while an
    /// unmatched layout under XLMain gives Unknown.
    /// </summary>
    internal OBDELIXExcelTaskPanePosition GetPosition(ObdelixItemType ItemType, OBDELIXWindowLayout WindowLayout) {
      switch (ItemType) {
        case ObdelixItemType.XLMain:
          switch (WindowLayout) {
            case OBDELIXWindowLayout.Bottom:
              return OBDELIXExcelTaskPanePosition.Bottom;
            case OBDELIXWindowLayout.Left:
              return OBDELIXExcelTaskPanePosition.Left;
            case OBDELIXWindowLayout.Right:
              return OBDELIXExcelTaskPanePosition.Right;
            case OBDELIXWindowLayout.Top:
              return OBDELIXExcelTaskPanePosition.Top;
            default:
              return OBDELIXExcelTaskPanePosition.Unknown;
          }
      }
      throw new Exception("GetPosition: The OBDELIXExcelTaskPanePosition is not found.");
    }
    /// <summary>
    /// Reads the stored size for the position from the per-user key and defaults to 0 when it is
    /// missing. The key is closed in finally even when the read throws.
    /// </summary>
    internal int GetPositionSize(OBDELIXExcelTaskPanePosition Position) {
      RegistryKey key = null;
      try {
        string positionKey = OBDELIXExcelTaskPane.GetPositionKey(Position);
        key = ObdelixRegistryKey();
        
        return Utils.RegGetValue(key, positionKey + OBDELIXForm.SizeKeyValue, 0);
      }
      finally {
        if (key != null)
          key.Close();
      }
    }
    /// <summary>
    /// CreateSubKey opens the key, creating it if absent, so a key is returned when the call
    /// succeeds. Callers close it.
    /// </summary>
    internal static RegistryKey ObdelixRegistryKey() {
      return Registry.CurrentUser.CreateSubKey(@"Software\Microsoft\Office\Excel\AddIns\" + Globals.ADXXLForm);
    }
    /// <summary>
    /// Per-add-in subkey under the module's registry key. The parent is closed and the child is
    /// returned for the caller to close. Returns null without an owner or without a module key.
    /// </summary>
    internal RegistryKey ObdelixLocalRegistryKey() {
      if (this.AddinModule != null) {
        RegistryKey regAddinKey = AddinModuleWrapper.GetRegistryKey(this.AddinModule);
        if (regAddinKey != null) {
          RegistryKey key = regAddinKey.CreateSubKey(Globals.ADXXLForm);
          regAddinKey.Close();
          return key;
        }
      }
      return null;
    }
    /// <summary>
    /// Derives the layout from the item's Position alone. Unknown throws.
    /// </summary>
    internal OBDELIXWindowLayout GetObdelixLayout(OBDELIXExcelTaskPanesCollectionItem Item, ObdelixItemType ItemType) {
      switch (Item.Position) {
        case OBDELIXExcelTaskPanePosition.Top:
          return OBDELIXWindowLayout.Top;
        case OBDELIXExcelTaskPanePosition.Bottom:
          return OBDELIXWindowLayout.Bottom;
        case OBDELIXExcelTaskPanePosition.Right:
          return OBDELIXWindowLayout.Right;
        case OBDELIXExcelTaskPanePosition.Left:
          return OBDELIXWindowLayout.Left;
        default:
          throw new Exception("GetObdelixLayout: The accordance not found.");
      }
    }
    /// <summary>
    /// Hook handler that forwards only to panes on the current HostHandle, so panes hosted in other
    /// Excel windows receive nothing. Each pane gets its own args, which are disposed after the
    /// call.
    /// </summary>
    internal void DoBeforeCellEdit() {
      for (int i = 0; i < Items.Count; i++) {
        foreach (OBDELIXExcelTaskPane taskPane in Items[i].taskPaneInstances) {
          if (taskPane != null && taskPane.HostHandle == this.HostHandle) {
            using (OBDELIXBeforeCellEditEventArgs args = new OBDELIXBeforeCellEditEventArgs()) {
              taskPane.OnOBDELIXBeforeCellEdit(args);
            }
          }
        }
      }
    }
    /// <summary>
    /// Same filtering by host window as DoBeforeCellEdit, for the after-edit notification.
    /// </summary>
    internal void DoAfterCellEdit() {
      for (int i = 0; i < Items.Count; i++) {
        foreach (OBDELIXExcelTaskPane taskPane in Items[i].taskPaneInstances) {
          if (taskPane != null && taskPane.HostHandle == this.HostHandle) {
            using (OBDELIXAfterCellEditEventArgs args = new OBDELIXAfterCellEditEventArgs()) {
              taskPane.OnOBDELIXAfterCellEdit(args);
            }
          }
        }
      }
    }
    /// <summary>
    /// Zero before DoAddinInitialize creates the window, after FinalizeClass, or when
    /// initialization stopped early.
    /// </summary>
    internal IntPtr ReceiverWindowHandle {
      get {
        if(_receiverWindow == null) 
          return IntPtr.Zero;
        else
          return _receiverWindow.Handle;
      }
    }
    /// <summary>
    /// Restores the saved position of each item that allows drag-and-drop.
    /// </summary>
    internal void LoadPositionFromRegistry() {
      foreach (OBDELIXExcelTaskPanesCollectionItem Item in Items) {
        if (Item.IsDragDropAllowed)
          Item.LoadPositionFromRegistry();
      }
    }
    /// <summary>
    /// Acts only when the given window is visible. Each item is tried in collection order under a
    /// redraw lock, and the unlock is done in finally.
    /// </summary>
    internal void DoShowAllForms(IntPtr excelHandle) {
        using(ExcelContextArgs ContextArgs = new ExcelContextArgs(this)) {
        ContextArgs.HostHandle = excelHandle;
        if(WindowsAPI.IsWindowVisible(ContextArgs.HostHandle)) {
          try {
            ObdelixLockWindowUpdate(ContextArgs.HostHandle);
            for(int i = 0; i < this.Items.Count; i++) 
              DoShowForm(this.Items[i], ContextArgs);
          }
          finally {
            ObdelixLockWindowUpdate(IntPtr.Zero);
          }
        }
      }
    }
    /// <summary>
    /// Walks the top-level windows through the desktop's child chain. Only XLMAIN-class windows
    /// that belong to this process get their forms shown, so windows of other Excel processes are
    /// skipped.
    /// </summary>
    internal void ProcessExcelWindows() {
      uint windowProcessId = 0;
      uint processId = WindowsAPI.GetCurrentProcessId();

      IntPtr appHandle = WindowsAPI.GetWindow(WindowsAPI.GetDesktopWindow(), WindowsAPI.GW_CHILD);
      while(appHandle != IntPtr.Zero) {
        WindowsAPI.GetWindowThreadProcessId(appHandle, out windowProcessId );
        if(WindowsAPI.GetClassName(appHandle) == XLAPIWindows.CLASS_XLMAIN && processId == windowProcessId) {
          DoShowAllForms(appHandle);
        }
        appHandle = WindowsAPI.GetWindow(appHandle, WindowsAPI.GW_HWNDNEXT);
      }
    }
    /// <summary>
    /// Order matters here. The version comes first because the receiver window, hook and MDI flag
    /// depend on it, and the hook needs both the host and receiver handles. Positions are loaded
    /// before OBDELIXInitialize is raised. Then the message receivers, settings, cell-edit handlers
    /// and application events are wired up, and the existing windows are processed last. Exceptions
    /// go to ProcessError.
    /// </summary>
    internal void DoAddinInitialize(object sender, EventArgs ea) {
      Log.AddMessage("DoAddinInitialize");
      try {
        Log.AddinName = AddinModuleWrapper.GetAddinName(this.AddinModule);
        OBDELIXExcelTaskPanesManager.State.Restore();
        OBDELIXExcelTaskPanesManager.State.isInitialize = true;

        // Returning here leaves no receiver window or hook. The finally still marks initialization
        // complete.
        if (ExcelApplication == null) {
          Log.AddMessage("DoAddinInitialize.ExcelApplication == null");
          return;
        }
        SetExcelVersion();
        // An unknown version also stops before any window, hook or connection is created.
        if (_excelVersion == OBDELIXExcelVersion.vUnknown)
          return;
        _receiverWindow = new ADXXReceiverWindow("OBDELIXXlReceiverWindowCaption");
        // Resolved afresh, rather than through the cached HostHandle, so that a handle left from
        // an earlier session is not reused.
        _hostHandle = Utils.GetAppWindowHandle((int)this.ExcelVersion, ObdelixItemType.XLMain, WindowsAPI.GetDesktopWindow());
        _excelHook = new ADXXLHook((int)ExcelVersion, this.HostHandle, _receiverWindow.Handle);
        LoadPositionsFromRegistry();
        using (OBDELIXInitializeEventArgs args = new OBDELIXInitializeEventArgs()) {
          OnOBDELIXInitialize(args);
        }
        // Range check on enum ordinals: at or above v2013 and below v16100.
        isMDI = ((int)_excelVersion >= (int)OBDELIXExcelVersion.v2013 && (int)_excelVersion < (int)OBDELIXExcelVersion.v16100);

        // Binds each registered message to its handler on the receiver window.
        _receiverWindow.AddMessage(SubclassMessages.msgObdelixCloseButtonClick.GetReceiver(OnRegionCloseButtonClick));
        _receiverWindow.AddMessage(SubclassMessages.msgHostVisibleChanging.GetReceiver(OnHostVisibleChanged));
        _receiverWindow.AddMessage(SubclassMessages.msgObdelixCommand.GetReceiver(OnCustomCommand));

        RegistrySettings.Load(AddinModuleWrapper.GetRegistryKeyName(this.AddinModule));

        _excelHook.BeforeCellEdit += new ObdelixXLCellEventHandler(DoBeforeCellEdit);
        _excelHook.AfterCellEdit += new ObdelixXLCellEventHandler(DoAfterCellEdit);

        // Connects the application sink to the COM object's connection point for the events
        // interface.
        excelApplicationConnector = new ConnectionPointConnector(this.excelApplicationEvents, this.ExcelApplication, typeof(IOBDELIXExcelAppEvents).GUID);

        ProcessExcelWindows();
      }
      catch (Exception ex) {
        ExceptionManager.ProcessError(ex, this, this.GetType().Name + "." + MethodInfo.GetCurrentMethod().Name);
      }
      finally {
        OBDELIXExcelTaskPanesManager.State.isInitialize = false;
        OBDELIXExcelTaskPanesManager.State.isInitializeComplete = true;
      }
    }
    /// <summary>
    /// Nothing happens here beyond logging.
    /// </summary>
    internal void DoAddinStartupComplete(object sender, EventArgs ea) {
      Log.AddMessage("DoAddinStartupComplete");
      //do nothing
    }
    /// <summary>
    /// isShutdown is true only while forms are deleted. Clearing the flag and disposing happen in
    /// finally, so an exception from deletion reaches the caller only after the manager is
    /// disposed.
    /// </summary>
    internal void DoAddinBeginShutdown(object sender, EventArgs e) {
      Log.AddMessage("DoAddinBeginShutdown");
      try {
        OBDELIXExcelTaskPanesManager.State.isShutdown = true;
        DeleteAllForms();
      }
      finally {
        OBDELIXExcelTaskPanesManager.State.isShutdown = false;
        Dispose();
      }
    }
    internal void DoAddinFinalize(object sender, EventArgs e) {
      Log.AddMessage("DoAddinFinalize");
      //do nothing
    }
    #endregion
    #region Component Designer generated code
    /// <summary>
    /// The disposed flag makes repeated calls do nothing. Run-time teardown goes through
    /// FinalizeClass, and contained components are disposed only on an explicit dispose.
    /// </summary>
    protected override void Dispose(bool disposing) {
      if (!this.disposed) {
        this.disposed = true;

        if (!this.DesignMode) {
          FinalizeClass();
        }

        if (disposing) {
          if (components != null) {
            components.Dispose();
          }
        }
        base.Dispose(true);
      }
    }
    #endregion
    #region Constructors and Destructors
    /// <summary>
    /// Parameterless constructor, with no container involved.
    /// </summary>
    public OBDELIXExcelTaskPanesManager() {
      InitializeClass();
    }
    /// <summary>
    /// Adding to the container lets the container dispose this component along with its other
    /// members.
    /// </summary>
    public OBDELIXExcelTaskPanesManager(IContainer container) {
      // Required for Windows.Forms Class Composition Designer support
      if (container != null)
        container.Add(this);
      InitializeClass();
    }
    #endregion
    #region Public/internal properties and methods
    /// <summary>
    /// Normally set by SetOwner. The setter allows another assembly to be supplied to CreateForm.
    /// </summary>
    internal Assembly CallingAssembly {
      get { return callingAssembly; }
      set { callingAssembly = value; }
    }
    #endregion
    #region Events
    /// <summary>
    /// Instantiates AssemblyTaskPaneClassName from the calling assembly through
    /// Assembly.CreateInstance, which needs a public parameterless constructor.
    /// </summary>
    private OBDELIXExcelTaskPane CreateForm(OBDELIXExcelTaskPanesCollectionItem Item) {
      // Returns null when there is no item, no calling assembly, the type is missing, or the type
      // is not an OBDELIXExcelTaskPane.
      if (Item == null || CallingAssembly == null)
        return null;

      object instance = CallingAssembly.CreateInstance(Item.AssemblyTaskPaneClassName);
      if (instance == null)
        return null;

      if (instance is OBDELIXExcelTaskPane)
        return instance as OBDELIXExcelTaskPane;
      else 
        return null;
    }

    /// <summary>
    /// Receiver-window handler for two commands, and any other command returns zero.
    /// GETXLHANDLEMESSAGEID stores lParam as the host handle. UPDATEFORM compares the size of
    /// lParam's parent with the width of lParam plus the summed heights of all siblings. For
    /// example, a 300x600 parent holding a 300x400 window and a 300x150 sibling gives 300x550, so a
    /// redraw follows.
    /// </summary>
    internal nint OnCustomCommand(nint wParam, nint lParam) {
        nint res = IntPtr.Zero;
        if (wParam == (IntPtr)Enums.ADXXCommands.ADXXC_GETXLHANDLEMESSAGEID) {
            _hostHandle = lParam;
            res = (nint)Enums.RetVal.OK;
        }
        else if (wParam == (IntPtr)Enums.ADXXCommands.ADXXC_UPDATEFORM) {
            ExcelHook.RefreshingWindow = lParam;

            // The loop enumerates every child of this parent, lParam included, so the height sum
            // covers lParam as well.
            nint phWnd = WindowsAPI.GetParent(lParam);
            Size szChildren = Size.Empty;
            WindowsAPI.RECT rcChild;
            for (IntPtr chWnd = WindowsAPI.GetWindow(phWnd, WindowsAPI.GW_CHILD);
                            chWnd != IntPtr.Zero;
                            chWnd = WindowsAPI.GetWindow(chWnd, WindowsAPI.GW_HWNDNEXT)) {
                WindowsAPI.GetWindowRect(chWnd, out rcChild);

                if (chWnd == lParam)
                    szChildren.Width = rcChild.Right - rcChild.Left;

                szChildren.Height += rcChild.Bottom - rcChild.Top;
            }
            var parentSize = WindowsAPI.GetWindowRect(phWnd);
            if (parentSize.Width != szChildren.Width || parentSize.Height != szChildren.Height)
                if (WindowsAPI.IsWindowVisible(lParam) && parentSize.Width > 0 && parentSize.Height > 0) {
                    // The forced redraw is skipped while any mouse button is held down.
                    if (Control.MouseButtons == MouseButtons.None) {
                        WindowsAPI.RefreshWindowThroughDistortion(WindowsAPI.GetMainHandle(lParam));
                    }
                }
            res = (nint)Enums.RetVal.OK;

            ExcelHook.RefreshingWindow = IntPtr.Zero;
        }
        return res;
    }
    /// <summary>
    /// A non-zero wParam means shown, and lParam is the host window.
    /// </summary>
    internal nint OnHostVisibleChanged(nint wParam, nint lParam) {
        DoHostVisibleChanged(lParam, wParam != IntPtr.Zero);
        return IntPtr.Zero;
    }
    /// <summary>
    /// When the window is shown, it becomes the host handle and every item is tried under a redraw
    /// lock. When hidden, its panes are hidden and dropped from the instance lists.
    /// </summary>
    internal void DoHostVisibleChanged(IntPtr handle, bool visible) {
      if (visible) {
        _hostHandle = handle;
        using (ExcelContextArgs ContextArgs = new ExcelContextArgs(this)) {
          try {
            ObdelixLockWindowUpdate(ContextArgs.HostHandle);
            for (int i = 0; i < this.Items.Count; i++)
              DoShowForm(this.Items[i], ContextArgs);
          }
          finally {
            ObdelixLockWindowUpdate(IntPtr.Zero);
          }
        }
      }
      else
        HideAllForms(handle);
    }

    /// <summary>
    /// Locks redraw only on versions before 2010, and later versions report success without
    /// locking. Passing zero to LockWindowUpdate releases the lock.
    /// </summary>
    private bool ObdelixLockWindowUpdate(IntPtr handle) {
      if (this._excelVersion < OBDELIXExcelVersion.v2010)
        return WindowsAPI.APILockWindowUpdate(handle);
      else
        return true;
    }

    /// <summary>
    /// Sends the hide message to the XLDESK child and to its EXCEL7 child, then removes from each
    /// item's instance list every pane hosted in this window.
    /// </summary>
    private void HideAllForms(IntPtr excelHandle) {
      IntPtr deskWindow = Utils.FindAnyChildWindow(excelHandle, String.Empty, XLAPIWindows.CLASS_XLDESK, false);

      if (deskWindow != IntPtr.Zero) {
        SubclassMessages.msgHideAllRegionForms.SendMessage(deskWindow, IntPtr.Zero, IntPtr.Zero);
        IntPtr sheetWindow = Utils.FindAnyChildWindow(deskWindow, String.Empty, XLAPIWindows.CLASS_EXCEL7, false);
        if (sheetWindow != IntPtr.Zero)
          SubclassMessages.msgHideAllRegionForms.SendMessage(sheetWindow, IntPtr.Zero, IntPtr.Zero);
      }


      for (int i = 0; i < this.Items.Count; i++) {
        OBDELIXExcelTaskPanesCollectionItem Item = this.Items[i];
        OBDELIXExcelTaskPane taskPaneInstance = null;
        int j = 0;
        // The index advances only when nothing was removed, so adjacent matches are not skipped.
        // For example, [A(h), B(h), C(other)] removes A, then removes B at index 0, then keeps C.
        while (j < Item.taskPaneInstances.Count) {
          taskPaneInstance = Item.taskPaneInstances[j];
          if (taskPaneInstance.HostHandle == excelHandle)
            Item.taskPaneInstances.RemoveAt(j);
          else
            j++;
        }
      }
    }
    /// <summary>
    /// Two passes: forms that are not active are hidden across all items first, and the remaining
    /// forms after that.
    /// </summary>
    private void HideAllForms() {
        int i;
        for (i = 0; i < this.Items.Count; i++) {
          this.Items[i].HideAllNotActiveForms();
        }
        for (i = 0; i < this.Items.Count; i++) {
          this.Items[i].HideAllForms();
        }
      }
    /// <summary>
    /// Forms are hidden before each item deletes its own.
    /// </summary>
    private void DeleteAllForms() {
      HideAllForms();
      for (int i = 0; i < this.Items.Count; i++) {
        this.Items[i].DeleteAllForms();
      }
    }
    #endregion
    #region Properties/Methods/Events
    /// <summary>
    /// The module stored by SetOwner, or null before that call.
    /// </summary>
    [
      Description("Returns the add-in module the component is located on."),
      Browsable(false)
    ]
    public object AddinModule {
      get { return owner; }
    }

    /// <summary>
    /// Accepts a module only when its direct base type has one of four names. Otherwise it logs and
    /// returns, leaving the manager unowned. A null module fails the type-name read, gets an empty
    /// name and returns the same way. A second call or a null owner throws, and the exception is
    /// routed to ProcessError. At design time nothing happens.
    /// </summary>
    [
    Description("This member supports the Add-in Express infrastructure and is not intended to be used directly from your code.")
    ]

    public void SetOwner(object AddinModule) {
      try {
        if (!this.DesignMode) {
          Log.AddSystemInfo(String.Format("Start Time: {0}", DateTime.Now));
          Log.AddSystemInfo(Globals.ProductVersionAndPackage());
          Log.AddMessage("SetOwner");

          string AddinModuleTypeName = String.Empty;
          try {
            AddinModuleTypeName = AddinModule.GetType().BaseType.Name;
          }
          catch {
            AddinModuleTypeName = String.Empty;
          }
          // Only the immediate base class name is compared, so a module that derives through an
          // intermediate class is rejected.
          if (!Globals.CompareOBDELIXStrings(AddinModuleTypeName, "OBDELIXAddinModule")
            && !Globals.CompareOBDELIXStrings(AddinModuleTypeName, "OBDELIXExcelModule")
            && !Globals.CompareOBDELIXStrings(AddinModuleTypeName, "OBDELIXExcelAddin")
            && !Globals.CompareOBDELIXStrings(AddinModuleTypeName, "OBDELIXAddin")
            ) {
            Log.AddWarning("Unknown AddinModuleType : " + AddinModuleTypeName);
            return;
          }
          // GetCallingAssembly returns the assembly of the method that called SetOwner, which
          // CreateForm then searches for pane types.
          callingAssembly = Assembly.GetCallingAssembly();
          if (owner == null) {
            owner = AddinModule;
            if (owner == null) {
              throw new Exception("Can not initialize owner to null");
            }
            addinModuleConnector = new ConnectionPointConnector(this.addinModuleEvents,
              this.owner, typeof(IOBDELIXAddinModuleEvents).GUID);
          }
          else {
            throw new Exception("Effort set initialized owner");
          }
        }
      }
      catch(Exception ex) {
        ExceptionManager.ProcessError(ex, this, this.GetType().Name + "." + MethodInfo.GetCurrentMethod().Name);
      }
    }
    [
      Browsable(false),
      Description("Returns a reference to Excel.Application (a COM object).")
    ]
    public object ExcelAppObj {
      get { return ExcelApplication; }
    }
    /// <summary>
    /// The designer serializes the collection's contents rather than replacing the reference.
    /// </summary>
    [
    Description("A collection of items that manage form embedding. Every item (of the OBDELIXExcelTaskPanesCollectionItem type) specifies the form to be embedded as well as the position and other aspects of form embedding.")
    ]
    [
    SupportedInVisualDesigner,
    DesignerSerializationVisibility(DesignerSerializationVisibility.Content)
    ]
    public OBDELIXExcelTaskPanesCollection Items {
      get { return items; }
      set { items = value; }
    }

    /// <summary>
    /// Holds the chosen style, with a default of Office2007Plus.
    /// </summary>
    [
      Category("Add-in Express"),
      Description("Gets or sets the visual style of Excel task panes."),
      DefaultValue(OBDELIXExcelVisualStyle.Office2007Plus)
    ]
    public OBDELIXExcelVisualStyle VisualStyle {
      get { return this.visualStyle; }
      set { this.visualStyle = value; }
    }
    #endregion
    #region Events & Delegates
    /// <summary>
    /// Backing delegates for the three events, combined and removed by the accessors below.
    /// </summary>
    private OBDELIXInitializeEventHandler initializeHandler;
    private OBDELIXBeforeTaskPaneInstanceCreateEventHandler beforeTaskPaneInstanceCreateHandler;
    private OBDELIXErrorEventHandler errorHandler;

    /// <summary>
    /// Raised from DoAddinInitialize after the hook is created and positions are loaded.
    /// </summary>
    [
      Category("Add-in Express"),
      Description("Occurs before the Excel Forms Manager is initialized.")
    ]
    public event OBDELIXInitializeEventHandler OBDELIXInitialize {
      // Synchronized on an instance accessor locks the manager, so concurrent subscriptions do not
      // lose handlers.
      [MethodImpl(MethodImplOptions.Synchronized)]
      add {
        initializeHandler = (OBDELIXInitializeEventHandler)Delegate.Combine(initializeHandler, value);
      }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove {
        initializeHandler = (OBDELIXInitializeEventHandler)Delegate.Remove(initializeHandler, value);
      }
    }

    /// <summary>
    /// Subscribers may cancel creation or change the pane type that CreateTaskPaneInstance uses.
    /// </summary>
    [
      Category("Add-in Express"),
      Description("Occurs before a form instance (of the OBDELIXExcelTaskPane Type) is created. Allows preventing the creation of the instance. ")
    ]
    public event OBDELIXBeforeTaskPaneInstanceCreateEventHandler OBDELIXBeforeTaskPaneInstanceCreate {
      [MethodImpl(MethodImplOptions.Synchronized)]
      add {
        beforeTaskPaneInstanceCreateHandler = (OBDELIXBeforeTaskPaneInstanceCreateEventHandler)Delegate.Combine(beforeTaskPaneInstanceCreateHandler, value);
      }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove {
        beforeTaskPaneInstanceCreateHandler = (OBDELIXBeforeTaskPaneInstanceCreateEventHandler)Delegate.Remove(beforeTaskPaneInstanceCreateHandler, value);
      }
    }

    /// <summary>
    /// Raised by ProcessError, and a subscriber can set Handled to skip the default error handling.
    /// </summary>
    [
      Category("Add-in Express"),
      Description("Occurs when the OBDELIXExcelTaskPanesManager generates an exception.")
    ]
    public event OBDELIXErrorEventHandler OBDELIXError {
      [MethodImpl(MethodImplOptions.Synchronized)]
      add {
        errorHandler = (OBDELIXErrorEventHandler)Delegate.Combine(errorHandler, value);
      }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove {
        errorHandler = (OBDELIXErrorEventHandler)Delegate.Remove(errorHandler, value);
      }
    }

    /// <summary>
    /// Raised only when there are subscribers, inside an OBDELIXEventRaising scope with
    /// LockRegionState. An exception from a handler goes to ProcessError instead of reaching
    /// CreateTaskPaneInstance, which then continues with the args as they stand.
    /// </summary>
    private void OnOBDELIXBeforeFormInstanceCreate(OBDELIXBeforeTaskPaneInstanceCreateEventArgs e) {
      if (beforeTaskPaneInstanceCreateHandler != null) {
        try {
          using (new OBDELIXEventRaising("OBDELIXBeforeTaskPaneInstanceCreate", EventOptions.LockRegionState))
            beforeTaskPaneInstanceCreateHandler(this, e);
        }
        catch(System.Exception ex) {
          ExceptionManager.ProcessError(ex, this, this.GetType().Name + "." + MethodInfo.GetCurrentMethod().Name);
        }
      }
    }
    /// <summary>
    /// Handler exceptions are routed to ProcessError, so DoAddinInitialize carries on with its
    /// remaining steps.
    /// </summary>
    private void OnOBDELIXInitialize(OBDELIXInitializeEventArgs e) {
      if (initializeHandler != null) {
        try {
          using (new OBDELIXEventRaising("OBDELIXInitialize", EventOptions.LockRegionState))
            initializeHandler(this, e);
        }
        catch (System.Exception ex) {
          ExceptionManager.ProcessError(ex, this, this.GetType().Name + "." + MethodInfo.GetCurrentMethod().Name);
        }
      }
    }
    /// <summary>
    /// Errors from OBDELIXError handlers go to ProcessError, which may raise OBDELIXError again.
    /// </summary>
    private void OnOBDELIXError(OBDELIXErrorEventArgs e) {
      // Skips raising entirely when no handler is attached, which leaves Handled false.
      if (errorHandler != null) {
        try {
          using (new OBDELIXEventRaising("OBDELIXError", EventOptions.LockRegionState))
            errorHandler(this, e);
        }
        catch (System.Exception ex) {
          ExceptionManager.ProcessError(ex, this, this.GetType().Name + "." + MethodInfo.GetCurrentMethod().Name);
        }
      }
    }
    #endregion
  }
}
