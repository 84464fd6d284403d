using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Windows.Forms;

namespace ObroVik.Extensions
{
	#region ConnectionPointConnector

	/// <summary>
	/// Connects an event sink to the connection point of a source for one interface, until Dispose.
	/// </summary>
	internal class ConnectionPointConnector
	{
		#region Fields
		private IConnectionPoint connectionPoint = null;
		private int cookie = 0;
		#endregion Fields

		#region Ctor
		internal ConnectionPointConnector(object sink, object source, Guid iid)
		{
			IConnectionPointContainer container = (IConnectionPointContainer)source;
			container.FindConnectionPoint(ref iid, out connectionPoint);
			connectionPoint.Advise(sink, out cookie);
		}
		#endregion Ctor

		#region Methods
		public void Dispose()
		{
			if (connectionPoint != null)
			{
				try
				{
					connectionPoint.Unadvise(cookie);
				}
				finally
				{
					if (Marshal.IsComObject(connectionPoint))
						Marshal.ReleaseComObject(connectionPoint);
					connectionPoint = null;
				}
			}
		}
		#endregion Methods
	}

	#endregion ConnectionPointConnector

	#region ADXXReceiverWindow

	/// <summary>
	/// Hidden top-level window with a known caption, so hooks find it and post their private
	/// messages to it; each message goes to the handler that was added for it.
	/// </summary>
	internal class ADXXReceiverWindow : Control
	{
		#region Fields
		private string caption;
		private List<ObdelixMessageReceiver> receivers = new List<ObdelixMessageReceiver>();
		#endregion Fields

		#region Ctor
		internal ADXXReceiverWindow(string caption)
		{
			this.caption = caption;
			Visible = false;
			CreateHandle();
		}
		#endregion Ctor

		#region Methods
		// A top-level window (no parent, no child style) that is never shown; FindWindow-style
		// searches among the desktop's children find it by its caption.
		protected override CreateParams CreateParams
		{
			get
			{
				CreateParams cp = base.CreateParams;
				cp.Caption = caption;
				cp.Style = 0;
				cp.ExStyle = 0;
				cp.Parent = IntPtr.Zero;
				return cp;
			}
		}

		internal void AddMessage(ObdelixMessageReceiver receiver)
		{
			receivers.Add(receiver);
		}

		protected override void WndProc(ref Message m)
		{
			foreach (ObdelixMessageReceiver receiver in receivers)
			{
				if (receiver.Message == m.Msg)
				{
					try
					{
						m.Result = receiver.Handler(m.WParam, m.LParam);
					}
					catch (Exception ex)
					{
						// Errors of a handler must not reach the native message loop.
						ExceptionManager.ProcessError(ex, this, "ADXXReceiverWindow.WndProc");
					}
					return;
				}
			}
			base.WndProc(ref m);
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing)
				receivers.Clear();
			base.Dispose(disposing);
		}
		#endregion Methods
	}

	#endregion ADXXReceiverWindow

	#region ObdelixAppWindowBehaviour

	/// <summary>
	/// The host specific behaviour of application windows; one per process.
	/// </summary>
	internal class ObdelixAppWindowBehaviour
	{
		private static ObdelixAppWindowBehaviour singleton = null;

		internal static ObdelixAppWindowBehaviour Singleton
		{
			get { return singleton; }
			set { singleton = value; }
		}

		internal static void DisposeSingleton()
		{
			singleton = null;
		}
	}

	#endregion ObdelixAppWindowBehaviour
}
