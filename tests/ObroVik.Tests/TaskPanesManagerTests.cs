/*
 * Runs the Excel task pane manager, its item collection and its items through xUnit facts, each
 * building its own manager in a using block so it is disposed at the end. Most facts first give
 * the manager an owner module with SetOwner, then add a pane item through AddPaneItem, then call
 * the manager or item and check the result. Facts that change the manager's static State or write
 * to the registry undo those changes in finally blocks, because State outlives any single manager.
 * The empty classes below supply owner and pane types; only their names and base classes matter to
 * the manager.
 */
using System;
using System.IO;
using Microsoft.Win32;
using ObroVik.Extensions;
using ObroVik.XL;
using Xunit;

// The manager keeps process-wide singletons, so the tests run one after another.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ObroVik.Tests
{
    /// <summary>
    /// Empty owner and pane types: SetOwnerAcceptsOnlyTheFourBaseNames expects TestAddin and
    /// TestExcelAddin to be accepted as owners and DerivedAddin, one level below TestAddin, to be
    /// refused.
    /// </summary>
    public class TestAddin : OBDELIXAddinModule { }
    public class OBDELIXExcelAddin : OBDELIXAddinModule { }
    public class TestExcelAddin : OBDELIXExcelAddin { }
    public class DerivedAddin : TestAddin { }
    public class TestPane : OBDELIXExcelTaskPane { }
    public class OtherPane : OBDELIXExcelTaskPane { }

    // What the add-in reads of the spreadsheet application
    public class FakeExcel
    {
        /// <summary>
        /// Name and UserControl are fixed; Version is settable so a fact can pass "15.0" to read
        /// the version directly or "" to force the registry fallback.
        /// </summary>
        public string Name { get { return "Microsoft Excel"; } }
        public string Version { get; set; }
        public bool UserControl { get { return true; } }
    }

    public class TaskPanesManagerTests
    {
        /// <summary>
        /// Returns a new item already in manager.Items whose TaskPaneClassName is TestPane's full
        /// name, so CreateTaskPaneInstance can build a TestPane; the handle 0x1234 sent first comes
        /// back as pane.HostHandle.
        /// </summary>
        private static OBDELIXExcelTaskPanesCollectionItem AddPaneItem(OBDELIXExcelTaskPanesManager manager)
        {
            // The XL hook's host-activated command sets the host handle, so no window is looked up.
            manager.OnCustomCommand((nint)(int)Enums.ADXXCommands.ADXXC_GETXLHANDLEMESSAGEID, (nint)0x1234);
            OBDELIXExcelTaskPanesCollectionItem item = manager.Items.Add(new OBDELIXExcelTaskPanesCollectionItem());
            item.TaskPaneClassName = typeof(TestPane).FullName;
            return item;
        }

        [Fact]
        public void CollectionAddsOnceRemovesCopiesAndClears()
        {
            using (OBDELIXExcelTaskPanesManager manager = new OBDELIXExcelTaskPanesManager())
            {
                var a = new OBDELIXExcelTaskPanesCollectionItem();
                var b = new OBDELIXExcelTaskPanesCollectionItem();
                manager.Items.Add(a);
                // Adding an item that is already in the collection returns that same item without
                // storing it twice, so the count is 2 after b is added.
                Assert.Same(a, manager.Items.Add(a));
                manager.Items.Add(b);
                Assert.Equal(2, manager.Items.Count);
                // Each item points back to the collection that holds it; the Copy below moves that
                // pointer to the copy.
                Assert.Same(manager.Items, a.Collection);

                OBDELIXExcelTaskPanesCollection copy = manager.Items.Copy();
                Assert.Equal(2, copy.Count);
                Assert.Same(copy, a.Collection);
                // The copy shares the items: empty it without disposing them, or its finalizer would dispose them again.
                ((System.Collections.CollectionBase)copy).Clear();

                // The second Remove of the same item is ignored, and neither Remove nor RemoveAt
                // disposes anything, since b.disposed stays false.
                manager.Items.Remove(a);
                manager.Items.Remove(a);
                Assert.Equal(1, manager.Items.Count);
                manager.Items.RemoveAt(0);
                Assert.Equal(0, manager.Items.Count);
                Assert.False(b.disposed);

                manager.Items.Add(a);
                manager.Items.Add(b);
                // Clear, unlike Remove, disposes every item it held.
                manager.Items.Clear();
                Assert.Equal(0, manager.Items.Count);
                Assert.True(a.disposed && b.disposed);

                // Items that a copy took over leave the original too when it is cleared.
                manager.Items.Add(new OBDELIXExcelTaskPanesCollectionItem());
                OBDELIXExcelTaskPanesCollection other = manager.Items.Copy();
                manager.Items.Clear();
                // Adding the two counts together checks that neither collection still holds the
                // cleared item.
                Assert.Equal(0, manager.Items.Count + other.Count);
            }
        }

        [Fact]
        public void ItemPropertyRules()
        {
            var item = new OBDELIXExcelTaskPanesCollectionItem();
            // SplitterSize is clamped to the range 4 to 20, so 30 reads back as 20 and 1 as 4.
            item.SplitterSize = 30;
            Assert.Equal(20, item.SplitterSize);
            item.SplitterSize = 1;
            Assert.Equal(4, item.SplitterSize);

            // The last allowed state cannot be taken away.
            item.IsHiddenStateAllowed = false;
            // With Hidden and Normal both disallowed, only Minimized is left, and
            // DefaultRegionState is moved there instead of staying on a disallowed state.
            item.IsNormalStateAllowed = false;
            Assert.Equal(OBDELIXRegionState.Minimized, item.DefaultRegionState);
            item.IsMinimizedStateAllowed = false;
            Assert.True(item.IsMinimizedStateAllowed);

            var states = new OBDELIXExcelTaskPanesCollectionItem();
            states.IsHiddenStateAllowed = false;
            // A default of Hidden is turned into Minimized once Hidden is disallowed, and
            // AlwaysShowHeader reads true for this item.
            states.DefaultRegionState = OBDELIXRegionState.Hidden;
            Assert.Equal(OBDELIXRegionState.Minimized, states.DefaultRegionState);
            Assert.True(states.AlwaysShowHeader);

            var drag = new OBDELIXExcelTaskPanesCollectionItem();
            drag.IsDragDropAllowed = true;
            // While drag and drop is allowed, AlwaysShowHeader stays true even when it is set to
            // false.
            drag.AlwaysShowHeader = false;
            Assert.True(drag.AlwaysShowHeader);
            drag.Position = OBDELIXExcelTaskPanePosition.Left;
            // Setting the allowed drop positions keeps the side the pane is on: setting Top while
            // the pane is on the Left reads back as Top | Left.
            drag.AllowedDropPositions = OBDELIXExcelAllowedDropPositions.Top;
            Assert.Equal(OBDELIXExcelAllowedDropPositions.Top | OBDELIXExcelAllowedDropPositions.Left, drag.AllowedDropPositions);
        }

        [Fact]
        public void CreateTaskPaneInstanceCreatesTheNamedClassOnceOutsideMdi()
        {
            using (OBDELIXExcelTaskPanesManager manager = new OBDELIXExcelTaskPanesManager())
            {
                manager.SetOwner(new TestAddin());
                OBDELIXExcelTaskPanesCollectionItem item = AddPaneItem(manager);
                Exception error = null;
                // The handler keeps the reported exception and sets Handled, so the
                // duplicate-creation error below is only recorded here.
                manager.OBDELIXError += (s, e) => { error = e.Exception; e.Handled = true; };

                // The first call builds the class named by TaskPaneClassName, links the pane back
                // to its item and gives it the host handle set in AddPaneItem.
                OBDELIXExcelTaskPane pane = item.CreateTaskPaneInstance();
                Assert.IsType<TestPane>(pane);
                Assert.Same(item, pane.Item);
                Assert.Equal((IntPtr)0x1234, pane.HostHandle);

                // A second call for the same item returns null and reports an "already exists"
                // error, and the item still holds exactly one instance.
                Assert.Null(item.CreateTaskPaneInstance());
                Assert.Contains("already exists", error.Message);
                Assert.Equal(1, item.TaskPaneInstances.Count);

                // Another class or disabling the item drops the instances.
                item.TaskPaneClassName = typeof(OtherPane).FullName;
                Assert.Equal(0, item.TaskPaneInstances.Count);
                Assert.True(pane.IsDisposed);
                // After the class changes, an OtherPane can be created; disabling the item then
                // removes that instance as well.
                Assert.IsType<OtherPane>(item.CreateTaskPaneInstance());
                item.Enabled = false;
                Assert.Equal(0, item.TaskPaneInstances.Count);
            }
        }

        [Fact]
        public void BeforeTaskPaneInstanceCreateCancelsOrChoosesTheType()
        {
            using (OBDELIXExcelTaskPanesManager manager = new OBDELIXExcelTaskPanesManager())
            {
                manager.SetOwner(new TestAddin());
                OBDELIXExcelTaskPanesCollectionItem item = AddPaneItem(manager);
                bool cancel = true;
                // The handler both cancels and swaps the class. While cancel is true nothing is
                // created and no instance is kept; once it is false, the swapped type OtherPane is
                // built instead of TestPane.
                manager.OBDELIXBeforeTaskPaneInstanceCreate += (s, e) => { e.Cancel = cancel; e.TaskPaneClassType = typeof(OtherPane); };

                Assert.Null(item.CreateTaskPaneInstance());
                Assert.Equal(0, item.TaskPaneInstances.Count);
                cancel = false;
                Assert.IsType<OtherPane>(item.CreateTaskPaneInstance());
            }
        }

        [Fact]
        public void ErrorHandledSkipsTheDefaultHandling()
        {
            using (OBDELIXExcelTaskPanesManager manager = new OBDELIXExcelTaskPanesManager())
            {
                bool handled = true;
                // The lambda reads the captured handled variable when it runs, so changing it
                // between the two ProcessError calls switches the outcome.
                manager.OBDELIXError += (s, e) => e.Handled = handled;
                // A unique marker keeps text left in Log.FileName by earlier runs from affecting
                // the log check.
                string marker = "error " + Guid.NewGuid();
                manager.ProcessError(new Exception(marker), manager, "test");
                // While the error is handled, the marker must not reach the log (a missing log
                // file also passes). Once it is unhandled, the default handling writes the marker
                // there.
                Assert.False(File.Exists(Log.FileName) && File.ReadAllText(Log.FileName).Contains(marker));
                handled = false;
                manager.ProcessError(new Exception(marker), manager, "test");
                Assert.Contains(marker, File.ReadAllText(Log.FileName));
            }
        }

        [Fact]
        public void SetOwnerAcceptsOnlyTheFourBaseNames()
        {
            // Three managers are used so that each SetOwner call is judged on a fresh instance.
            using (OBDELIXExcelTaskPanesManager accepted = new OBDELIXExcelTaskPanesManager())
            using (OBDELIXExcelTaskPanesManager named = new OBDELIXExcelTaskPanesManager())
            using (OBDELIXExcelTaskPanesManager refused = new OBDELIXExcelTaskPanesManager())
            {
                var module = new TestAddin();
                accepted.SetOwner(module);
                Assert.Same(module, accepted.AddinModule);
                named.SetOwner(new TestExcelAddin());
                Assert.NotNull(named.AddinModule);
                // DerivedAddin inherits from the accepted TestAddin but is refused, leaving
                // AddinModule null, so being an OBDELIXAddinModule through inheritance is not
                // enough.
                refused.SetOwner(new DerivedAddin());
                Assert.Null(refused.AddinModule);
            }
        }

        [Fact]
        public void VersionFromTheVersionStringAndFromTheRegistry()
        {
            using (OBDELIXExcelTaskPanesManager manager = new OBDELIXExcelTaskPanesManager())
            {
                var module = new TestAddin();
                manager.SetOwner(module);
                // The host connects the module; its initialize event reaches the manager through the sink.
                module.OnConnection(new FakeExcel { Version = "15.0" });
                // A host reporting version "15.0" becomes ExcelAppObj and is read as v2013.
                Assert.Same(module.HostApplication, manager.ExcelAppObj);
                Assert.Equal(OBDELIXExcelVersion.v2013, manager.ExcelVersion);
            }
            // With an empty Version the manager falls back to the default value of
            // HKCR\Excel.Application\CurVer. Here that is Excel.Application.14, which gives v2010
            // and is kept as HostVersion.
            RegistryKey curVer = Registry.ClassesRoot.CreateSubKey("Excel.Application").CreateSubKey("CurVer");
            curVer.SetValue(String.Empty, "Excel.Application.14");
            curVer.Close();
            try
            {
                using (OBDELIXExcelTaskPanesManager manager = new OBDELIXExcelTaskPanesManager())
                {
                    var module = new TestAddin();
                    manager.SetOwner(module);
                    module.OnConnection(new FakeExcel { Version = "" });
                    Assert.Equal(OBDELIXExcelVersion.v2010, manager.ExcelVersion);
                    Assert.Equal("Excel.Application.14", manager.HostVersion);
                }
            }
            finally
            {
                // The key and the static State are reset even when an assertion fails, so later
                // facts start clean.
                Registry.ClassesRoot.DeleteSubKeyTree("Excel.Application");
                OBDELIXExcelTaskPanesManager.State.Restore();
            }
        }

        [Fact]
        public void PositionIsSavedToAndLoadedFromTheRegistry()
        {
            // A subkey named with a fresh GUID keeps positions saved by earlier runs out of this
            // fact.
            string keyName = @"Software\ObroVikTests\" + Guid.NewGuid().ToString("N");
            try
            {
                using (OBDELIXExcelTaskPanesManager manager = new OBDELIXExcelTaskPanesManager())
                {
                    // The module's RegistryKey is the base; the fact expects the position under
                    // ADXXLForm, in a subkey named after the item type with its index 0.
                    manager.SetOwner(new TestAddin { RegistryKey = keyName });
                    OBDELIXExcelTaskPanesCollectionItem item = AddPaneItem(manager);
                    item.IsDragDropAllowed = true;
                    // Positions are saved only once the manager is initialized.
                    OBDELIXExcelTaskPanesManager.State.isInitializeComplete = true;
                    item.Position = OBDELIXExcelTaskPanePosition.Top;
                    // Restoring State before the second move means Left is set without being
                    // saved, so the registry keeps Top, and loading it moves the item back from
                    // Left to Top.
                    OBDELIXExcelTaskPanesManager.State.Restore();
                    item.Position = OBDELIXExcelTaskPanePosition.Left;

                    using (RegistryKey key = Registry.CurrentUser.OpenSubKey(keyName + @"\ADXXLForm\OBDELIXExcelTaskPanesCollectionItem0"))
                        Assert.Equal((int)OBDELIXExcelTaskPanePosition.Top, key.GetValue("Position"));
                    manager.LoadPositionsFromRegistry();
                    Assert.Equal(OBDELIXExcelTaskPanePosition.Top, item.Position);
                }
            }
            finally
            {
                OBDELIXExcelTaskPanesManager.State.Restore();
                Registry.CurrentUser.DeleteSubKeyTree(keyName);
            }
        }

        [Fact]
        public void DropPositionAndLayoutMappings()
        {
            using (OBDELIXExcelTaskPanesManager manager = new OBDELIXExcelTaskPanesManager())
            {
                Assert.Equal(OBDELIXExcelAllowedDropPositions.Top, OBDELIXExcelTaskPanesManager.ConvertPositionToAllowedDropPosition(OBDELIXExcelTaskPanePosition.Top));
                Assert.Equal(OBDELIXExcelAllowedDropPositions.Unknown, OBDELIXExcelTaskPanesManager.ConvertPositionToAllowedDropPosition(OBDELIXExcelTaskPanePosition.Unknown));
                // GetOBDELIXWindowLayout takes a single drop flag; a combined value such as Left |
                // Top throws a plain Exception.
                Assert.Equal(OBDELIXWindowLayout.Right, manager.GetOBDELIXWindowLayout(OBDELIXExcelAllowedDropPositions.Right));
                Assert.Throws<Exception>(() => manager.GetOBDELIXWindowLayout(OBDELIXExcelAllowedDropPositions.Left | OBDELIXExcelAllowedDropPositions.Top));
                // For XLMain, a side layout maps to the same position and Client maps to Unknown;
                // XLMain7 throws even for a side layout.
                Assert.Equal(OBDELIXExcelTaskPanePosition.Bottom, manager.GetPosition(ObdelixItemType.XLMain, OBDELIXWindowLayout.Bottom));
                Assert.Equal(OBDELIXExcelTaskPanePosition.Unknown, manager.GetPosition(ObdelixItemType.XLMain, OBDELIXWindowLayout.Client));
                Assert.Throws<Exception>(() => manager.GetPosition(ObdelixItemType.XLMain7, OBDELIXWindowLayout.Left));

                var item = manager.Items.Add(new OBDELIXExcelTaskPanesCollectionItem());
                item.AllowedDropPositions = OBDELIXExcelAllowedDropPositions.Left | OBDELIXExcelAllowedDropPositions.Bottom;
                // CheckAllowedDropPosition tests the layout against the item's flags: Bottom is
                // among Left | Bottom, but Top is not.
                Assert.True(manager.CheckAllowedDropPosition(item, OBDELIXWindowLayout.Bottom));
                Assert.False(manager.CheckAllowedDropPosition(item, OBDELIXWindowLayout.Top));
                // GetObdelixLayout throws while the item's Position has not been set and returns
                // Right once Position is Right.
                Assert.Throws<Exception>(() => manager.GetObdelixLayout(item, ObdelixItemType.XLMain));
                item.Position = OBDELIXExcelTaskPanePosition.Right;
                Assert.Equal(OBDELIXWindowLayout.Right, manager.GetObdelixLayout(item, ObdelixItemType.XLMain));
            }
        }
    }
}
