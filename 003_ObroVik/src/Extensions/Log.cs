using System;
using System.IO;

namespace ObroVik.Extensions
{
	#region Log
	/// <summary>
	/// The add-in's log: one line per entry, with time, kind and the indentation of the open
	/// sections, appended to "AddinName.log" in the user's temporary folder.
	/// </summary>
	internal static class Log
	{
		#region Fields
		private const string DefaultName = "ObroVik";
		private static readonly object fLock = new object();
		private static string fAddinName = DefaultName;
		private static int fIndent = 0;
		#endregion Fields

		/// <summary>
		/// Names the log file; an empty name keeps the framework's own.
		/// </summary>
		internal static string AddinName
		{
			get { return fAddinName; }
			set { fAddinName = String.IsNullOrEmpty(value) ? DefaultName : value; }
		}

		internal static string FileName
		{
			get { return Path.Combine(Path.GetTempPath(), fAddinName + ".log"); }
		}

		internal static void AddMessage(string message)
		{
			Write("Message", message);
		}

		internal static void AddWarning(string message)
		{
			Write("Warning", message);
		}

		internal static void AddSystemInfo(string message)
		{
			Write("Info", message);
		}

		internal static void AddException(string message, string location)
		{
			Write("Error", String.IsNullOrEmpty(location) ? message : location + ": " + message);
		}

		internal static void Indent(int delta)
		{
			lock (fLock)
				fIndent = Math.Max(0, fIndent + delta);
		}

		private static void Write(string kind, string text)
		{
			lock (fLock)
			{
				try
				{
					File.AppendAllText(FileName, String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1,-7} {2}{3}{4}",
						DateTime.Now, kind, new string(' ', fIndent * 2), text, Environment.NewLine));
				}
				catch (IOException)
				{
					// A log file held by another process loses the line; the add-in goes on.
				}
			}
		}
	}
	#endregion Log

	#region LogIndent
	/// <summary>
	/// Marks a section of the log: the entries written until Dispose are indented under its name.
	/// </summary>
	internal sealed class LogIndent : IDisposable
	{
		private string fSection;

		internal LogIndent(string section)
		{
			fSection = section;
			Log.AddMessage(section + " {");
			Log.Indent(1);
		}

		public void Dispose()
		{
			Log.Indent(-1);
			Log.AddMessage("} " + fSection);
		}
	}
	#endregion LogIndent

	#region OBDELIXEventRaising
	internal enum EventOptions { LockRegionState }

	/// <summary>
	/// Marks in the log the raising of one of the framework's events to the add-in's handlers.
	/// </summary>
	internal sealed class OBDELIXEventRaising : IDisposable
	{
		private LogIndent fIndent;

		internal OBDELIXEventRaising(string eventName, EventOptions options)
		{
			fIndent = new LogIndent(String.Format("Raise {0} ({1})", eventName, options));
		}

		public void Dispose()
		{
			fIndent.Dispose();
		}
	}
	#endregion OBDELIXEventRaising
}
