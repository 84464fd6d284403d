using System;

namespace ObroVik.Extensions
{
	#region ExceptionManager
	/// <summary>
	/// Where the framework hands the errors it catches. The host-specific manager set as Instance
	/// passes them on to the add-in; without one they go to the default handling.
	/// </summary>
	internal class ExceptionManager
	{
		internal static ExceptionManager Instance { get; set; }

		internal static void ProcessError(Exception e, object sender, string whereHappened)
		{
			ExceptionManager instance = Instance;
			if (instance != null)
				instance.DoProcessError(e, sender, whereHappened);
			else
				OBDELIXExceptionManager.DoError(e, sender, whereHappened);
		}

		internal virtual void DoProcessError(Exception e, object sender, string whereHappened)
		{
			OBDELIXExceptionManager.DoError(e, sender, whereHappened);
		}

		public virtual void Dispose()
		{
			if (Instance == this)
				Instance = null;
		}
	}
	#endregion ExceptionManager

	#region OBDELIXExceptionManager
	/// <summary>
	/// The default handling of an error no handler took: it goes to the add-in's log with its
	/// source and stack.
	/// </summary>
	internal static class OBDELIXExceptionManager
	{
		internal static void DoError(Exception e, object sender, string whereHappened)
		{
			Log.AddException(String.Format("{0} (sender {1}){2}{3}", e.Message,
				sender != null ? sender.GetType().FullName : "none", Environment.NewLine, e), whereHappened);
		}
	}
	#endregion OBDELIXExceptionManager
}
