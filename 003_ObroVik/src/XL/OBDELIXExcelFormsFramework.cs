using System;
using System.Collections;
using System.Windows.Forms;
using System.Drawing;
using System.Reflection;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.ComponentModel.Design.Serialization;
using System.Runtime.InteropServices;
using ObroVik.Extensions;

namespace ObroVik.XL
{
    #region OBDELIXExcelTaskPane event's arg classes

    #region OBDELIXBeforeTaskPaneShowEventArgs
    /// <summary>
    /// Parameters of the OBDELIXBeforeTaskPaneShow event.
    /// 
    /// Called when a task pane is about to be shown.
    /// </summary>
    public class OBDELIXBeforeTaskPaneShowEventArgs : System.EventArgs, IDisposable
    {
        internal OBDELIXBeforeTaskPaneShowEventArgs()
        {
        }
        void IDisposable.Dispose()
        {
        }
    }
    #endregion
    #region OBDELIXAfterTaskPaneShowEventArgs
    /// <summary>
    /// Parameters of the OBDELIXAfterTaskPaneShow event.
    /// 
    /// Called when a task pane is shown.
    /// </summary>
    public class OBDELIXAfterTaskPaneShowEventArgs : System.EventArgs, IDisposable
    {
        internal OBDELIXAfterTaskPaneShowEventArgs()
        {
        }
        void IDisposable.Dispose()
        {
        }
    }
    #endregion
    #region OBDELIXAfterTaskPaneHideEventArgs
    /// <summary>
    /// Parameters of the OBDELIXAfterTaskPaneHide event.
    /// 
    /// Called when a task pane is hidden.
    /// </summary>
    public class OBDELIXAfterTaskPaneHideEventArgs : System.EventArgs, IDisposable
    {
        internal OBDELIXAfterTaskPaneHideEventArgs()
        {
        }
        void IDisposable.Dispose()
        {
        }
    }
    #endregion

    #endregion

    #region OBDELIXExcelTaskPanesManager's event's internal arg classes

    #region OBDELIXBeforeCellEditEventArgs
    /// <summary>
    /// Parameters of the OBDELIXBeforeCellEdit event.
    /// 
    /// Called before the selected cell becomes editable.
    /// </summary>
    public class OBDELIXBeforeCellEditEventArgs : System.EventArgs, IDisposable
    {
        internal OBDELIXBeforeCellEditEventArgs()
        {
        }
        void IDisposable.Dispose()
        {
        }
    }
    #endregion

    #region OBDELIXAfterCellEditEventArgs

    /// <summary>
    /// Parameters of the OBDELIXAfterCellEdit event.
    /// 
    /// Called after the user moves out of the editable cell.
    /// </summary>
    public class OBDELIXAfterCellEditEventArgs : System.EventArgs, IDisposable
    {
        internal OBDELIXAfterCellEditEventArgs()
        {
        }
        void IDisposable.Dispose()
        {
        }
    }

    #endregion

    #region OBDELIXEnterEventArgs

    /// <summary>
    /// OBDELIXEnter event's parameter.
    /// </summary>
    public class OBDELIXEnterEventArgs : IDisposable
    {
        /// <summary>
        /// Internal constructor.
        /// </summary>

        internal OBDELIXEnterEventArgs()
        {
        }

        /// <summary>
        /// IDisposable.Dispose() implementation.
        /// </summary>

        void IDisposable.Dispose()
        {
        }
    }

    #endregion

    #region OBDELIXLeaveEventArgs

    /// <summary>
    /// OBDELIXLeave event's parameter.
    /// </summary>
    public class OBDELIXLeaveEventArgs : IDisposable
    {
        /// <summary>
        /// Internal constructor.
        /// </summary>

        internal OBDELIXLeaveEventArgs()
        {
        }

        /// <summary>
        /// IDisposable.Dispose() implementation.
        /// </summary>

        void IDisposable.Dispose()
        {
        }
    }

    #endregion

    #region OBDELIXPostMessageReceivedEventArgs

    /// <summary>
    /// OBDELIXPostMessageReceived event parameter.
    /// </summary>

    public class OBDELIXPostMessageReceivedEventArgs : IDisposable
    {
        /// <summary>
        /// Raw message parameters as posted; their meaning depends on whoever posted the message.
        /// </summary>
        private IntPtr _wParam = IntPtr.Zero;
        private IntPtr _lParam = IntPtr.Zero;

        /// <summary>
        /// Internal constructor.
        /// </summary>
        internal OBDELIXPostMessageReceivedEventArgs(IntPtr wParam, IntPtr lParam)
        {
            _wParam = wParam;
            _lParam = lParam;
        }

        /// <summary>
        /// IDisposable.Dispose() implementation.
        /// </summary>
        void IDisposable.Dispose()
        {
        }

        /// <summary>
        /// Returns the WParam value posted by PostMessageW API function.
        /// </summary>
        public IntPtr WParam
        {
            get
            {
                return _wParam;
            }
        }

        /// <summary>
        /// Returns the LParam value posted by PostMessageW API function.
        /// </summary>
        public IntPtr LParam
        {
            get
            {
                return _lParam;
            }
        }
    }

    #endregion

    #endregion

    #region OBDELIXExcelTaskPane event's result arg classes

    #region OBDELIXCloseButtonClickEventArgs

    /// <summary>
    /// Class represents parameters of the OBDELIXCloseButtonClick event.
    /// 
    /// Called when the user clicks the form's close button configured by the OBDELIXExcelTaskPanesCollectionItem.CloseButton property.
    /// </summary>
    public class OBDELIXCloseButtonClickEventArgs : System.IDisposable
    {
        /// <summary>
        /// By default the pane is closed and the item stays enabled; handlers change these to keep
        /// the pane open or disable the item.
        /// </summary>
        private bool _closeForm = true;
        private bool _disableItem = false;
        /// <summary>
        /// The CloseForm property is true if the OBDELIXExcelTaskPane is to be closed. If it is false, the OBDELIXExcelTaskPane is not closed.
        /// </summary>
        public bool CloseForm
        {
            get { return _closeForm; }
            set { if (value != this._closeForm) this._closeForm = value; }
        }
        /// <summary>
        /// If the DisableItem property is true, then the OBDELIXExcelTaskPanesCollectionItem (the item that corresponds to the pane) will be disabled and its closed panes will be destroyed.
        /// </summary>
        public bool DisableItem
        {
            get { return _disableItem; }
            set { if (value != this._disableItem) this._disableItem = value; }
        }

        internal OBDELIXCloseButtonClickEventArgs()
        {
        }

        void System.IDisposable.Dispose()
        {
        }
    }

    #endregion

    #endregion

    #region OBDELIXKeyFilterEventArgs

    /// <summary>
    /// Parameters of the OBDELIXKeyFilter event.
    /// 
    /// Enables you to filter application keyboard events.
    /// </summary>
    public class OBDELIXKeyFilterEventArgs : System.EventArgs, IDisposable
    {
        private OBDELIXKeyInfo fKeyParam;
        /// <summary>
        /// True if the ALT key was pressed.
        /// </summary>
        public bool Alt
        {
            get { return fKeyParam.Alt; }
        }
        /// <summary>
        /// True if the CTRL key was pressed.
        /// </summary>
        public bool Control
        {
            get { return fKeyParam.Control; }
        }
        /// <summary>
        /// True if the SHIFT key was pressed.
        /// </summary>
        public bool Shift
        {
            get { return fKeyParam.Shift; }
        }
        /// <summary>
        /// The key's value.
        /// </summary>
        public Keys KeyCode
        {
            get { return fKeyParam.KeyCode; }
        }
        /// <summary>
        /// The key's value.
        /// </summary>
        public int KeyValue
        {
            get { return fKeyParam.KeyValue; }
        }
        /// <summary>
        /// Specifies what key is pressed, up or down.
        /// </summary>
        public AuditKeyState State
        {
            get { return fKeyParam.State; }
        }

        /// <summary>
        /// By default keys are sent to the task pane; handlers change Action to route them
        /// elsewhere.
        /// </summary>
        private OBDELIXKeyFilterAction fAction = OBDELIXKeyFilterAction.SendToTaskPane;
        /// <summary>
        /// The action the key should be applied.
        /// </summary>
        public OBDELIXKeyFilterAction Action
        {
            get
            { return fAction; }
            set
            { fAction = value; }
        }

        internal OBDELIXKeyFilterEventArgs(OBDELIXKeyInfo keyInfo)
        {
            fKeyParam = keyInfo;
            fAction = OBDELIXKeyFilterAction.SendToTaskPane;
        }
        void IDisposable.Dispose()
        {
        }
    }

    #endregion

    #region OBDELIXExcelTaskPanesCollection

    /// <summary>
    /// Represents the task panes collection associated with an OBDELIXExcelTaskPanesManager.
    /// </summary>
    [ComVisible(false)]
    [Editor("ObroVik.XL.Design.OBDELIXExcelTaskPanesCollectionEditor, ObroVik.XL.2005.Design", typeof(System.Drawing.Design.UITypeEditor))]
    [System.ComponentModel.TypeConverter("ObroVik.XL.Design.OBDELIXExcelTaskPanesCollectionConverter, ObroVik.XL.2005.Design")]
	public sealed class OBDELIXExcelTaskPanesCollection : CollectionBase
    {
        private bool disposed = false;
        private OBDELIXExcelTaskPanesManager owner = null;

        internal OBDELIXExcelTaskPanesCollection()
        {
            this.owner = null;
        }

        internal OBDELIXExcelTaskPanesCollection(OBDELIXExcelTaskPanesManager owner)
        {
            this.owner = owner;
        }

        /// <summary>
        /// Releases the resources used by the OBDELIXExcelTaskPanesCollection.
        /// </summary>
        ~OBDELIXExcelTaskPanesCollection()
        {
            this.Dispose();
        }

        /// <summary>
        /// Releases the resources used by the OBDELIXExcelTaskPanesCollection.
        /// </summary>
        public void Dispose()
        {
            // Runs once; the flag is set first so that re-entry from item disposal during Clear
            // does nothing.
            if (!this.disposed)
            {
                this.disposed = true;

                if (Count > 0)
                {
                    Clear();
                }

                this.owner = null;

                GC.SuppressFinalize(this);
            }
        }

        /// <summary>
        /// Creates a copy of this OBDELIXExcelTaskPanesCollection.
        /// </summary>
        public OBDELIXExcelTaskPanesCollection Copy()
        {
            // A shallow copy: the same item objects are shared, and adding them re-links each item
            // to the copy, so they stop pointing at this collection.
            OBDELIXExcelTaskPanesCollection copiedCollection = new OBDELIXExcelTaskPanesCollection(this.owner);
            foreach (OBDELIXExcelTaskPanesCollectionItem item in List)
            {
                copiedCollection.Add(item);
            }
            return copiedCollection;
        }

        /// <summary>
        /// Clears the collection.
        /// </summary>
        public new void Clear()
        {
            // Items are disposed one at a time at run time, and each leaves the list, also one
            // linked to another collection (after Copy) or already disposed. At design time, or
            // without an owner, items are only unlinked and not disposed.
            if (this.Owner != null && !this.Owner.DesignModeInternal)
            {
                while (this.List.Count > 0)
                {
                    OBDELIXExcelTaskPanesCollectionItem item = this[0];
                    item.Dispose();
                    this.Remove(item);
                } 
            }
            
            base.Clear();
        }

        #region Properties

        /// <summary>
        /// Gets the OBDELIXExcelTaskPanesManager associated with the task panes collection.
        /// </summary>
        public OBDELIXExcelTaskPanesManager Owner
        {
            get { return this.owner; }
        }

        /// <summary>
        /// Returns the OBDELIXExcelTaskPanesCollectionItem at the specified index in the OBDELIXExcelTaskPanesCollection.
        /// </summary>
        public OBDELIXExcelTaskPanesCollectionItem this[int index]
        {
            get { return ((OBDELIXExcelTaskPanesCollectionItem)List[index]); }
        }
        #endregion

        #region Methods

        /// <summary>
        /// Adds a OBDELIXExcelTaskPanesCollectionItem to the OBDELIXExcelTaskPanesCollection.
        /// </summary>
        public OBDELIXExcelTaskPanesCollectionItem Add(OBDELIXExcelTaskPanesCollectionItem formsItem)
        {
            // Adding an item that is already present is a no-op and returns it unchanged, so the
            // list never holds duplicates.
            if (List.Contains(formsItem)) return formsItem;

            int newIndex = List.Add(formsItem);

            if (newIndex >= 0) return formsItem;
            return null;
        }

        /// <summary>
        /// Performs additional processing when the collection is cleared.
        /// </summary>
        protected override void OnClear()
        {
            base.OnClear();
        }

        /// <summary>
        /// Removes the OBDELIXExcelTaskPanesCollectionItem from the specified index.
        /// </summary>
        public new void RemoveAt(int index)
        {
            // Forms of the item are deleted before it leaves the list; the item itself is not
            // disposed.
            this[index].DeleteAllForms();
            List.RemoveAt(index);
        }

        /// <summary>
        /// Returns the index of the specified OBDELIXExcelTaskPanesCollectionItem in the OBDELIXExcelTaskPanesCollection.
        /// </summary>
        public int IndexOf(OBDELIXExcelTaskPanesCollectionItem formsItem)
        {
            return List.IndexOf(formsItem);
        }

        /// <summary>
        /// Determines whether an element is in the OBDELIXExcelTaskPanesCollection.
        /// </summary>
        public bool Contains(OBDELIXExcelTaskPanesCollectionItem formsItem)
        {
            return List.Contains(formsItem);
        }

        /// <summary>
        /// Links the inserted OBDELIXExcelTaskPanesCollectionItem to this OBDELIXExcelTaskPanesCollection.
        /// </summary>
        protected override void OnInsertComplete(int index, object value)
        {
            base.OnInsertComplete(index, value);
            // Linking here, rather than in Add, means every insertion path sets the item's
            // back-reference to this collection.
            if (value as OBDELIXExcelTaskPanesCollectionItem != null) (value as OBDELIXExcelTaskPanesCollectionItem).SetCollection(this);
        }

        #endregion

        /// <summary>
        /// Removes OBDELIXExcelTaskPanesCollectionItem from the collection.
        /// </summary>
        public void Remove(OBDELIXExcelTaskPanesCollectionItem formsItem)
        {
            // Removing an item that is not in the collection does nothing.
            if (List.IndexOf(formsItem) == -1) return;

            formsItem.DeleteAllForms();
            List.Remove(formsItem);
        }
    } 
    #endregion

    #region OBDELIXExcelTaskPane

    /// <summary>
    /// Lets you define a set of task panes which will be shown, hidden and resized within the Excel window by a corresponding instance of the OBDELIXExcelTaskPanesManager component.
    /// </summary>
    [ComVisible(false)]
    [Designer("ObroVik.XL.Design.OBDELIXExcelTaskPanesItemDesigner, ObroVik.XL.2005.Design")]
    [DesignerSerializer("ObroVik.XL.Design.OBDELIXExcelTaskPanesCollectionItemCodeDomSerializer, ObroVik.XL.2005.Design", "System.ComponentModel.Design.Serialization.CodeDomSerializer, System.Design")]
    [System.ComponentModel.ToolboxItem(false)]
    [ToolboxBitmap(typeof(OBDELIXExcelTaskPanesCollectionItem), "OBDELIXExcelTaskPanesCollectionItem.bmp")]
    [DesignTimeVisible(false)]
	public sealed class OBDELIXExcelTaskPanesCollectionItem : System.ComponentModel.Component
    {
        #region Fields and Constructors
        private OBDELIXExcelTaskPanesCollection collection = null;
        private OBDELIXExcelTaskPanePosition _position = OBDELIXExcelTaskPanePosition.Unknown;
        private bool enabled = true;
        private bool alwaysShowHeader = false;
        private bool closeButtonOnHeader = false;
        private OBDELIXExcelSplitter splitter = OBDELIXExcelSplitter.Standard;
        private string tag = string.Empty;
        private string taskPaneClassName = "";
        internal OBDELIXExcelCachedTaskPanesCollection taskPaneInstances = null;
        internal OBDELIXExcelTaskPaneInstancesCollection taskPaneInstancesCollection = null;
        internal bool disposed = false;
        private bool isHiddenStateAllowed = true;
        private bool isNormalStateAllowed = true;
        private bool isMinimizedStateAllowed = true;
        private int splitterSize = 4;
        private OBDELIXRegionState defaultRegionState = OBDELIXRegionState.Normal;
        private bool isDragDropAllowed = false;
        private bool useOfficeThemeForBackground = true;
        private bool restoreFromMinimizedState = false;
        private OBDELIXExcelAllowedDropPositions allowedDropPositions = OBDELIXExcelAllowedDropPositions.Unknown;
        private OBDELIXRegionBorderStyle _regionBorder = OBDELIXRegionBorderStyle.FixedSingle;

        /// <summary>
        /// Constructor.
        /// </summary>
        public OBDELIXExcelTaskPanesCollectionItem()
        {
            taskPaneInstances = new OBDELIXExcelCachedTaskPanesCollection();
            taskPaneInstancesCollection = new OBDELIXExcelTaskPaneInstancesCollection(taskPaneInstances.Instances);
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="container"></param>
        public OBDELIXExcelTaskPanesCollectionItem(System.ComponentModel.IContainer container)
        {
            container.Add(this);
            taskPaneInstances = new OBDELIXExcelCachedTaskPanesCollection();
            taskPaneInstancesCollection = new OBDELIXExcelTaskPaneInstancesCollection(taskPaneInstances.Instances);
        }
        #endregion

        #region Public methods

        /// <summary>
        /// Creates an instance of the OBDELIXExcelTaskPane or finds existing an instance and shows it.
        /// </summary>
        [Browsable(false), Description("Creates an instance of the OBDELIXExcelTaskPane or finds existing an instance and shows it.")]
        public void ShowTaskPane()
        {
            Log.AddMessage("OBDELIXExcelTaskPane.ShowTaskPane");
            try
            {
                // The context args are disposed as soon as the show request returns; errors are
                // reported through ExceptionManager and never reach the caller.
                using (ExcelContextArgs args = new ExcelContextArgs(FormsManager)) 
                    FormsManager.DoShowForm(this, args);
            }
            catch (System.Exception err)
            {
                ExceptionManager.ProcessError(err, this, this.GetType().Name + "." + System.Reflection.MethodInfo.GetCurrentMethod().Name);
            }
        }

        /// <summary>
        /// Creates an instance of the OBDELIXExcelTaskPane. If the instance exists, fires an exception.
        /// </summary>
        [Browsable(false), Description("Creates an instance of the OBDELIXExcelTaskPane. If the instance exists, fires an exception.")]
        public OBDELIXExcelTaskPane CreateTaskPaneInstance()
        {
            Log.AddMessage("OBDELIXExcelTaskPane.CreateTaskPaneInstance");
            try
            {
                // Outside MDI mode an item may own only one instance; in MDI mode one instance per
                // window is allowed. The exception is caught below and reported, so callers see
                // null instead.
                if (!FormsManager.IsMDI && taskPaneInstances.Count > 0)
                    throw (new System.Exception("An instance of OBDELIXExcelTaskPane already exists."));

                return FormsManager.CreateTaskPaneInstance(this);
            }
            catch (System.Exception err)
            {
                ExceptionManager.ProcessError(err, this, this.GetType().Name + "." + System.Reflection.MethodInfo.GetCurrentMethod().Name);
                return null;
            }
        }

        #endregion

        #region Privates

        internal void HideAllForms()
        {
            for (int i = 0; i < taskPaneInstances.Count; i++)
            {
                if (taskPaneInstances[i] != null)
                {
                    if (taskPaneInstances[i].Visible)
                    {
                        taskPaneInstances[i].ObdelixXlHide(true);
                    }
                }
            }
        }

        internal void HideAllNotActiveForms()
        {
            for (int i = 0; i < taskPaneInstances.Count; i++)
            {
                if (taskPaneInstances[i] != null)
                {
                    if (taskPaneInstances[i].Visible & !taskPaneInstances[i].Active)
                    {
                        taskPaneInstances[i].ObdelixXlHide(true);
                    }
                }
            }
        }
        internal Microsoft.Win32.RegistryKey ItemRegistryKey()
        {
            Microsoft.Win32.RegistryKey xlKey = FormsManager.ObdelixLocalRegistryKey();
            if (xlKey != null)
            {
                // The subkey name is the type name plus the item's index in its collection, so
                // reordering or removing items makes an item read another item's saved position;
                // this requires Collection to be set.
                using (xlKey)
                    return xlKey.CreateSubKey(this.GetType().Name + Collection.IndexOf(this).ToString());
            }
            return null;
        }
        /// <summary>
        /// Saved positions are read and written only for items that allow drag-and-drop, since only
        /// those can end up somewhere other than their configured region.
        /// </summary>
        internal void LoadPositionFromRegistry()
        {
            if (IsDragDropAllowed)
            {
                Microsoft.Win32.RegistryKey regKey = ItemRegistryKey();
                if (regKey != null)
                {
                    try
                    {
                        // The current Position is passed as the fallback, so a missing registry
                        // value leaves it unchanged; assigning Position here runs its setter,
                        // which re-shows visible panes.
                        Position = (OBDELIXExcelTaskPanePosition)Extensions.Utils.RegGetValue(regKey, "Position", (int)Position);
                    }
                    finally
                    {
                        if (regKey != null)
                        {
                            regKey.Close();
                        }
                    }
                }
            }
        }
        internal void SavePositionToRegistry()
        {
            if (IsDragDropAllowed)
            {
                Microsoft.Win32.RegistryKey regKey = ItemRegistryKey();
                if (regKey != null)
                {
                    try
                    {
                        regKey.SetValue("Position", (int)Position);
                    }
                    finally
                    {
                        if (regKey != null)
                        {
                            regKey.Close();
                        }
                    }
                }
            }
        }

        internal void AddCurrentPositionToAllowedDropPositions()
        {
            if (IsDragDropAllowed)
            {
                allowedDropPositions = allowedDropPositions | OBDELIXExcelTaskPanesManager.ConvertPositionToAllowedDropPosition(Position);
            }
        }

        internal void DeleteNotVisibleForms()
        {
            try
            {
                for (int i = 0; i < taskPaneInstances.Count; i++)
                {
                    if (taskPaneInstances[i] != null)
                    {
                        if (!taskPaneInstances[i].Visible)
                        {
                            // Stepping i back after RemoveAt keeps the loop from skipping the
                            // element that shifts into the removed slot.
                            taskPaneInstances.RemoveAt(i);
                            i--;
                        }
                    }
                }
            }
            catch (System.Exception err)
            {
                ExceptionManager.ProcessError(err, this, this.GetType().Name + "." + System.Reflection.MethodInfo.GetCurrentMethod().Name);
            }
        }

        /// <summary>
        /// Fills the window properties only when the manager reports a positive item type for this
        /// item; otherwise the structure is left untouched.
        /// </summary>
        internal void SetAppWindowProperty(ExcelContextArgs ContextArguments, ref AppWindowProperty appWindowProperty)
        {
            ObdelixItemType aType = FormsManager.GetObdelixItemType(this);
            if ((int)aType > 0)
            {
                appWindowProperty.HostHandle = ContextArguments.HostHandle;
                appWindowProperty.ItemType = (int)aType;
                appWindowProperty.WindowHandle = Extensions.Utils.GetAppWindowHandle((int)FormsManager.ExcelVersion, aType, ContextArguments.HostHandle);
                appWindowProperty.Offset = 0;
                appWindowProperty.Layout = (int)FormsManager.GetObdelixLayout(this, (Extensions.ObdelixItemType)appWindowProperty.ItemType);
                appWindowProperty.ContainerType = 0;
                appWindowProperty.HostVersion = (int)FormsManager.ExcelVersion;
                appWindowProperty.Splitter = (int)Splitter;
                appWindowProperty.AlwaysShowHeader = AlwaysShowHeader;
                appWindowProperty.CloseButton = CloseButton;
                // The splitter button is tied to whether the hidden state is allowed, since the
                // button is the user's way of hiding the region.
                appWindowProperty.SplitterButton = IsHiddenStateAllowed;
                appWindowProperty.RegionBorder = (OBDELIXInternalRegionBorderStyle)this.RegionBorder;
            }
        }

        #endregion

        #region Instance Creation Helpers
        private void FormsHideShow()
        {
            try
            {
                for (int i = 0; i < taskPaneInstances.Count; i++)
                {
                    // Panes with LockVisible set stay where they are; the others are hidden and
                    // shown again so the manager re-embeds them using the current settings.
                    if (taskPaneInstances[i] != null && taskPaneInstances[i].Visible)
                    {
                        if (!taskPaneInstances[i].LockVisible)
                        {
                            taskPaneInstances[i].ObdelixXlHide(true);
                            FormsManager.TryShow(taskPaneInstances[i]);
                        }
                    }
                }
            }
            catch (System.Exception err)
            {
                ExceptionManager.ProcessError(err, this, this.GetType().Name + "." + System.Reflection.MethodInfo.GetCurrentMethod().Name);
            }
        }

        internal void DeleteAllForms()
        {
            try
            {
                // Null entries are left in place, so after this loop only nulls can remain in the
                // instance list.
                for (int i = 0; i < taskPaneInstances.Count; i++)
                {
                    if (taskPaneInstances[i] != null)
                    {
                        // Stepping i back after RemoveAt keeps the next element from being
                        // skipped.
                        taskPaneInstances.RemoveAt(i);
                        i--;
                    }
                }
            }
            catch (System.Exception err)
            {
                ExceptionManager.ProcessError(err, this, this.GetType().Name + "." + System.Reflection.MethodInfo.GetCurrentMethod().Name);
            }
        }

        /// <summary>
        /// Null while the item is not in a collection, so members that use it directly require the
        /// item to be added first.
        /// </summary>
        private OBDELIXExcelTaskPanesManager FormsManager
        {
            get
            {
                if (collection == null)
                {
                    return null;
                }
                return collection.Owner;
            }
        }

        #endregion

        /// <summary>
        /// Disposal is guarded so it runs only once; the item removes itself from its collection
        /// first, which deletes its forms, then releases its instance collections.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (!disposed)
            {
                disposed = true;
                if (collection != null)
                {
                    // Remove also deletes every form owned by this item before unlinking it.
                    collection.Remove(this);
                }

                collection = null;

                if (taskPaneInstancesCollection != null)
                {
                    taskPaneInstancesCollection.Dispose();
                    taskPaneInstancesCollection = null;
                }

                if (taskPaneInstances != null)
                {
                    taskPaneInstances.Dispose();
                }

                base.Dispose(disposing);
            }
        }

        internal void SetCollection(OBDELIXExcelTaskPanesCollection collection)
        {
            this.collection = collection;
        }

        #region Getters/Setters
        internal string AssemblyTaskPaneClassName
        {
            get
            {
                if (Collection == null) return "unknown";
                if (Collection.Owner == null) return "unknown";
                if (Collection.Owner.CallingAssembly == null) return "unknown";
                // A name containing a dot after its first character is taken as fully qualified;
                // otherwise it is prefixed with the calling assembly's name, e.g. "Pane1" becomes
                // "MyAddin.Pane1".
                if (TaskPaneClassName.IndexOf(".") > 0) return TaskPaneClassName;
                return Collection.Owner.CallingAssembly.GetName().Name + "." + TaskPaneClassName;
            }
        }

        /// <summary>
        /// Matches an existing instance by host window handle; returns null when no instance
        /// belongs to the given window.
        /// </summary>
        internal OBDELIXExcelTaskPane FindForm(ExcelContextArgs args)
        {
            if (taskPaneInstances.Count > 0)
            {
                foreach (OBDELIXExcelTaskPane pane in taskPaneInstances)
                {
                    if (pane.HostHandle == args.HostHandle)
                        return pane;
                }
            }

            return null;
        }

        /// <summary>
        /// Returns null when the manager has no calling assembly or the class cannot be created. An
        /// explicit type wins over TaskPaneClassName.
        /// </summary>
        internal OBDELIXExcelTaskPane CreateTaskPane(System.Type TaskPaneClassType)
        {
            if (FormsManager.CallingAssembly == null) return null;

            object managedTaskPane = null;
            if (TaskPaneClassType != null)
                managedTaskPane = System.Activator.CreateInstance(TaskPaneClassType);
            else
                managedTaskPane = FormsManager.CallingAssembly.CreateInstance(AssemblyTaskPaneClassName);

            if (managedTaskPane == null)
            {
                return null;
            }

            if (managedTaskPane is OBDELIXExcelTaskPane)
            {
                (managedTaskPane as OBDELIXExcelTaskPane).SetHostHandle(FormsManager.HostHandle);
                taskPaneInstances.Add((OBDELIXExcelTaskPane)managedTaskPane);

                (managedTaskPane as OBDELIXExcelTaskPane).Initialize(FormsManager, this);

                return managedTaskPane as OBDELIXExcelTaskPane;
            }

            // Any object that is not an OBDELIXExcelTaskPane is rejected; the created object is not
            // added to the instance list.
            throw new System.Exception("The form is not OBDELIXExcelTaskPane.");
        }

        /// <summary>
        /// Returns the OBDELIXExcelTaskPanesCollection which is the parent of the OBDELIXExcelTaskPanesCollectionItem.
        /// </summary>
        [Browsable(false), Description("Returns the OBDELIXExcelTaskPanesCollection which is the parent of the OBDELIXExcelTaskPanesCollectionItem.")]
        public OBDELIXExcelTaskPanesCollection Collection
        {
            get { return collection; }
        }

        /// <summary>
        /// Specifies the region in which an instance of the advanced task pane will be shown. The pane is defined in the TaskPaneClassName property.
        /// </summary>
        [Description("Specifies the region in which an instance of the advanced task pane will be shown. The pane is defined in the TaskPaneClassName property."), DefaultValue(OBDELIXExcelTaskPanePosition.Unknown), Browsable(true)]
        [SupportedInVisualDesigner]
        public OBDELIXExcelTaskPanePosition Position
        {
            get { return _position; }
            set
            {
                if (_position != value)
                {
                    _position = value;
                    
                    // The new position is ORed into the allowed drop positions (only when
                    // drag-and-drop is allowed), so a pane can always be dropped back where it
                    // currently sits.
                    AddCurrentPositionToAllowedDropPositions();
                    
                    // At design time only the value is stored; at run time visible panes are
                    // re-shown in the new region, and the position is persisted only once the
                    // manager has finished initializing so that loading it from the registry does
                    // not write it straight back.
                    if (!DesignMode)
                    {
                        FormsHideShow();
                        if (FormsManager != null && FormsManager.InitializeComplete)
                        {
                            SavePositionToRegistry();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// If False and an only instance of an OBDELIXExcelTaskPane is shown in Position, the header isn't shown.
        /// </summary>
        [Browsable(true), Description("If False and an only instance of an OBDELIXExcelTaskPane is shown in Position, the header isn't shown."), DefaultValue(false)]
        [SupportedInVisualDesigner]
        public bool AlwaysShowHeader
        {
            get { return alwaysShowHeader; }
            set
            {
                if (alwaysShowHeader != value)
                {
                    alwaysShowHeader = value;

                    // Drag-and-drop, a minimized default and the close button all need the header,
                    // so any of them overrides a request to hide it; the overrides only run when
                    // the value actually changes.
                    if (IsDragDropAllowed)
                    {
                        alwaysShowHeader = true;
                    }

                    if (this.defaultRegionState == OBDELIXRegionState.Minimized)
                    {
                        alwaysShowHeader = true;
                    }

                    if (closeButtonOnHeader)
                    {
                        alwaysShowHeader = true;
                    }
                }
            }
        }
        /// <summary>
        /// If true, the close button will be displayed for every instance of OBDELIXExcelTaskPane which class name is specified in the TaskPaneClassName property. When the user clicks the button, the corresponding OBDELIXExcelTaskPane fires the OBDELIXCloseButtonClick event.
        /// </summary>
        [Browsable(true), Description("If true, the close button will be displayed for every instance of OBDELIXExcelTaskPane which class name is specified in the TaskPaneClassName property. When the user clicks the button, the corresponding OBDELIXExcelTaskPane fires the OBDELIXCloseButtonClick event."), DefaultValue(false)]
        public bool CloseButton
        {
            get { return closeButtonOnHeader; }
            set
            {
                if (closeButtonOnHeader != value)
                {
                    closeButtonOnHeader = value;
                    if (closeButtonOnHeader)
                    {
                        // The close button lives on the header, so enabling it turns the header
                        // on; disabling it leaves the header setting as it is.
                        this.AlwaysShowHeader = true;
                    }
                }
            }
        }
        /// <summary>
        /// If false, the hidden state will be unavailable through the user interface for the region showing an instance of OBDELIXPowerPointTaskPane whose class name is specified in the TaskPaneClassName property.
        /// </summary>
        [Browsable(true), Description("If false, the hidden state will be unavailable through the user interface for the region showing an instance of OBDELIXPowerPointTaskPane whose class name is specified in the TaskPaneClassName property."), DefaultValue(true)]
        public bool IsHiddenStateAllowed
        {
            get { return isHiddenStateAllowed; }
            set
            {
                if (isHiddenStateAllowed != value)
                {
                    // Refuses to turn off the last allowed state: if normal and minimized are
                    // already disallowed, clearing hidden is ignored, so at least one of the three
                    // states always stays allowed.
                    if (!value && !IsNormalStateAllowed && !IsMinimizedStateAllowed)
                    {
                        return;
                    }
                    isHiddenStateAllowed = value;
                    // Keeps DefaultRegionState consistent with the allowed states by moving a
                    // hidden default to minimized; this writes the field directly, so the
                    // AlwaysShowHeader rule in DefaultRegionState's setter is not applied here.
                    if (!this.isHiddenStateAllowed && this.defaultRegionState == OBDELIXRegionState.Hidden)
                    {
                        this.defaultRegionState = OBDELIXRegionState.Minimized;
                    }
                }
            }
        }
        /// <summary>
        /// If false, the normal state is unavailable through the user interface in the minimized mode, and this property is set to false for other taskpanes in the same region too.
        /// </summary>
        [Browsable(true), Description("If false, the normal state is unavailable through the user interface in the minimized mode, and this property is set to false for other taskpanes in the same region too."), DefaultValue(true)]
        public bool IsNormalStateAllowed
        {
            get { return isNormalStateAllowed; }
            set
            {
                if (isNormalStateAllowed != value)
                {
                    // Same guard as IsHiddenStateAllowed: the change is silently dropped when it
                    // would leave no allowed state at all.
                    if (!value && !IsHiddenStateAllowed && !IsMinimizedStateAllowed)
                    {
                        return;
                    }
                    isNormalStateAllowed = value;
                    // A normal default becomes minimized when normal is disallowed; as above, the
                    // field is written directly and AlwaysShowHeader is left unchanged.
                    if (!this.isNormalStateAllowed && this.defaultRegionState == OBDELIXRegionState.Normal)
                    {
                        this.defaultRegionState = OBDELIXRegionState.Minimized;
                    }
                }
            }
        }
        /// <summary>
        /// If false, the Minimized state will be unavailable through the user interface for the region showing an instance of OBDELIXExcelTaskPane whose class name is specified in the FormClassName property.
        /// </summary>
        [Browsable(true), Description("If false, the Minimized state will be unavailable through the user interface for the region showing an instance of OBDELIXExcelTaskPane whose class name is specified in the FormClassName property."), DefaultValue(true)]
        public bool IsMinimizedStateAllowed
        {
            get { return isMinimizedStateAllowed; }
            set
            {
                if (isMinimizedStateAllowed != value)
                {
                    // Same guard as the other two state flags; at least one of hidden, normal and
                    // minimized must remain allowed.
                    if (!value && !IsHiddenStateAllowed && !IsNormalStateAllowed)
                    {
                        return;
                    }
                    isMinimizedStateAllowed = value;
                    // A minimized default falls back to normal when minimized is disallowed.
                    if (!this.isMinimizedStateAllowed && this.defaultRegionState == OBDELIXRegionState.Minimized)
                    {
                        this.defaultRegionState = OBDELIXRegionState.Normal;
                    }
                }
            }
        }
        /// <summary>
        /// Returns or sets the class name of an OBDELIXExcelTaskPane instances of which will be created and shown by the OBDELIXExcelTaskPanesCollectionItem.
        /// </summary>
        [Browsable(true), Description("Returns or sets the class name of an OBDELIXExcelTaskPane instances of which will be created and shown by the OBDELIXExcelTaskPanesCollectionItem."), DefaultValue("")]
        [TypeConverter("ObroVik.XL.Design.OBDELIXForCheckingPurposesConverter, ObroVik.XL.2005.Design"), Editor("ObroVik.XL.Design.OBDELIXXlProgIdEditor, ObroVik.XL.2005.Design", typeof(System.Drawing.Design.UITypeEditor))]
        [SupportedInVisualDesigner]
        public string TaskPaneClassName
        {
            get { return taskPaneClassName; }
            set
            {
                // Changing the class invalidates existing instances, so at run time they are all
                // dropped and will be created anew with the new class.
                if (!Globals.CompareOBDELIXStrings(taskPaneClassName, value))
                {
                    Log.AddMessage("OBDELIXExcelTaskPanesCollectionItem.SetFormClassName");
                    taskPaneClassName = value;
                    if (!DesignMode)
                    {
                        DeleteAllForms();
                    }
                }
            }
        }
        /// <summary>
        /// If false, no OBDELIXExcelTaskPane instances will be created and shown.
        /// </summary>
        [Browsable(true), Description("If false, no OBDELIXExcelTaskPane instances will be created and shown."), DefaultValue(true)]
        [SupportedInVisualDesigner]
        public bool Enabled
        {
            get { return enabled; }
            set
            {
                if (enabled != value)
                {
                    Log.AddMessage("OBDELIXExcelTaskPanesCollectionItem.SetEnabled");
                    enabled = value;
                    // Both enabling and disabling drop all instances at run time.
                    if (!DesignMode)
                    {
                        DeleteAllForms();
                    }
                }
            }
        }
        /// <summary>
        /// Specifies the splitter. If this property is set to None, the corresponding OBDELIXExcelTaskPane can be resized programmatically.
        /// </summary>
        [Browsable(true), Description("Specifies the splitter. If this property is set to None, the corresponding OBDELIXExcelTaskPane can be resized programmatically."), DefaultValue(OBDELIXExcelSplitter.Standard)]
        public OBDELIXExcelSplitter Splitter
        {
            get { return splitter; }
            set
            {
                Log.AddMessage("OBDELIXExcelTaskPanesCollectionItem.SetSplitter");
                splitter = value;
            }
        }
        /// <summary>
        /// Returns or sets the splitter size for instances of an OBDELIXExcelTaskPane specified in the TaskPaneClassName property.
        /// </summary>
        [Browsable(true), Description("Returns or sets the splitter size for instances of an OBDELIXExcelTaskPane specified in the TaskPaneClassName property."), DefaultValue(4)]
        public int SplitterSize
        {
            get { return splitterSize; }
            set
            {
                if (splitterSize != value)
                {
                    splitterSize = value;
                    // Clamped to the range 4..20 before being pushed to live panes, so a value of
                    // 30 is stored as 20 and a value of 1 as 4; the equality check above compares
                    // the raw value, so setting 30 twice re-clamps and re-pushes 20.
                    if (splitterSize > 20) splitterSize = 20;
                    if (splitterSize < 4) splitterSize = 4;
                    Log.AddMessage("OBDELIXExcelTaskPanesCollectionItem.SetSplitterSize");
                    for (int i = 0; i < this.taskPaneInstances.Count; i++)
                    {
                        OBDELIXExcelTaskPane iForm = this.taskPaneInstances[i];
                        if (iForm != null) iForm.SetSplitterSize(splitterSize);
                    }
                }
            }
        }
        /// <summary>
        /// Returns or sets a value of the OBDELIXRegionState type that specify the default state of the region to which the forms created by the current OBDELIXExcelTaskPanesCollectionItem will be embedded. The value specified by this property is applied only once - if no Add-in Express forms were ever embedded in the regions specified by the current OBDELIXExcelTaskPanesCollectionItem when your add-in is run on a given PC for the very first time. In all other circumstances, the state of the region is controlled by the user.
        /// </summary>
        [Browsable(true), Description("Returns or sets a value of the OBDELIXRegionState type that specify the default state of the region to which the forms created by the current OBDELIXExcelTaskPanesCollectionItem will be embedded. The value specified by this property is applied only once - if no Add-in Express forms were ever embedded in the regions specified by the current OBDELIXExcelTaskPanesCollectionItem when your add-in is run on a given PC for the very first time. In all other circumstances, the state of the region is controlled by the user."), DefaultValue(OBDELIXRegionState.Normal)]
        public OBDELIXRegionState DefaultRegionState
        {
            get { return defaultRegionState; }
            set
            {
                if (this.defaultRegionState != value)
                {
                    this.defaultRegionState = value;
                    // A hidden default is not accepted while the hidden state is disallowed and is
                    // turned into minimized, which then also forces the header on below.
                    if (!this.isHiddenStateAllowed && this.defaultRegionState == OBDELIXRegionState.Hidden)
                    {
                        this.defaultRegionState = OBDELIXRegionState.Minimized;
                    }
                    // A minimized region needs its header, so AlwaysShowHeader is forced on
                    // through its setter.
                    if (this.defaultRegionState == OBDELIXRegionState.Minimized)
                    {
                        this.AlwaysShowHeader = true;
                    }
                }
            }
        }
        /// <summary>
        /// Returns or sets a string value that can be used to store data associated with the OBDELIXExcelTaskPanesCollectionItem.
        /// </summary>
        [Browsable(true), Description("Returns or sets a string value that can be used to store data associated with the OBDELIXExcelTaskPanesCollectionItem."), DefaultValue("")]
        public string Tag
        {
            get { return tag; }
            set { tag = value; }
        }
        /// <summary>
        /// Returns the OBDELIXExcelTaskPane instance which is currently shown (or hidden).
        /// </summary>
        [Browsable(false)]
        [Description("Returns the OBDELIXExcelTaskPane instance which is currently shown (or hidden).")]
        public OBDELIXExcelTaskPane TaskPaneInstance
        {
            get
            {
                if (this.taskPaneInstances.Count == 0) return null;

                IntPtr curHandle = IntPtr.Zero;
                // In MDI mode the pane belonging to the active workbook window is returned;
                // otherwise the one owned by the main host window. The result is null when no
                // instance matches.
                if (FormsManager.IsMDI)
                    curHandle = FormsManager.GetExcelActiveWindowHandle();
                else
                    curHandle = FormsManager.HostHandle;

                foreach (OBDELIXExcelTaskPane pane in taskPaneInstances)
                {
                    if (pane.HostHandle == curHandle)
                        return pane;
                }

                return null;

            }
        }
        /// <summary>
        /// Returns the collection of created TaskPane instances.
        /// </summary>
        [Browsable(false), Description("Returns the collection of created TaskPane instances.")]
        public OBDELIXExcelTaskPaneInstancesCollection TaskPaneInstances
        {
            get { return taskPaneInstancesCollection; }
        }
        /// <summary>
        /// Returns or sets a Boolean value specifying if the user can drag-and-drop forms created by the current OBDELIXExcelTaskPanesCollectionItem to the regions specified by the AllowedDropRegions property of the same OBDELIXExcelTaskPanesCollectionItem.
        /// </summary>
        [Browsable(true), Description("Returns or sets a Boolean value specifying if the user can drag-and-drop forms created by the current OBDELIXExcelTaskPanesCollectionItem to the regions specified by the AllowedDropRegions property of the same OBDELIXExcelTaskPanesCollectionItem."), DefaultValue(false)]
        [SupportedInVisualDesigner]
        public bool IsDragDropAllowed
        {
            get { return isDragDropAllowed; }
            set
            {
                isDragDropAllowed = value;
                if (isDragDropAllowed)
                {
                    // Writes the field directly rather than through AlwaysShowHeader, so the
                    // header is forced on even when the flag was already equal; the setter is not
                    // guarded by an equality check, so every set re-adds the current position to
                    // the allowed drop positions.
                    this.alwaysShowHeader = true;
                    AddCurrentPositionToAllowedDropPositions();
                }
            }
        }
        /// <summary>
        /// If set to true, the color of the current Office theme is used to paint the background of OBDELIXExcelTaskPane. Otherwise, the color set at design-time is used.
        /// </summary>
        [Browsable(true), Description("If set to true, the color of the current Office theme is used to paint the background of OBDELIXExcelTaskPane. Otherwise, the color set at design-time is used."), DefaultValue(true)]
        public bool UseOfficeThemeForBackground
        {
            get { return useOfficeThemeForBackground; }
            set
            {
                if (useOfficeThemeForBackground != value)
                {
                    useOfficeThemeForBackground = value;
                    foreach (OBDELIXExcelTaskPane iForm in this.taskPaneInstances)
                    {
                        if (iForm != null)
                            if (useOfficeThemeForBackground)
                                iForm.BackColor = iForm.GetBackColor();
                            else
                                iForm.BackColor = iForm.oldBackColor;
                    }
                }
            }
        }
        /// <summary>
        /// Returns or sets a Boolean value specifying the display of the pane created by the current OBDELIXExcelTaskPanesCollectionItem when the region is reduced to the size of the form caption (i.e. when it is in the minimized state) and the user clicks on the form caption. If the value is true, the region will be restored to the normal state. If the value is false, the form will pop-up overlaying the adjoining part of the Excel window, in which the form is embedded.
        /// </summary>
        [Browsable(true), Description("Returns or sets a Boolean value specifying the display of the pane created by the current OBDELIXExcelTaskPanesCollectionItem when the region is reduced to the size of the form caption (i.e. when it is in the minimized state) and the user clicks on the form caption. If the value is true, the region will be restored to the normal state. If the value is false, the form will pop-up overlaying the adjoining part of the Excel window, in which the form is embedded."), DefaultValue(false)]
        public bool RestoreFromMinimizedState
        {
            get { return restoreFromMinimizedState; }
            set
            {
                if (restoreFromMinimizedState != value)
                {
                    Log.AddMessage("SetExpandFromMinimizedState");
                    restoreFromMinimizedState = value;
                }
            }
        }
        /// <summary>
        /// Returns or sets a value (or a combination of values) of the OBDELIXExcelAllowedDropPositions type, specifying the regions to which and from which the user can drag-and-drop the forms created by the current OBDELIXExcelTaskPanesCollectionItem.
        /// </summary>
        [Browsable(true), Description("Returns or sets a value (or a combination of values) of the OBDELIXExcelAllowedDropPositions type, specifying the regions to which and from which the user can drag-and-drop the forms created by the current OBDELIXExcelTaskPanesCollectionItem."), DefaultValue(OBDELIXExcelAllowedDropPositions.Unknown)]
        [Editor("ObroVik.XL.Design.OBDELIXExcelAllowedDropPositionsEditor, ObroVik.XL.2005.Design", typeof(System.Drawing.Design.UITypeEditor))]
        [TypeConverter("ObroVik.XL.Design.OBDELIXExcelAllowedDropPositionsConvertor, ObroVik.XL.2005.Design")]
        public OBDELIXExcelAllowedDropPositions AllowedDropPositions
        {
            get { return allowedDropPositions; }
            set
            {
                if (allowedDropPositions != value)
                {
                    Log.AddMessage("OBDELIXExcelTaskPaneCollectionItem.SetAllowedDropRegions");
                    allowedDropPositions = value;
                    // Re-adds the current position after the caller's value replaces the set, so
                    // assigning a mask that omits it still keeps the current region allowed.
                    AddCurrentPositionToAllowedDropPositions();
                }
            }
        }

        /// <summary>
        /// Determines whether to show a frame arround the region or not to show.
        /// </summary>
        [Browsable(true), Description("Determines whether to show a frame arround the region or not to show."), DefaultValue(OBDELIXRegionBorderStyle.FixedSingle)]
        public OBDELIXRegionBorderStyle RegionBorder
        {
            get { return this._regionBorder; }
            set
            {
                this._regionBorder = value;
            }
        }
        #endregion
    } 
    #endregion
}
