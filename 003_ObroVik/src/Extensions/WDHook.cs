#region

using System;
using System.Drawing;
using System.Windows.Forms;

#endregion

namespace ObroVik.Extensions
{
  #region ADXWDKeyboardHook class

  internal class ADXWDKeyboardHook : OBDELIXKeyboardHook
  {
    #region Constructor

    /// <summary>
    /// Constructor of ADXWDKeyboardHook class.
    /// </summary>
    /// <param name="parent">The ADXWDHook instance.</param>
    public ADXWDKeyboardHook(ADXWDHook parent)
    {
      fParent = parent;
    }
    #endregion
  }

  #endregion

  #region ADXWDMessageRetHook class

  internal class ADXWDMessageRetHook : OBDELIXMessageRetHook
  {
    #region Constants

    private const int MA_ACTIVATEANDEAT = 2;

    #endregion

    #region Fields

    ADXWDHook fParent = null;

    #endregion

    #region Constructor

    /// <summary>
    /// Constructor of ADXWDMessageRetHook class.
    /// </summary>
    /// <param name="parent">The ADXWDHook instance.</param> 
    public ADXWDMessageRetHook(ADXWDHook parent)
    {
      fParent = parent;
    }

    #endregion

    #region Protected Methods

    /// <summary>
    /// This method is called every time when the DefaultHook member function of the OBDELIXHook class is called.
    /// </summary>
    /// <param name="wParam">The value that is wParam argument of a hook call.</param>
    /// <param name="message">The CWPRETSTRUCT structure which parameters are to be processed.</param>
    /// <remarks>Use this method to process some windows messages posted to the hook.</remarks>
    protected override void DefaultHandler(IntPtr wParam, ref WindowsAPI.CWPRETSTRUCT message)
    {
      switch (message.message)
      {
        // bug #466: PowerPoint 2003. When a form is shown non-modally, and then the host's main window is clicked,
        // the win32 app is activated, and the OBDELIX form becomes inactive; MSDN: hwnd receives the WM_MOUSEACTIVATE message
        // because the cursor was in an inactive window and the mouse was pressed. Returning zero allows the activation 
        // to proceed without discarding the mouse event
        case Constants.WM_MOUSEACTIVATE:
          // This acts only when the window procedure returned MA_ACTIVATEANDEAT, meaning the click
          // that activated the window was swallowed; a left-button-down is then posted again so
          // the host still sees the click.
          if (message.result == MA_ACTIVATEANDEAT)
          { // We will simulate the current behavior because the application is aware of the resulting message. See bug #311.
            // pos of mouse is relative to the top-left corner of main window; here we need relative to the active form
            Point pnt = Control.MousePosition;
            WindowsAPI.RECT rec;
            WindowsAPI.GetWindowRect(message.hWnd, out rec);
            // The screen mouse position is shifted into coordinates relative to the target
            // window's top-left corner.
            pnt.Offset(-rec.Left, -rec.Top);
            //------------- generate Word events
            WindowsAPI.PostMessage(message.hWnd, Constants.WM_LBUTTONDOWN, (IntPtr)Constants.MK_LBUTTON, (IntPtr)(pnt.X + (pnt.Y << 16)));
          }
          break;
      }
    }
    #endregion
  }
  #endregion

  #region ADXWDMessageHook class

  internal class ADXWDMessageHook : OBDELIXMessageHook
  {
    #region Constants

    private const int WM_SYSCOMMAND = 0x0112;
    private const int WM_CAPTURECHANGED = 0x0215;

    #endregion

    #region Fields

    private ADXWDHook fParent;

    protected IntPtr HostHandle = IntPtr.Zero;

    protected IntPtr ActiveControl = IntPtr.Zero;
    protected IntPtr ActiveFocus = IntPtr.Zero;
    protected IntPtr FormHandle = IntPtr.Zero;
    protected IntPtr LastFocus = IntPtr.Zero;
    #endregion

    #region Constructor

    /// <summary>
    /// Constructor of ADXWDMessageHook class.
    /// </summary>
    /// <param name="parent">The ADXWDHook instance.</param>
    public ADXWDMessageHook(ADXWDHook parent)
    {
      fParent = parent;
    }

    #endregion

    #region Protected Methods

    /// <summary>
    /// This method is called every time when the DefaultHook member function of the OBDELIXHook class is called.
    /// </summary>
    /// <param name="currentThread">The host thread.</param>
    /// <param name="message">The CWPSTRUCT structure which parameters are to be processed.</param>
    /// <remarks>Use this method to process some windows messages posted to the hook.</remarks>
    protected override void DefaultHandler(bool currentThread, ref WindowsAPI.CWPSTRUCT message)
    {
      string str;
      IntPtr res = IntPtr.Zero;

      switch (message.message)
      {
        case Constants.WM_SETFOCUS:
          ActiveFocus = message.hWnd;
          if (!Utils.IsObdelixFormHandle(ActiveFocus, ref res))
            fParent.FocusedForm = IntPtr.Zero;
          else
            fParent.FocusedForm = res;
          break;

        case Constants.WM_KILLFOCUS:
          if (fParent.HostVersion == OBDELIXHostVersion.v2007 || fParent.HostVersion == OBDELIXHostVersion.v2010)
          {
            if (WindowsAPI.GetClassName(message.hWnd) == XLAPIWindows.CLASS_NETUIHWND)
            {
              str = WindowsAPI.GetClassName(WindowsAPI.GetParent(message.hWnd));
              if (str == XLAPIWindows.CLASS_NUIPANE)
              {
                fParent.MenuActive = false;
                if (Utils.IsObdelixFormHandle(LastFocus, ref res)) // #638: when overlays are used
                  WindowsAPI.SetFocus(LastFocus);
              }
            }
            else if (WindowsAPI.GetClassName(message.wParam) == XLAPIWindows.CLASS_NETUIHWND)
            {
              str = WindowsAPI.GetClassName(WindowsAPI.GetParent(message.wParam));
              if (str == XLAPIWindows.CLASS_NUIPANE)
              {
                fParent.MenuActive = true;
                LastFocus = message.hWnd;
              }
            }
          }

          if (!Utils.IsObdelixFormHandle(message.wParam, ref res))
            fParent.FocusedForm = IntPtr.Zero;
          else
            fParent.FocusedForm = res;

          break;

        case Constants.WM_ENTERIDLE:
          // These menu-tracking branches depend on the OBDELIXHostVersion values being ordered so
          // that v2003 and every earlier version compare as less than or equal.
          if (fParent.HostVersion <= OBDELIXHostVersion.v2003)
            if (!fParent.MenuActive) // for toolbar btn or toolbar menu
              // bug #478. After a menu item is selected and mouse is moved away, the next WM_CLOSE message   
              // produced for some of Excel Forms owners (see bug #466) is lost in debugs
              // that is why there is no case WM_CLOSE and the code below has been added.
              if (WindowsAPI.GetClassName(message.hWnd) == XLAPIWindows.CLASS_OPUSAPP && ((int)message.wParam) == 2) // mso button is pressed
                fParent.MenuActive = true; // this flag will be reset by the next WM_CAPTURECHANGED message
          break;

        case WM_CAPTURECHANGED:
          // A zero lParam means capture was released with no new owner, which is taken as the
          // command bar menu closing.
          if (fParent.HostVersion <= OBDELIXHostVersion.v2003)
            if (fParent.MenuActive)
              if (WindowsAPI.GetClassName(message.hWnd) == XLAPIWindows.CLASS_MSOCOMMANDBAR && 
                  message.lParam == IntPtr.Zero)
              {
                fParent.MenuActive = false; 
              }
          break;
        case WM_SYSCOMMAND:
          if (fParent.HostVersion <= OBDELIXHostVersion.v2003)
            if (((int)message.wParam) == 0xF100)
              fParent.MenuActive = true;
          break;
      }
    }
    #endregion
  }
  #endregion

  #region ADXWDGetMessageHook class
  internal class ADXWDGetMessageHook : OBDELIXGetMessageHook
  {
    #region Constructor
    /// <summary>
    /// Constructor of ADXWDGetMessageHook class.
    /// </summary>
    /// <param name="parent">The ADXWDHook instance.</param>
    public ADXWDGetMessageHook(ADXWDHook parent)
    {
      fParent = parent;
    }
    #endregion
  }
  #endregion

  #region ADXWDHook class

  internal class ADXWDHook : OBDELIXCustomHostHook
  {

    #region Constructor

    /// <summary>
    /// Constructor of ADXWDHook class.
    /// </summary>
    /// <param name="AHostVersion">This parameter can have one of the following values:
    /// <list type="bullet">
    /// <item><description>v2000 - Word 2000</description></item>
    /// <item><description>v2002 - Word 2002</description></item>
    /// <item><description>v2003 - Word 2003</description></item>
    /// <item><description>v2007 - Word 2007</description></item>
    /// </list>
    /// </param>
    public ADXWDHook(int AHostVersion)
    {
      hostVersion = (OBDELIXHostVersion)AHostVersion;
      hostType = OBDELIXHostType.Word;

      if (!RegistrySettings.DisableWndProcHook)
        messageHook = new ADXWDMessageHook(this);
      if (!RegistrySettings.DisableRetWndProcHook)
        messageRetHook = new ADXWDMessageRetHook(this);
      if (!RegistrySettings.DisableGetMessageHook)
        getMessageHook = new ADXWDGetMessageHook(this);
      if (!RegistrySettings.DisableKeyboardHook)
        keyboardHook = new ADXWDKeyboardHook(this);

    }

    #endregion

    #region Internal Methods

    internal override void EnableHooks(OBDELIXEnabledHooks hookID, bool enable)
    {
      if (enable)
      {
        switch (hookID)
        {
          case OBDELIXEnabledHooks.keyboard:
            if (keyboardHook == null)
              keyboardHook = new ADXWDKeyboardHook(this);
            break;
          case OBDELIXEnabledHooks.callWndProc:
            if (messageHook == null)
              messageHook = new ADXWDMessageHook(this);
            break;
          case OBDELIXEnabledHooks.getMessage:
            if (getMessageHook == null)
              getMessageHook = new ADXWDGetMessageHook(this);
            break;
          case OBDELIXEnabledHooks.retWndProc:
            if (messageRetHook == null)
              messageRetHook = new ADXWDMessageRetHook(this);
            break;
        }
      }
      else
        base.EnableHooks(hookID, enable);
    }
    #endregion
  }
  #endregion
}
