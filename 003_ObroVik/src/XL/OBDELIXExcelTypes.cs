using System;
using System.Windows.Forms;
using ObroVik.Extensions;

namespace ObroVik.XL
{
    #region Enums

    /// <summary>
    /// The side of the Excel window where a task pane is shown.
    /// </summary>
    public enum OBDELIXExcelTaskPanePosition { Unknown = 0, Left = 1, Top = 2, Right = 3, Bottom = 4 }

    /// <summary>
    /// The sides a task pane can be dragged to; values combine.
    /// </summary>
    [Flags]
    public enum OBDELIXExcelAllowedDropPositions { Unknown = 0, Left = 1, Top = 2, Right = 4, Bottom = 8 }

    /// <summary>
    /// The splitter between a task pane and the Excel window.
    /// </summary>
    public enum OBDELIXExcelSplitter { Standard = 1 }

    /// <summary>
    /// The state of a region; the values line up with the internal region states.
    /// </summary>
    public enum OBDELIXRegionState { Hidden = 0, Normal = 1, Minimized = 2 }

    /// <summary>
    /// The frame of a region; the values line up with the internal border styles.
    /// </summary>
    public enum OBDELIXRegionBorderStyle { FixedSingle = 1 }

    public enum OBDELIXExcelVisualStyle { Office2007Plus = 0 }

    // Office major versions; the shared values equal those of OBDELIXHostVersion.
    internal enum OBDELIXExcelVersion { vUnknown = 0, v2000 = 9, v2002 = 10, v2003 = 11, v2007 = 12, v2007WPS = 13, v2010 = 14, v2013 = 15, v2016 = 16, v16100 = 16100 }

    /// <summary>
    /// Where a key filtered by OBDELIXKeyFilter goes.
    /// </summary>
    public enum OBDELIXKeyFilterAction { SendToTaskPane, SendToExcel }

    public enum AuditKeyState { csReleased, csPressed }

    #endregion

    #region OBDELIXKeyInfo
    internal struct OBDELIXKeyInfo
    {
        internal bool Alt, Control, Shift;
        internal Keys KeyCode;
        internal int KeyValue;
        internal AuditKeyState State;
    }
    #endregion

    #region Attributes

    /// <summary>
    /// Marks the members the visual designer edits.
    /// </summary>
    [AttributeUsage(AttributeTargets.All)]
    internal sealed class SupportedInVisualDesignerAttribute : Attribute
    {
    }

    /// <summary>
    /// Names the toolbox icons of a component.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class)]
    internal sealed class OBDELIXToolBoxItemAttribute : Attribute
    {
        internal readonly Type ItemType;
        internal readonly string Icon;
        internal readonly string Icon11;

        internal OBDELIXToolBoxItemAttribute(Type type, string icon, string icon11)
        {
            ItemType = type;
            Icon = icon;
            Icon11 = icon11;
        }
    }

    #endregion

    #region Delegates

    public delegate void OBDELIXInitializeEventHandler(object sender, OBDELIXInitializeEventArgs e);
    public delegate void OBDELIXBeforeTaskPaneInstanceCreateEventHandler(object sender, OBDELIXBeforeTaskPaneInstanceCreateEventArgs e);
    public delegate void OBDELIXErrorEventHandler(object sender, OBDELIXErrorEventArgs e);

    #endregion

    #region OBDELIXExcelTaskPanesManager's event arg classes

    /// <summary>
    /// Parameters of the OBDELIXInitialize event.
    /// </summary>
    public class OBDELIXInitializeEventArgs : System.EventArgs, IDisposable
    {
        internal OBDELIXInitializeEventArgs()
        {
        }
        void IDisposable.Dispose()
        {
        }
    }

    /// <summary>
    /// Parameters of the OBDELIXBeforeTaskPaneInstanceCreate event.
    /// 
    /// Cancel prevents the instance; TaskPaneClassType creates that type instead of TaskPaneClassName.
    /// </summary>
    public class OBDELIXBeforeTaskPaneInstanceCreateEventArgs : System.EventArgs, IDisposable
    {
        private OBDELIXExcelTaskPanesCollectionItem item = null;
        private bool cancel = false;
        private Type taskPaneClassType = null;

        internal OBDELIXBeforeTaskPaneInstanceCreateEventArgs(OBDELIXExcelTaskPanesCollectionItem item)
        {
            this.item = item;
        }

        /// <summary>
        /// The item whose task pane is about to be created.
        /// </summary>
        public OBDELIXExcelTaskPanesCollectionItem Item
        {
            get { return item; }
        }

        public bool Cancel
        {
            get { return cancel; }
            set { cancel = value; }
        }

        public Type TaskPaneClassType
        {
            get { return taskPaneClassType; }
            set { taskPaneClassType = value; }
        }

        void IDisposable.Dispose()
        {
            item = null;
        }
    }

    /// <summary>
    /// Parameters of the OBDELIXError event. Handled skips the default error handling.
    /// </summary>
    public class OBDELIXErrorEventArgs : System.EventArgs, IDisposable
    {
        private Exception exception = null;
        private bool handled = false;

        internal OBDELIXErrorEventArgs(Exception e)
        {
            exception = e;
        }

        public Exception Exception
        {
            get { return exception; }
        }

        public bool Handled
        {
            get { return handled; }
            set { handled = value; }
        }

        void IDisposable.Dispose()
        {
            exception = null;
        }
    }

    #endregion

    #region ExcelContextArgs

    /// <summary>
    /// The Excel window panes are shown in: the active workbook window in MDI mode, the main
    /// window otherwise.
    /// </summary>
    internal sealed class ExcelContextArgs : IDisposable
    {
        private IntPtr hostHandle = IntPtr.Zero;

        internal ExcelContextArgs(OBDELIXExcelTaskPanesManager manager)
        {
            if (manager.IsMDI)
                hostHandle = manager.GetExcelActiveWindowHandle();
            if (hostHandle == IntPtr.Zero)
                hostHandle = manager.HostHandle;
        }

        internal IntPtr HostHandle
        {
            get { return hostHandle; }
            set { hostHandle = value; }
        }

        public void Dispose()
        {
            hostHandle = IntPtr.Zero;
        }
    }

    #endregion
}
