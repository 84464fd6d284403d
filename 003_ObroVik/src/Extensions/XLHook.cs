#region

using System;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Windows.Forms;

#endregion

namespace ObroVik.Extensions
{
  #region ADXXLGetMessageHook class

  internal class ADXXLGetMessageHook : OBDELIXGetMessageHook
  {
    #region Constants

    private const int WM_IME_KEYDOWN = 0x0290;
    private const int WM_DEADCHAR = 0x0103;

    #endregion

    #region fields

    /// <summary>
    /// The subclassing proc handler for handling of post-processing of the keyboard messages.
    /// </summary>
    private WindowsAPI.CustomSubclass wndProcHandler = null;

    #endregion

    #region Constructor

    /// <summary>
    /// Constructor of ADXXLGetMessageHook class.
    /// </summary>
    /// <param name="parent">The ADXXLHook instance.</param>
    public ADXXLGetMessageHook(ADXXLHook parent)
    {
      fParent = parent;
    }

    #endregion

    /// <summary>
    /// This method is called every time when the DefaultHook member function of the OBDELIXHook class is called.
    /// </summary>
    /// <param name="message">A MSG structure in which messages are retrieved.</param>
    /// <remarks>Use this method to process some windows messages posted to the hook.</remarks>
    protected override void DefaultHandler(ref WindowsAPI.MSGClass message)
    {
      base.DefaultHandler(ref message);
      switch (message.message)
      {
        case WM_IME_KEYDOWN:
          Control refControl;
          refControl = null;
          //checking of a control or a form instance
          if (Utils.IsObdelixFormControl(message.hwnd, ref refControl))
          {
            // Only one subclass is kept at a time; further IME key-downs are ignored until the
            // current subclass has handled its message and removed itself.
            if (wndProcHandler == null)
            {
              wndProcHandler = new WindowsAPI.CustomSubclass();
              wndProcHandler.OnCallRetWndProc += new WindowsAPI.CustomWindowProc(OnCallRetWndProc);
              wndProcHandler.Handle = message.hwnd;
            }
          }
          break;
      }
    }

    /// <summary>
    /// It processes all  messages that are not processed by the user form defined subclassing procedure. 
    /// This method handles the WM_IME_KEYDOWN messages and performs some problem processings.
    /// </summary>
    private IntPtr OnCallRetWndProc(IntPtr hwnd, int uMsg, IntPtr wParam, IntPtr lParam, ref bool handled)
    {
      switch (uMsg)
      {
        case WM_IME_KEYDOWN:
          // Keyboard messages from WM_KEYFIRST through WM_DEADCHAR that are pending for the form
          // control are pre-processed before the subclass removes itself.
          WindowsAPI.PreProcessMessages(hwnd, Constants.WM_KEYFIRST, WM_DEADCHAR);
          //------- removing the handler of wndproc processings for the added control
          wndProcHandler.Dispose();
          wndProcHandler = null;
          break;
      }

      // Returning zero leaves the message to continue through the control's normal window
      // procedure.
      return IntPtr.Zero; // continue the control message loop
    }
  }

  #endregion

  #region ADXXLMessageRetHook class

  internal class ADXXLMessageRetHook : OBDELIXMessageRetHook
  {
    #region Constants

    private const int WM_IME_CHAR = 0x0286;
    private const int WM_CHAR = 0x0102;
    private const int WM_DEADCHAR = 0x0103;

    #endregion

    #region Fields

    private ADXXLHook fParent = null;

    #endregion

    #region Constructor

    /// <summary>
    /// Constructor of ADXXLMessageRetHook class.
    /// </summary>
    /// <param name="parent">The ADXXLHook instance.</param>
    public ADXXLMessageRetHook(ADXXLHook parent)
    {
      fParent = parent;
    }

    #endregion

    /// <summary>
    /// This method is called every time when the DefaultHook member function of the OBDELIXHook class is called.
    /// </summary>
    /// <param name="wParam">The value that is wParam argument of a hook call.</param>
    /// <param name="message">A record that contains message information.</param>
    /// <remarks>Use this method to process some windows messages posted to the hook.</remarks>
    protected override void DefaultHandler(IntPtr wParam, ref WindowsAPI.CWPRETSTRUCT message)
    {
      switch (message.message)
      {
        case WM_IME_CHAR:
          //checking  of a control or a form instance
          Control refControl = null;
          // IME characters are routed through the form's message pre-processing only when the
          // target belongs to one of the add-in's forms.
          if (Utils.IsObdelixFormControl(message.hWnd, ref refControl))
            WindowsAPI.PreProcessMessages(message.hWnd, WM_CHAR, WM_DEADCHAR);
          break;
        case Constants.WM_MOUSEACTIVATE:
          // bug #466: PowerPoint 2003. When a form is shown non-modally, and then the host's main window is clicked,
          // the win32 app is activated, and the OBDELIX form becomes inactive; MSDN: hwnd receives the WM_MOUSEACTIVATE
          // message because the cursor was in an inactive window and the mouse was pressed. Returning zero
          // allows the activation to proceed without discarding the mouse event
          fParent.MouseActivate(message.hWnd, true);
          break;
      }

    }
  }

  #endregion

  #region ADXXLMessageHook

  internal class ADXXLMessageHook : OBDELIXMessageHook
  {
    #region Constants

    private const int WM_SIZE = 0x0005;
    private const int WM_ACTIVATEAPP = 0x001C;
    private const int WM_WINDOWPOSCHANGED = 0x0047;
    private const int WM_SYSCOMMAND = 0x0112;
    private const int WM_PARENTNOTIFY = 0x0210;
    private const int WM_CAPTURECHANGED = 0x0215;
    private const int WM_RBUTTONDOWN = 0x0204;
    private const int WM_MBUTTONDOWN = 0x0207;
    private const int SWP_FRAMECHANGED = 0x0020;

    private const int CommandControlKeyPress = 44;
    private const int CommandNotifyHostActivated = 355;
    private const int CommandRefreshFormState = 377;

    #endregion

    #region Fields

    private ADXXLHook fParent;

    protected IntPtr HostHandle = IntPtr.Zero;
    protected IntPtr ActiveControl = IntPtr.Zero;
    protected IntPtr ActiveFocus = IntPtr.Zero;
    protected IntPtr FormHandle = IntPtr.Zero;
    protected IntPtr LastFocus = IntPtr.Zero;

    private bool fEditMode = false;

    #endregion

    #region Constructor

    /// <summary>
    /// Constructor of ADXXLMessageHook class.
    /// </summary>
    /// <param name="ObdelixHostHandle">The host window handle.</param>
    /// <param name="parent">The ADXXLHook instance.</param>
    public ADXXLMessageHook(IntPtr ObdelixHostHandle, ADXXLHook parent)
    {
      HostHandle = ObdelixHostHandle;
      fParent = parent;
    }

    #endregion

    #region Protected Methods

    /// <summary>
    /// This method is called every time when the DefaultHook member function of the OBDELIXHook is called.
    /// </summary>
    /// <param name="currentThread">The host thread.</param>
    /// <param name="msg">The CWPSTRUCT structure which parameters are to be processed.</param>
    /// <remarks>Use this method to process some windows messages posted to the hook.</remarks>
    protected override void DefaultHandler(bool currentThread, ref WindowsAPI.CWPSTRUCT msg)
    {
      string str = "";
      IntPtr res = IntPtr.Zero;

      switch (msg.message)
      {
        // bug #466: PowerPoint 2003. When a form is shown non-modally, and then the host's main window is clicked,
        // the win32 app is activated, and the OBDELIX form becomes inactive; MSDN: hwnd receives the WM_MOUSEACTIVATE message
        // because the cursor was in an inactive window and the mouse was pressed. Returning zero allows the 
        // activation to proceed without discarding the mouse event
        case Constants.WM_MOUSEACTIVATE:
          fParent.MouseActivate(msg.hWnd, false);
          break;

        case WM_WINDOWPOSCHANGED:
          // The WINDOWPOS flags are read only for hosts at v2007 or later; older hosts skip
          // visibility tracking entirely.
          bool canQueryWindowPos = fParent.HostVersion >= OBDELIXHostVersion.v2007;
          if (canQueryWindowPos)
          {
            // lParam of WM_WINDOWPOSCHANGED points to a WINDOWPOS, so it is copied out with
            // PtrToStructure before its flags are read.
            WindowsAPI.WINDOWPOS pos = (WindowsAPI.WINDOWPOS)Marshal.PtrToStructure(msg.lParam, typeof(WindowsAPI.WINDOWPOS));
            bool isShown = (pos.flags & Constants.SWP_SHOWWINDOW) > 0;
            bool isHidden = (pos.flags & Constants.SWP_HIDEWINDOW) > 0;
            // Because the test is for the frame-changed bit being clear, a show that arrives
            // together with a frame change posts no visibility notice.
            bool stateChanged = (pos.flags & SWP_FRAMECHANGED) == 0;

            str = WindowsAPI.GetClassName(msg.hWnd);

            if (isShown || isHidden)
            {
              bool isExcel7 = str == XLAPIWindows.CLASS_EXCEL7;

              if (str == XLAPIWindows.CLASS_XLMAIN || isExcel7)
              {
                IntPtr rootHandle = WindowsAPI.GetAncestor(msg.hWnd, WindowsAPI.GetAncestorFlags.GetRoot);

                // A show is posted, so the receiver handles it later, while a hide of the main
                // window is sent and handled before the hook returns; wParam 1 means shown and 0
                // means hidden.
                if (isShown && stateChanged)
                  SubclassMessages.msgHostVisibleChanging.PostMessage(fParent.ReceiverHandle, (IntPtr)1, rootHandle);
                // Only the main window's hide is reported, so a workbook window that hides while
                // the main frame stays up is not treated as the host going away.
                if (isHidden && str == XLAPIWindows.CLASS_XLMAIN)
                  SubclassMessages.msgHostVisibleChanging.SendMessage(fParent.ReceiverHandle, (IntPtr)0, rootHandle);
              }
            }
          }
          break;

        case WM_SIZE:
          // wParam zero is SIZE_RESTORED; minimized and maximized sizes are ignored.
          if (msg.wParam == IntPtr.Zero) // SIZE_RESTORED
          {
            if (fParent.Excel2Refresh)
            {
              str = WindowsAPI.GetClassName(msg.hWnd);
              // When RefreshingWindow is set, a refresh is already in progress and no further
              // request is posted.
              if (fParent.RefreshingWindow == IntPtr.Zero && str == XLAPIWindows.CLASS_MSOCOMMANDBAR)
              {
                var parent = WindowsAPI.GetParent(msg.hWnd);
                if (WindowsAPI.GetClassName(parent) == XLAPIWindows.CLASS_EXCEL2)
                {
                  var lParam = (int)msg.lParam;
                  int width = lParam & 0xFFFF;
                  // The low word is the width and the high word is the height; for lParam
                  // 0x012C0190 this gives width 400 and height 300. The mask drops bit 31, so the
                  // shifted height is never negative.
                  int height = (lParam & 0x7FFF0000) >> 16;
                  Rectangle bounds = WindowsAPI.GetWindowRect(parent);
                  // The refresh is requested only when the command bar's new client size differs
                  // from its parent's window rectangle.
                  if (bounds.Width != width || bounds.Height != height)
                  {
                    string sCaption = WindowsAPI.GetWindowText(msg.hWnd);
                    if (sCaption != "Status Bar" && sCaption != "Ribbon" && sCaption.Trim() != String.Empty)
                    {
                      // The receiver is looked up on the desktop by caption for each message, so a
                      // missing receiver simply skips the post.
                      var receiver = Utils.FindAnyChildWindow(WindowsAPI.GetDesktopWindow(), Utils.OBDELIXXlReceiverWindowCaption, String.Empty, false);

                      if (receiver != IntPtr.Zero) // post a command to request OBDELIX to refresh its form state
                        SubclassMessages.msgObdelixCommand.PostMessage(receiver, (IntPtr)CommandRefreshFormState, msg.hWnd);
                    }
                  }
                }
              }
            }
          }
          break;

        case WM_SYSCOMMAND:
          if (fParent.HostVersion == OBDELIXHostVersion.v2000 || 
              fParent.HostVersion == OBDELIXHostVersion.v2002 || 
              fParent.HostVersion == OBDELIXHostVersion.v2003)
            if (((int)msg.wParam) == 0xF100)
              fParent.MenuActive = true;
          break;

        case Constants.WM_ENTERIDLE:
          if (fParent.HostVersion == OBDELIXHostVersion.v2000 || 
              fParent.HostVersion == OBDELIXHostVersion.v2002 || 
              fParent.HostVersion == OBDELIXHostVersion.v2003)
            if (!fParent.MenuActive) // for toolbar btn or toolbar menu
            {
              // bug #478. When a menu item is selected and mouse is moved away, the next WM_CLOSE message   
              // produced for some of Excel Forms owners (see bug #466) is lost in debugs
              // that is why there is no case WM_CLOSE and the code below has been added.
              if (WindowsAPI.GetClassName(msg.hWnd) == XLAPIWindows.CLASS_XLMAIN && ((int)msg.wParam) == 2) // mso button is pressed
                fParent.MenuActive = true; // this flag will be reset by the next WM_CAPTURECHANGED message
            }
          break;

        case WM_CAPTURECHANGED:
          if (fParent.HostVersion == OBDELIXHostVersion.v2000 || 
              fParent.HostVersion == OBDELIXHostVersion.v2002 || 
              fParent.HostVersion == OBDELIXHostVersion.v2003)
            if (fParent.MenuActive)
              if (msg.lParam == IntPtr.Zero)
              {
                str = WindowsAPI.GetClassName(msg.hWnd);
                if (str == XLAPIWindows.CLASS_MSOCOMMANDBAR || str == XLAPIWindows.CLASS_MSOCOMMANDBARPOPUP)
                  fParent.MenuActive = false;
              }
          break;

        case Constants.WM_SETFOCUS:
          ActiveFocus = msg.hWnd;
          if (!Utils.IsObdelixFormHandle(ActiveFocus, ref res))
            fParent.FocusedForm = IntPtr.Zero;
          else
            fParent.FocusedForm = res;

          str = WindowsAPI.GetClassName(msg.hWnd);
          // fEditMode keeps BeforeCellEdit from firing again on each focus change while an edit is
          // already running; it is cleared only by the matching kill-focus branch below.
          if (!fEditMode)
            if ((WindowsAPI.GetClassName(msg.wParam) == XLAPIWindows.CLASS_EXCEL7 && str == XLAPIWindows.CLASS_EXCEL6) || // cell editing
              (str == XLAPIWindows.CLASS_EXCEL_LESS)) // formula editing
            {
              fParent.DoBeforeCellEdit();
              fEditMode = true;
            }
          break;

        case Constants.WM_KILLFOCUS:
          if (fParent.HostVersion == OBDELIXHostVersion.v2007 || fParent.HostVersion == OBDELIXHostVersion.v2010)
          {
            if (WindowsAPI.GetClassName(msg.hWnd) == XLAPIWindows.CLASS_NETUIHWND)
            {
              str = WindowsAPI.GetClassName(WindowsAPI.GetParent(msg.hWnd));
              if (str == XLAPIWindows.CLASS_NUIPANE)
              {
                fParent.MenuActive = false; // #608: do not activate again XLMAIN popups.
                // The form that lost focus to the ribbon pane is asked, through its owning window,
                // to restore its control once focus leaves the pane, but only if that form is
                // still visible.
                if (Utils.IsObdelixFormHandle(LastFocus, ref res)) // #638: when overlays are used
                  if (WindowsAPI.IsWindowVisible(LastFocus))
                    WindowsAPI.PostMessage(res, (int)SubclassMessages.msgObdelixCommand, (IntPtr)CommandControlKeyPress, LastFocus);
              }
            }
            else if (WindowsAPI.GetClassName(msg.wParam) == XLAPIWindows.CLASS_NETUIHWND)
            {
              str = WindowsAPI.GetClassName(WindowsAPI.GetParent(msg.wParam));
              if (str == XLAPIWindows.CLASS_NUIPANE)
              {
                // Focus moving into the ribbon pane counts as an active menu, and the window
                // losing focus is remembered so it can be restored later.
                fParent.MenuActive = true;
                LastFocus = msg.hWnd;
              }
            }
          }

          if (!Utils.IsObdelixFormHandle(msg.wParam, ref res))
            fParent.FocusedForm = IntPtr.Zero;
          else
            fParent.FocusedForm = res;

          str = WindowsAPI.GetClassName(msg.wParam);
          // This compares against the class of the window gaining focus, read into str above; str
          // is then reassigned inside the condition to the class of the window losing focus.
          if (fEditMode)
            if (str == XLAPIWindows.CLASS_EXCEL7 &&
                (((str = WindowsAPI.GetClassName(msg.hWnd)) == XLAPIWindows.CLASS_EXCEL6) || // cell editing
                 (str == XLAPIWindows.CLASS_EXCEL_LESS) || // formula editing
                 (str == XLAPIWindows.CLASS_XLMAIN))) // back to Excel
            {
              fParent.DoAfterCellEdit();
              fEditMode = false;
            }

          break;

        case WM_ACTIVATEAPP:
          fParent.ResetActiveForm();
          break;

        case Constants.WM_ACTIVATE:
          if (WindowsAPI.GetClassName(msg.hWnd) == XLAPIWindows.CLASS_XLMAIN)
          {
            // #805 Altered for Excel2010 support - the host window should be not activated when the Excel's scope is changed!
            if (msg.wParam != IntPtr.Zero) // the window is activated or deactivated
              Utils.SendMessageFindWindows(WindowsAPI.GetDesktopWindow(), IntPtr.Zero, Utils.OBDELIXXlReceiverWindowCaption, "",
                (int)SubclassMessages.msgObdelixCommand, (IntPtr)CommandNotifyHostActivated, msg.hWnd, true);

            var wParam = (int)msg.wParam;
            // The low word of WM_ACTIVATE's wParam is the activation state and the high word is
            // the minimized flag; the branch runs only when the window is activated and not
            // minimized.
            int activation = wParam & 0xFFFF;
            int minimized = wParam >> 16;
            if (activation != 0 && minimized == 0)
            {
              if (ActiveControl != IntPtr.Zero)
              {
                // #1115: Excel2013 introduced a new control (class name XLDESK) and changed a structure of the host windows
                IntPtr parent = msg.hWnd; // Excel+
                // for Excel2013+ parent windows: XLMAIN(...)-> NetUIHWND-> XLDESK(the TB_Add-ed control) -> XLDESK(the form)
                //  so, the direct parent of ActiveControl (i.e., XLDESK) is not the main window
                //  so, we need to find ancestor that is the main window
                if (fParent.HostVersion >= OBDELIXHostVersion.v2013)
                {
                  // Excel uses additional controls (see also the KeyPress hook)! The OBDELIXFormControlKeyPress messages should be sent
                  // to an OBDELIX control that is registered with TBAdd (ObdelixWnd will resend the message to an appropriate control)
                  parent = WindowsAPI.GetParent(ActiveControl);
                  // The walk stops at the main window, or at a zero parent once the top of the
                  // chain is reached; if the main window is never met, no message is posted.
                  while (parent != msg.hWnd && parent.ToInt32() > 0)
                    parent = WindowsAPI.GetParent(parent);
                }
                if (parent == msg.hWnd) // #1112 should be satisfied
                  WindowsAPI.PostMessage(ActiveControl, (int)SubclassMessages.msgObdelixCommand, (IntPtr)CommandControlKeyPress, IntPtr.Zero);
                // ActiveControl is cleared in both cases, so the stored form is restored at most
                // once per deactivation.
                ActiveControl = IntPtr.Zero;
              }
            }
            else
            {
              // On deactivation, the form owning the last focused window is remembered in
              // ActiveControl so it can be refocused when the main window is activated again.
              if (Utils.IsObdelixFormHandle(ActiveFocus, ref FormHandle))
                ActiveControl = FormHandle;
            }
          }
          break;

        case WM_PARENTNOTIFY:
          // For WM_PARENTNOTIFY, the low word of wParam carries the child event, so it is
          // truncated to short before being compared with the mouse-button messages.
          switch ((short)(int)msg.wParam)
          {
            case Constants.WM_LBUTTONDOWN:
            case WM_MBUTTONDOWN:
            case WM_RBUTTONDOWN:
              // Focus is moved only while one of the add-in's forms holds focus and the click
              // lands in the desktop area; the parent must be visible, because SetFocus on a
              // hidden window would not activate it.
              if (fParent.FocusedForm != IntPtr.Zero)
              {
                if (WindowsAPI.GetClassName(msg.hWnd) == XLAPIWindows.CLASS_XLDESK)
                {
                  // BUG 383 - Excel2013
                  // clicking in host does not set window into active state
                  // This workes for ListBox non-modal. Form becomes active again after 'refreshing'.
                  var parent = WindowsAPI.GetParent(msg.hWnd);
                  if (WindowsAPI.IsWindowVisible(parent))
                    WindowsAPI.SetFocus(parent);
                }
              }
              break;
          }
          break;
      }
    }

    #endregion
  }
  #endregion

  #region ADXXLHook

  internal class ADXXLHook : OBDELIXCustomHostHook
  {
    #region Event handling
    private ObdelixXLCellEventHandler FBeforeCellEdit;
    private ObdelixXLCellEventHandler FAfterCellEdit;

    public event ObdelixXLCellEventHandler BeforeCellEdit
    {
      [MethodImpl(MethodImplOptions.Synchronized)]
      add { FBeforeCellEdit += value; }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove { FBeforeCellEdit -= value; }
    }

    public event ObdelixXLCellEventHandler AfterCellEdit
    {
      [MethodImpl(MethodImplOptions.Synchronized)]
      add { FAfterCellEdit += value; }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove { FAfterCellEdit -= value; }
    }

    #endregion

    #region Properties

    internal IntPtr ReceiverHandle
    {
      get { return receiverHandle; }
    }

    internal bool Excel2Refresh
    {
      get
      {
        // Hosts from v2007 through v2010 always report true here, whatever value was set.
        bool XL2RefreshWorkAround = (hostVersion >= OBDELIXHostVersion.v2007) && (hostVersion <= OBDELIXHostVersion.v2010); // SD116527
        return excel2Refresh || XL2RefreshWorkAround;
      }
      set { excel2Refresh = value; }
    }

    internal bool UseChildActivate
    {
      get { return useChildActivate; }
      set { useChildActivate = value; }
    }

    /// <summary>
    /// WM_MOUSEACTIVATE of a clicked window: before the window handles it (fromRetHook false) the
    /// add-in form under the click is noted; after it (true) Excel has activated its own window and
    /// taken the focus, so the form is asked to focus the clicked control again. This is done for a
    /// form that did not hold the focus, or for any when UseChildActivate is set.
    /// </summary>
    internal void MouseActivate(IntPtr hWnd, bool fromRetHook)
    {
      if (!fromRetHook)
      {
        // The message climbs to the parents of the clicked window; the first (innermost) one counts.
        if (activatingControl == IntPtr.Zero && Utils.IsObdelixFormHandle(hWnd, ref activatingForm))
          activatingControl = hWnd;
      }
      else if (hWnd == activatingControl)
      {
        if (useChildActivate || FocusedForm != activatingForm)
          SubclassMessages.msgObdelixCommand.PostMessage(activatingForm, (IntPtr)OBDELIXForm.CommandControlKeyPress, hWnd);
        ResetActiveForm();
      }
    }

    internal void ResetActiveForm()
    {
      activatingForm = IntPtr.Zero;
      activatingControl = IntPtr.Zero;
    }

    #endregion

    #region Fields

    private IntPtr hostHandle = IntPtr.Zero;
    /// <summary>
    /// The handle of the window whose refresh is in progress.
    /// </summary>
    private IntPtr refreshingWindow = IntPtr.Zero;
    private bool excel2Refresh = false;
    private bool useChildActivate = false;
    private IntPtr activatingForm = IntPtr.Zero;
    private IntPtr activatingControl = IntPtr.Zero;

    private IntPtr receiverHandle = IntPtr.Zero;

    #endregion

    #region Constructor

    /// <summary>
    /// Constructor of ADXXLHook class.
    /// </summary>
    /// <param name="AHostVersion">
    ///   <para>This parameter can have one of the following values:</para>
    ///   <list type="bullet">
    ///     <item><description>v2000 - Excel 2000</description></item>
    ///     <item><description>v2002 - Excel 2002</description></item>
    ///     <item><description>v2003 - Excel 2003</description></item>
    ///     <item><description>v2007 - Excel 2007</description></item>
    ///   </list>
    /// </param>
    /// <param name="AHostHandle">The host window handle.</param>
    public ADXXLHook(int AHostVersion, IntPtr AHostHandle, IntPtr rcvHandle)
    {
      receiverHandle = rcvHandle;
      hostHandle = AHostHandle;
      hostVersion = (OBDELIXHostVersion)AHostVersion;
      hostType = OBDELIXHostType.Excel;

      // Each hook is created only when its registry switch does not disable it; EnableHooks can
      // create it later.
      if (!RegistrySettings.DisableWndProcHook)
        messageHook = new ADXXLMessageHook(AHostHandle, this);
      if (!RegistrySettings.DisableRetWndProcHook)
        messageRetHook = new ADXXLMessageRetHook(this);
      if (!RegistrySettings.DisableGetMessageHook)
        getMessageHook = new ADXXLGetMessageHook(this);
      if (!RegistrySettings.DisableKeyboardHook)
        keyboardHook = new ADXXLKeyboardHook(AHostHandle, this);

    }

    #endregion

    #region Internal Methods

    internal void DoBeforeCellEdit()
    {
      if (FBeforeCellEdit != null)
        FBeforeCellEdit();
    }

    internal void DoAfterCellEdit()
    {
      if (FAfterCellEdit != null)
        FAfterCellEdit();
    }

    #endregion

    #region Overriden Methods

    internal override void EnableHooks(OBDELIXEnabledHooks hookID, bool enable)
    {
      if (enable)
      {
        switch (hookID)
        {
          case OBDELIXEnabledHooks.keyboard:
            if (keyboardHook == null)
              keyboardHook = new ADXXLKeyboardHook(hostHandle, this);
            break;
          case OBDELIXEnabledHooks.callWndProc:
            if (messageHook == null)
              messageHook = new ADXXLMessageHook(IntPtr.Zero, this);
            break;
          case OBDELIXEnabledHooks.retWndProc:
            if (messageRetHook == null)
              messageRetHook = new ADXXLMessageRetHook(this);
            break;
          case OBDELIXEnabledHooks.getMessage:
            if (getMessageHook == null)
              getMessageHook = new ADXXLGetMessageHook(this);
            break;
        }
      }
      else
        base.EnableHooks(hookID, enable);
    }

    #endregion

    #region Properties

    internal IntPtr RefreshingWindow
    {
      get { return refreshingWindow; }
      set { refreshingWindow = value; }
    }
    #endregion
  }
  #endregion
}
