using System;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.Win32;
using ObroVik.XL;

namespace ObroVik.Extensions
{
	#region Utils
	internal static class Utils
	{
		#region Constants
		/// <summary>
		/// The caption of the manager's receiver window, by which the hooks find it on the desktop.
		/// </summary>
		internal const string OBDELIXXlReceiverWindowCaption = "OBDELIXXlReceiverWindowCaption";

		private const int RDW_INVALIDATE = 0x1, RDW_ERASE = 0x4, RDW_ALLCHILDREN = 0x80, RDW_UPDATENOW = 0x100, RDW_FRAME = 0x400;
		#endregion Constants

		[System.Runtime.InteropServices.DllImport("user32.dll")]
		private static extern bool RedrawWindow(IntPtr hWnd, IntPtr rcUpdate, IntPtr hrgnUpdate, int flags);

		#region Forms
		/// <summary>
		/// True when hWnd is one of the add-in's forms or lies inside one; formHandle gets the form.
		/// </summary>
		internal static bool IsObdelixFormHandle(IntPtr hWnd, ref IntPtr formHandle)
		{
			OBDELIXForm form = GetObdelixForm(hWnd);
			if (form == null)
				return false;
			formHandle = form.Handle;
			return true;
		}

		/// <summary>
		/// True when hWnd belongs to a control (or the form itself) of one of the add-in's forms;
		/// control gets the control of that window.
		/// </summary>
		internal static bool IsObdelixFormControl(IntPtr hWnd, ref Control control)
		{
			if (GetObdelixForm(hWnd) == null)
				return false;
			control = Control.FromChildHandle(hWnd);
			return true;
		}

		private static OBDELIXForm GetObdelixForm(IntPtr hWnd)
		{
			if (hWnd == IntPtr.Zero)
				return null;
			// The embedded forms have a host window as parent, so the walk follows the controls'
			// own parents only.
			Control control = Control.FromChildHandle(hWnd);
			while (control != null && !(control is OBDELIXForm))
				control = control.Parent;
			return control as OBDELIXForm;
		}
		#endregion Forms

		#region Window search
		/// <summary>
		/// The first child of parent (or, when recursive, any descendant) with the given caption and
		/// class; an empty caption or class matches any.
		/// </summary>
		internal static IntPtr FindAnyChildWindow(IntPtr parent, string caption, string className, bool recursive)
		{
			return FindWindow(parent, caption, className, String.Empty, recursive, 0, false);
		}

		/// <summary>
		/// As FindAnyChildWindow, but the window's parent must also be of class parentClass (empty
		/// matches any).
		/// </summary>
		internal static IntPtr FindChildWindow(IntPtr parent, string caption, string className, string parentClass, bool recursive)
		{
			return FindWindow(parent, caption, className, parentClass, recursive, 0, false);
		}

		internal static IntPtr FindChildWindowWithControlID(IntPtr parent, string caption, string className, string parentClass, bool recursive, int controlId)
		{
			return FindWindow(parent, caption, className, parentClass, recursive, controlId, true);
		}

		/// <summary>
		/// Sends the message to every child of parent after childAfter (and, when recursive, to every
		/// descendant) with the given caption and class.
		/// </summary>
		internal static void SendMessageFindWindows(IntPtr parent, IntPtr childAfter, string caption, string className, int msg, IntPtr wParam, IntPtr lParam, bool recursive)
		{
			IntPtr child = childAfter == IntPtr.Zero ? WindowsAPI.GetWindow(parent, WindowsAPI.GW_CHILD) : WindowsAPI.GetWindow(childAfter, WindowsAPI.GW_HWNDNEXT);
			while (child != IntPtr.Zero)
			{
				if (IsMatch(child, caption, className))
					WindowsAPI.SendMessage(child, msg, wParam, lParam);
				if (recursive)
					SendMessageFindWindows(child, IntPtr.Zero, caption, className, msg, wParam, lParam, true);
				child = WindowsAPI.GetWindow(child, WindowsAPI.GW_HWNDNEXT);
			}
		}

		private static IntPtr FindWindow(IntPtr parent, string caption, string className, string parentClass, bool recursive, int controlId, bool checkId)
		{
			IntPtr child = WindowsAPI.GetWindow(parent, WindowsAPI.GW_CHILD);
			bool parentMatch = String.IsNullOrEmpty(parentClass) || WindowsAPI.GetClassName(parent) == parentClass;
			while (child != IntPtr.Zero)
			{
				if (parentMatch && IsMatch(child, caption, className) &&
					(!checkId || (int)(long)WindowsAPI.GetWindowLongCheckUnicode(child, WindowsAPI.GWL_ID) == controlId))
					return child;
				if (recursive)
				{
					IntPtr found = FindWindow(child, caption, className, parentClass, true, controlId, checkId);
					if (found != IntPtr.Zero)
						return found;
				}
				child = WindowsAPI.GetWindow(child, WindowsAPI.GW_HWNDNEXT);
			}
			return IntPtr.Zero;
		}

		private static bool IsMatch(IntPtr hWnd, string caption, string className)
		{
			return (String.IsNullOrEmpty(className) || WindowsAPI.GetClassName(hWnd) == className) &&
				(String.IsNullOrEmpty(caption) || WindowsAPI.GetWindowText(hWnd) == caption);
		}

		internal static string GetWindowClassName(IntPtr hWnd)
		{
			return WindowsAPI.GetClassName(hWnd);
		}

		/// <summary>
		/// The window of the host where a pane of the item type is embedded. From the desktop it is
		/// the host's main window of this process (XLMAIN, the topmost one first); inside a main
		/// window it is the workbook area (XLDESK) or, for XLMain7, the workbook window (EXCEL7) in it.
		/// </summary>
		internal static IntPtr GetAppWindowHandle(int hostVersion, ObdelixItemType itemType, IntPtr hostHandle)
		{
			if (hostHandle == WindowsAPI.GetDesktopWindow())
			{
				uint processId = WindowsAPI.GetCurrentProcessId();
				uint windowProcessId;
				IntPtr main = WindowsAPI.GetWindow(hostHandle, WindowsAPI.GW_CHILD);
				while (main != IntPtr.Zero)
				{
					WindowsAPI.GetWindowThreadProcessId(main, out windowProcessId);
					if (windowProcessId == processId && WindowsAPI.GetClassName(main) == XLAPIWindows.CLASS_XLMAIN)
						return main;
					main = WindowsAPI.GetWindow(main, WindowsAPI.GW_HWNDNEXT);
				}
				return IntPtr.Zero;
			}
			IntPtr desk = FindAnyChildWindow(hostHandle, String.Empty, XLAPIWindows.CLASS_XLDESK, false);
			// The workbook windows have their own main window from 2013 on; before, XLDESK holds them all.
			if (itemType == ObdelixItemType.XLMain7 && desk != IntPtr.Zero && hostVersion >= (int)OBDELIXHostVersion.v2013)
				return FindAnyChildWindow(desk, String.Empty, XLAPIWindows.CLASS_EXCEL7, false);
			return desk;
		}

		internal static void PaintAll(IntPtr hWnd)
		{
			RedrawWindow(hWnd, IntPtr.Zero, IntPtr.Zero, RDW_INVALIDATE | RDW_ERASE | RDW_ALLCHILDREN | RDW_UPDATENOW | RDW_FRAME);
		}
		#endregion Window search

		#region Registry
		/// <summary>
		/// The integer value name of key, or defaultValue when the key or the value is missing.
		/// </summary>
		internal static int RegGetValue(RegistryKey key, string name, int defaultValue)
		{
			if (key == null)
				return defaultValue;
			return Convert.ToInt32(key.GetValue(name, defaultValue));
		}
		#endregion Registry
	}
	#endregion Utils

	#region Globals
	internal static class Globals
	{
		internal const string ADXXLForm = "ADXXLForm";

		internal static bool CompareOBDELIXStrings(string a, string b)
		{
			return String.Compare(a, b, StringComparison.OrdinalIgnoreCase) == 0;
		}

		internal static int IndexOfOBDELIXString(string s, string value)
		{
			return s.IndexOf(value, StringComparison.OrdinalIgnoreCase);
		}

		internal static string ProductVersionAndPackage()
		{
			AssemblyName name = typeof(Globals).Assembly.GetName();
			return String.Format("{0} {1}, CLR {2}", name.Name, name.Version, Environment.Version);
		}
	}
	#endregion Globals

	#region AddinModuleWrapper
	/// <summary>
	/// What the framework reads of the add-in module that owns the manager.
	/// </summary>
	internal static class AddinModuleWrapper
	{
		internal static string GetAddinName(object addinModule)
		{
			OBDELIXAddinModule module = addinModule as OBDELIXAddinModule;
			return module != null ? module.AddinName : null;
		}

		/// <summary>
		/// The add-in's key under HKEY_CURRENT_USER (created when missing), or null when the module
		/// names none. The caller closes it.
		/// </summary>
		internal static RegistryKey GetRegistryKey(object addinModule)
		{
			string keyName = GetRegistryKeyName(addinModule);
			if (String.IsNullOrEmpty(keyName))
				return null;
			return Registry.CurrentUser.CreateSubKey(keyName);
		}

		internal static string GetRegistryKeyName(object addinModule)
		{
			OBDELIXAddinModule module = addinModule as OBDELIXAddinModule;
			return module != null ? module.RegistryKey : null;
		}
	}
	#endregion AddinModuleWrapper

	#region RegistrySettings
	/// <summary>
	/// Switches read from the add-in's registry key (DWORD values, non-zero means on) that turn
	/// single hooks off.
	/// </summary>
	internal static class RegistrySettings
	{
		#region Fields
		private static bool fDisableKeyboardHook = false;
		private static bool fDisableWndProcHook = false;
		private static bool fDisableRetWndProcHook = false;
		private static bool fDisableGetMessageHook = false;
		#endregion Fields

		internal static bool DisableKeyboardHook { get { return fDisableKeyboardHook; } }
		internal static bool DisableWndProcHook { get { return fDisableWndProcHook; } }
		internal static bool DisableRetWndProcHook { get { return fDisableRetWndProcHook; } }
		internal static bool DisableGetMessageHook { get { return fDisableGetMessageHook; } }

		internal static void Load(string registryKeyName)
		{
			RegistryKey key = String.IsNullOrEmpty(registryKeyName) ? null : Registry.CurrentUser.OpenSubKey(registryKeyName);
			try
			{
				fDisableKeyboardHook = Utils.RegGetValue(key, "DisableKeyboardHook", 0) != 0;
				fDisableWndProcHook = Utils.RegGetValue(key, "DisableWndProcHook", 0) != 0;
				fDisableRetWndProcHook = Utils.RegGetValue(key, "DisableRetWndProcHook", 0) != 0;
				fDisableGetMessageHook = Utils.RegGetValue(key, "DisableGetMessageHook", 0) != 0;
			}
			finally
			{
				if (key != null)
					key.Close();
			}
			Log.AddSystemInfo(String.Format("Disabled hooks: keyboard {0}, wndproc {1}, retwndproc {2}, getmessage {3}",
				fDisableKeyboardHook, fDisableWndProcHook, fDisableRetWndProcHook, fDisableGetMessageHook));
		}
	}
	#endregion RegistrySettings
}
