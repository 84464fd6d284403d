/*
 * Defines the form class that a task panes manager embeds into an Excel window, together with the
 * collections that hold its instances. Initialize must come before InitializeForm, which reads the
 * manager and item that Initialize stores. ObdelixXlShow and ObdelixXlHide then show and hide the
 * pane. Hiding saves the pane's size to the registry under its position, and InitializeForm reads
 * it back through the manager. Every pane event goes through Raise, which reports handler errors
 * rather than letting them stop the pane. OBDELIXExcelCachedTaskPanesCollection hides and disposes
 * panes as it removes them, while OBDELIXExcelTaskPaneInstancesCollection is a read-only view over
 * a list it is handed.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Microsoft.Win32;
using ObroVik.Extensions;

namespace ObroVik.XL
{
    #region OBDELIXExcelTaskPane

    /// <summary>
    /// Base class of the forms that an OBDELIXExcelTaskPanesManager embeds in the Excel window.
    /// </summary>
    [ComVisible(false)]
    public class OBDELIXExcelTaskPane : OBDELIXForm
    {
        #region Fields
        /// <summary>
        /// WM_APP starts the Windows range of message numbers left free for an application's own
        /// messages.
        /// </summary>
        private const int WM_APP = 0x8000;
        // The message OBDELIXPostMessage posts to the pane itself
        private const int WM_OBDELIXPOSTMESSAGE = WM_APP + 0x300;

        /// <summary>
        /// The BackColor taken by Initialize; GetBackColor falls back to it when the pane has no
        /// container.
        /// </summary>
        internal Color oldBackColor;
        /// <summary>
        /// Both null until Initialize; Active, GetVisualStyle, IsRegionStateAllowed and
        /// DropToLayout check them before use.
        /// </summary>
        private OBDELIXExcelTaskPanesManager manager = null;
        private OBDELIXExcelTaskPanesCollectionItem item = null;
        /// <summary>
        /// The Excel window the pane belongs to; it is set by InitializeForm or SetHostHandle and
        /// is where keys sent to Excel are posted.
        /// </summary>
        private IntPtr hostHandle = IntPtr.Zero;
        private bool lockVisible = false;
        #endregion

        #region Constructor
        public OBDELIXExcelTaskPane() : base()
        {
        }
        #endregion

        #region Events
        [Description("Occurs before the task pane is shown.")]
        public event EventHandler<OBDELIXBeforeTaskPaneShowEventArgs> OBDELIXBeforeTaskPaneShow;
        [Description("Occurs after the task pane is shown.")]
        public event EventHandler<OBDELIXAfterTaskPaneShowEventArgs> OBDELIXAfterTaskPaneShow;
        [Description("Occurs after the task pane is hidden.")]
        public event EventHandler<OBDELIXAfterTaskPaneHideEventArgs> OBDELIXAfterTaskPaneHide;
        [Description("Occurs when the task pane gets the focus.")]
        public event EventHandler<OBDELIXEnterEventArgs> OBDELIXEnter;
        [Description("Occurs when the task pane loses the focus.")]
        public event EventHandler<OBDELIXLeaveEventArgs> OBDELIXLeave;
        [Description("Occurs when the message posted by OBDELIXPostMessage arrives.")]
        public event EventHandler<OBDELIXPostMessageReceivedEventArgs> OBDELIXPostMessageReceived;
        [Description("Occurs for every key the task pane gets; Action may send it to Excel.")]
        public event EventHandler<OBDELIXKeyFilterEventArgs> OBDELIXKeyFilter;
        [Description("Occurs when the user clicks the close button on the header.")]
        public event EventHandler<OBDELIXCloseButtonClickEventArgs> OBDELIXCloseButtonClick;
        [Description("Occurs before an Excel cell becomes editable.")]
        public event EventHandler<OBDELIXBeforeCellEditEventArgs> OBDELIXBeforeCellEdit;
        [Description("Occurs after the user leaves the edited Excel cell.")]
        public event EventHandler<OBDELIXAfterCellEditEventArgs> OBDELIXAfterCellEdit;
        #endregion

        #region Properties
        internal IntPtr HostHandle
        {
            get { return hostHandle; }
        }

        internal OBDELIXExcelTaskPanesCollectionItem Item
        {
            get { return item; }
        }

        /// <summary>
        /// A pane is active while it belongs to the Excel window that is current for the manager.
        /// </summary>
        internal bool Active
        {
            // False before Initialize, because manager is still null then.
            get { return manager != null && hostHandle == manager.HostHandle; }
        }

        /// <summary>
        /// Set while the pane is being shown or hidden, so property changes made by event handlers
        /// do not show or hide it again.
        /// </summary>
        internal bool LockVisible
        {
            get { return lockVisible; }
        }
        #endregion

        #region Methods
        internal static string GetPositionKey(OBDELIXExcelTaskPanePosition position)
        {
            // The enum member's name, so Left gives "Left"; SavePositionSize appends SizeKeyValue
            // to it to make the registry value name.
            return position.ToString();
        }

        /// <summary>
        /// Posts a message to the pane itself; OBDELIXPostMessageReceived brings it back on the
        /// pane's thread.
        /// </summary>
        public void OBDELIXPostMessage(IntPtr wParam, IntPtr lParam)
        {
            // PostMessage returns at once. Reading Handle creates the window handle if it does not
            // exist yet, and the message is handled later, when the pane's message loop reaches
            // it.
            WindowsAPI.PostMessage(Handle, WM_OBDELIXPOSTMESSAGE, wParam, lParam);
        }

        internal void SetHostHandle(IntPtr hostHandle)
        {
            // Only stores the handle: it changes Active and the target of SendToExcel keys but
            // does not move the pane.
            this.hostHandle = hostHandle;
        }

        internal void Initialize(OBDELIXExcelTaskPanesManager manager, OBDELIXExcelTaskPanesCollectionItem item)
        {
            this.manager = manager;
            this.item = item;
            // BackColor is taken before ObdelixXlShow can apply a theme colour, so it holds the
            // designed colour.
            oldBackColor = BackColor;
        }

        /// <summary>
        /// Takes the window properties and the size saved for the position. The default region
        /// state applies only when no size was ever saved there.
        /// </summary>
        internal void InitializeForm(ExcelContextArgs args, AppWindowProperty awp)
        {
            fAppWindowProperty = awp;
            fSplitterStyle = awp.Splitter;
            hostHandle = args.HostHandle;
            // A saved size above zero wins over the default state. At Right with 250 saved,
            // UserWidth becomes 250 and the region state is left alone; with a size of 0 or less,
            // DefaultRegionState is applied and the size is left untouched.
            int size = manager.GetPositionSize(item.Position);
            if (size > 0)
            {
                if (IsVerticalPosition(item.Position))
                    UserWidth = size;
                else
                    UserHeight = size;
            }
            else
                FormRegion.State = (ObdelixInternalRegionState)item.DefaultRegionState;
            // The splitter size is applied in both cases, after the size or state.
            SetSplitterSize(item.SplitterSize);
        }

        internal void ObdelixXlShow(AppWindowProperty awp, bool activate)
        {
            // Locked for the whole show, so changes made by handlers do not start another show or
            // hide; finally unlocks even if the injection throws.
            lockVisible = true;
            try
            {
                using (OBDELIXBeforeTaskPaneShowEventArgs args = new OBDELIXBeforeTaskPaneShowEventArgs())
                    Raise(OBDELIXBeforeTaskPaneShow, args);
                // Before-show handlers cannot stop the injection, because Raise catches their
                // errors. The theme colour is read after the injection, from the container when
                // there is one.
                ObdelixInject(awp, activate);
                if (item.UseOfficeThemeForBackground)
                    BackColor = GetBackColor();
                using (OBDELIXAfterTaskPaneShowEventArgs args = new OBDELIXAfterTaskPaneShowEventArgs())
                    Raise(OBDELIXAfterTaskPaneShow, args);
            }
            finally
            {
                lockVisible = false;
            }
        }

        internal void ObdelixXlHide(bool remove)
        {
            ObdelixHide(remove);
        }

        internal override void ObdelixHide(bool remove)
        {
            // Injected is read before base.ObdelixHide, so saving and the after-hide event follow
            // the state before hiding; a pane that is not injected is hidden with neither.
            bool wasInjected = Injected;
            lockVisible = true;
            try
            {
                // The size is saved before the base hide runs, while the pane is still injected.
                if (wasInjected)
                    SavePositionSize();
                base.ObdelixHide(remove);
                if (wasInjected)
                    using (OBDELIXAfterTaskPaneHideEventArgs args = new OBDELIXAfterTaskPaneHideEventArgs())
                        Raise(OBDELIXAfterTaskPaneHide, args);
            }
            finally
            {
                lockVisible = false;
            }
        }

        internal void SetSplitterSize(int size)
        {
            // The collapsed splitter is 2 deeper than the normal one, so a size of 4 gives 4 and
            // 6. The region is refreshed so that the new depths apply.
            SplitterDepth.Normal = size;
            SplitterDepth.Collapsed = size + 2;
            ObdelixRefreshRegion();
        }

        // Without a container the theme is unknown and the designed colour stays.
        internal Color GetBackColor()
        {
            return Container != null ? Container.BackColor : oldBackColor;
        }

        internal void OnOBDELIXCloseButtonClick(OBDELIXCloseButtonClickEventArgs e)
        {
            Raise(OBDELIXCloseButtonClick, e);
        }

        internal void OnOBDELIXBeforeCellEdit(OBDELIXBeforeCellEditEventArgs e)
        {
            Raise(OBDELIXBeforeCellEdit, e);
        }

        internal void OnOBDELIXAfterCellEdit(OBDELIXAfterCellEditEventArgs e)
        {
            Raise(OBDELIXAfterCellEdit, e);
        }

        private static bool IsVerticalPosition(OBDELIXExcelTaskPanePosition position)
        {
            // Left and Right panes save and restore a width; every other position uses a height.
            return position == OBDELIXExcelTaskPanePosition.Left || position == OBDELIXExcelTaskPanePosition.Right;
        }

        // The size is saved under the position, where GetPositionSize reads it back.
        private void SavePositionSize()
        {
            // Without an item or with an Unknown position there is no value name to save under, so
            // nothing is written.
            if (item == null || item.Position == OBDELIXExcelTaskPanePosition.Unknown)
                return;
            // The key from ObdelixRegistryKey is closed in finally, even when SetValue throws.
            RegistryKey key = OBDELIXExcelTaskPanesManager.ObdelixRegistryKey();
            try
            {
                // An int is written as a DWORD value: a Left pane 300 wide writes 300 under "Left"
                // followed by SizeKeyValue.
                key.SetValue(GetPositionKey(item.Position) + SizeKeyValue, IsVerticalPosition(item.Position) ? UserWidth : UserHeight);
            }
            finally
            {
                key.Close();
            }
        }

        // Errors of handlers are reported and do not stop the pane.
        private void Raise<T>(EventHandler<T> handler, T e)
        {
            if (handler == null)
                return;
            try
            {
                handler(this, e);
            }
            catch (Exception err)
            {
                // The place string joins the runtime class name and the args type: a derived pane
                // MyPane raising OBDELIXEnter gives "MyPane.OBDELIXEnterEventArgs". The exception
                // ends here, and the caller goes on.
                ExceptionManager.ProcessError(err, this, this.GetType().Name + "." + typeof(T).Name);
            }
        }
        #endregion

        #region Overridden methods
        internal override bool IsRegionStateAllowed(ObdelixInternalRegionState state)
        {
            // Without an item the base rule applies. Otherwise, hidden and minimized use their own
            // flags, and every other state uses IsNormalStateAllowed.
            if (item == null)
                return base.IsRegionStateAllowed(state);
            switch (state)
            {
                case ObdelixInternalRegionState.ssHidden:
                    return item.IsHiddenStateAllowed;
                case ObdelixInternalRegionState.ssMinimized:
                    return item.IsMinimizedStateAllowed;
                default:
                    return item.IsNormalStateAllowed;
            }
        }

        internal override ObdelixVisualStyle GetVisualStyle()
        {
            // The manager's visual style is cast to the pane's style enum; before Initialize the
            // base style is used.
            return manager != null ? (ObdelixVisualStyle)manager.VisualStyle : base.GetVisualStyle();
        }

        internal override OBDELIXContainerControl CreateContainer()
        {
            return new OBDELIXContainerControlXL(this);
        }

        /// <summary>
        /// A dropped pane moves its item to the new side when the item allows that side; the
        /// Position setter shows the panes there and saves the position.
        /// </summary>
        internal override void DropToLayout(OBDELIXWindowLayout layout)
        {
            // All four checks must pass, otherwise the drop changes nothing. The new position is
            // worked out for the layout with the XLMain item type.
            if (manager != null && item != null && item.IsDragDropAllowed && manager.CheckAllowedDropPosition(item, layout))
                item.Position = manager.GetPosition(ObdelixItemType.XLMain, layout);
        }

        internal override void DoEnter()
        {
            base.DoEnter();
            using (OBDELIXEnterEventArgs args = new OBDELIXEnterEventArgs())
                Raise(OBDELIXEnter, args);
        }

        internal override void DoLeave()
        {
            base.DoLeave();
            using (OBDELIXLeaveEventArgs args = new OBDELIXLeaveEventArgs())
                Raise(OBDELIXLeave, args);
        }

        /// <summary>
        /// Keys pressed in the pane pass OBDELIXKeyFilter first; a key sent to Excel goes to the
        /// Excel window the pane is shown in.
        /// </summary>
        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            // Key info is built only when someone subscribes; without handlers every key goes
            // straight to the base.
            if (OBDELIXKeyFilter != null)
            {
                OBDELIXKeyInfo info = new OBDELIXKeyInfo();
                // Modifiers are split from the key code: Ctrl+C arrives as Keys.C | Keys.Control
                // and gives KeyCode C, KeyValue 67 and Control true. State is always pressed here.
                info.KeyCode = keyData & Keys.KeyCode;
                info.KeyValue = (int)info.KeyCode;
                info.Alt = (keyData & Keys.Alt) == Keys.Alt;
                info.Control = (keyData & Keys.Control) == Keys.Control;
                info.Shift = (keyData & Keys.Shift) == Keys.Shift;
                info.State = AuditKeyState.csPressed;
                using (OBDELIXKeyFilterEventArgs args = new OBDELIXKeyFilterEventArgs(info))
                {
                    Raise(OBDELIXKeyFilter, args);
                    // A key sent to Excel is posted to the host window with the same message and
                    // parameters and reported as handled, so the pane does not act on it too. With
                    // no host handle, the key stays with the pane.
                    if (args.Action == OBDELIXKeyFilterAction.SendToExcel && hostHandle != IntPtr.Zero)
                    {
                        WindowsAPI.PostMessage(hostHandle, msg.Msg, msg.WParam, msg.LParam);
                        return true;
                    }
                }
            }
            return base.ProcessCmdKey(ref msg, keyData);
        }

        protected override void WndProc(ref Message m)
        {
            // The private message is consumed here and never reaches the base procedure.
            if (m.Msg == WM_OBDELIXPOSTMESSAGE)
            {
                using (OBDELIXPostMessageReceivedEventArgs args = new OBDELIXPostMessageReceivedEventArgs(m.WParam, m.LParam))
                    Raise(OBDELIXPostMessageReceived, args);
                return;
            }
            base.WndProc(ref m);
        }
        #endregion
    }

    #endregion

    #region OBDELIXExcelCachedTaskPanesCollection

    /// <summary>
    /// The task pane instances of an item. Removing an instance hides it and destroys it.
    /// </summary>
    internal class OBDELIXExcelCachedTaskPanesCollection : IEnumerable
    {
        /// <summary>
        /// The list the panes are kept in; Instances returns this same object, not a copy.
        /// </summary>
        private ArrayList instances = new ArrayList();

        internal ArrayList Instances
        {
            get { return instances; }
        }

        internal int Count
        {
            get { return instances.Count; }
        }

        internal OBDELIXExcelTaskPane this[int index]
        {
            get { return (OBDELIXExcelTaskPane)instances[index]; }
        }

        internal void Add(OBDELIXExcelTaskPane pane)
        {
            // Adding a pane that is already present does nothing, so each pane appears only once.
            if (!instances.Contains(pane))
                instances.Add(pane);
        }

        internal void RemoveAt(int index)
        {
            // The pane leaves the list before it is hidden and disposed. A visible pane is hidden
            // with remove set, and every pane is then disposed; an index outside the list throws
            // from ArrayList.
            OBDELIXExcelTaskPane pane = this[index];
            instances.RemoveAt(index);
            if (pane != null)
            {
                if (pane.Visible)
                    pane.ObdelixXlHide(true);
                pane.Dispose();
            }
        }

        public IEnumerator GetEnumerator()
        {
            return instances.GetEnumerator();
        }

        public void Dispose()
        {
            // Removes the first entry until none is left, so every pane is hidden as needed and
            // disposed.
            while (instances.Count > 0)
                RemoveAt(0);
        }
    }

    #endregion

    #region OBDELIXExcelTaskPaneInstancesCollection

    /// <summary>
    /// Read-only view of the task pane instances of an OBDELIXExcelTaskPanesCollectionItem.
    /// </summary>
    [ComVisible(false)]
    public class OBDELIXExcelTaskPaneInstancesCollection : IEnumerable
    {
        /// <summary>
        /// Null after Dispose; Count then gives 0 and enumeration yields nothing.
        /// </summary>
        private ArrayList instances = null;

        internal OBDELIXExcelTaskPaneInstancesCollection(ArrayList instances)
        {
            // The list is kept, not copied, so the view follows later changes to it.
            this.instances = instances;
        }

        /// <summary>
        /// Returns the number of task pane instances.
        /// </summary>
        public int Count
        {
            get { return instances != null ? instances.Count : 0; }
        }

        /// <summary>
        /// Returns the task pane instance at the index.
        /// </summary>
        public OBDELIXExcelTaskPane this[int index]
        {
            get { return (OBDELIXExcelTaskPane)instances[index]; }
        }

        public IEnumerator GetEnumerator()
        {
            return (instances != null ? instances : new ArrayList()).GetEnumerator();
        }

        public void Dispose()
        {
            // Only drops the reference; the panes and the list are left as they are.
            instances = null;
        }
    }

    #endregion
}
