// Stands in for the spreadsheet host's interop (Microsoft.Office.Interop.Excel): the interfaces its callers use.
using System.Collections;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    // The interfaces are COM interfaces so that the objects handed out through ComObject.Wrap
    // can be called through them and released with Marshal.ReleaseComObject, as in the host.

    [ComImport, Guid("B3E4C0A1-2F61-4E0C-9A51-6D1B7E0C4A01"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface _Application
    {
        /// <summary>
        /// Excel's own interfaces are dual and can be reached through IDispatch; this one and the
        /// others in this file are IUnknown-only.
        /// </summary>
        Range ActiveCell { get; }
        Workbook ActiveWorkbook { get; }
        object ActiveSheet { get; }
        Workbooks Workbooks { get; }
        bool Visible { get; set; }
    }

    [ComImport, Guid("B3E4C0A1-2F61-4E0C-9A51-6D1B7E0C4A02"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface Workbooks
    {
        int Count { get; }
        Workbook Add(object Template = null);
        Workbook Open(string Filename);
        IEnumerator GetEnumerator();
    }

    [ComImport, Guid("B3E4C0A1-2F61-4E0C-9A51-6D1B7E0C4A03"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface Workbook
    {
        string Name { get; }
        string FullName { get; }
        string Path { get; }
        Names Names { get; }
        Sheets Worksheets { get; }
        Sheets Sheets { get; }
        void Activate();
        void Save();
        void SaveAs(object Filename, object FileFormat = null);
    }

    [ComImport, Guid("B3E4C0A1-2F61-4E0C-9A51-6D1B7E0C4A04"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface Sheets
    {
        int Count { get; }
        object this[object Index] { get; }
        IEnumerator GetEnumerator();
    }

    [ComImport, Guid("B3E4C0A1-2F61-4E0C-9A51-6D1B7E0C4A05"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface Worksheet
    {
        string Name { get; }
        Range UsedRange { get; }
        Range Cells { get; }
        Range Range(object Cell1, object Cell2 = null);
    }

    [ComImport, Guid("B3E4C0A1-2F61-4E0C-9A51-6D1B7E0C4A06"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface Range
    {
        object Value { get; set; }
        object Name { get; set; }
        string Address { get; }
        Worksheet Worksheet { get; }
        Range Cells { get; }
        Range this[object RowIndex, object ColumnIndex] { get; }
        Comment Comment { get; }
        Comment AddComment(object Text = null);
        Range Offset(object RowOffset = null, object ColumnOffset = null);
        void Activate();
        IEnumerator GetEnumerator();
    }

    [ComImport, Guid("B3E4C0A1-2F61-4E0C-9A51-6D1B7E0C4A07"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface Comment
    {
        string Text(object Text = null);
        void Delete();
    }

    [ComImport, Guid("B3E4C0A1-2F61-4E0C-9A51-6D1B7E0C4A08"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface Names
    {
        int Count { get; }
        Name Item(object Index);
        IEnumerator GetEnumerator();
    }

    [ComImport, Guid("B3E4C0A1-2F61-4E0C-9A51-6D1B7E0C4A09"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface Name
    {
        string Name { get; }
        Range RefersToRange { get; }
        void Delete();
    }

    public delegate void AppEvents_WorkbookAfterSaveEventHandler(Workbook Wb, bool Success);
}
