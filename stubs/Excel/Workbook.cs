// Stands in for the spreadsheet host's interop (Microsoft.Office.Interop.Excel): workbooks and sheets, kept in ClosedXML.
using System;
using System.Collections;
using System.Linq;
using ClosedXML.Excel;

namespace Microsoft.Office.Interop.Excel
{
    internal class XlWorkbook : Workbook
    {
        private readonly Application app;
        internal readonly XLWorkbook Book;

        public XlWorkbook(Application app, string file, string name, string path)
        {
            this.app = app;
            Book = file == null ? new XLWorkbook() : new XLWorkbook(file);
            if (Book.Worksheets.Count == 0)
                Book.Worksheets.Add("Sheet1");
            Name = name;
            Path = path;
        }

        public string Name { get; private set; }

        public string Path { get; private set; }

        public string FullName
        {
            get { return Path == "" ? Name : System.IO.Path.Combine(Path, Name); }
        }

        internal IXLWorksheet ActiveSheet
        {
            get { return Book.Worksheets.FirstOrDefault(w => w.TabActive) ?? Book.Worksheet(1); }
            set
            {
                foreach (var w in Book.Worksheets)
                    w.TabActive = w == value;
            }
        }

        public Names Names
        {
            get { return ComObject.Wrap<Names>(new XlNames(this)); }
        }

        public Sheets Worksheets
        {
            get { return new XlSheets(this); }
        }

        public Sheets Sheets
        {
            get { return new XlSheets(this); }
        }

        public void Activate()
        {
            // Activate here only records the workbook as the application's active one; the host
            // interop also brings the workbook's window to the front.
            app.active = this;
        }

        // A workbook never saved goes to the current folder under its name, as .xlsx.
        public void Save()
        {
            SaveAs(Path == "" ? Name + ".xlsx" : FullName);
        }

        // ClosedXML writes Open XML only, so the file name's extension decides and FileFormat is not read.
        public void SaveAs(object Filename, object FileFormat = null)
        {
            string file = System.IO.Path.GetFullPath((string)Filename);
            Book.SaveAs(file);
            Name = System.IO.Path.GetFileName(file);
            Path = System.IO.Path.GetDirectoryName(file);
            app.OnWorkbookAfterSave(this);
        }
    }

    internal class XlSheets : Sheets, IEnumerable
    {
        private readonly XlWorkbook wb;

        public XlSheets(XlWorkbook wb)
        {
            this.wb = wb;
        }

        public int Count
        {
            get { return wb.Book.Worksheets.Count; }
        }

        // Index is 1-based or a sheet name.
        public object this[object Index]
        {
            get
            {
                var name = Index as string;
                return new XlWorksheet(wb, name != null ? wb.Book.Worksheet(name) : wb.Book.Worksheet(Convert.ToInt32(Index)));
            }
        }

        public IEnumerator GetEnumerator()
        {
            return wb.Book.Worksheets.Select(w => new XlWorksheet(wb, w)).ToList().GetEnumerator();
        }
    }

    internal class XlWorksheet : Worksheet
    {
        private readonly XlWorkbook wb;
        private readonly IXLWorksheet sheet;

        public XlWorksheet(XlWorkbook wb, IXLWorksheet sheet)
        {
            this.wb = wb;
            this.sheet = sheet;
        }

        public string Name
        {
            get { return sheet.Name; }
        }

        // An empty sheet's used range is A1, as in the host.
        public Range UsedRange
        {
            get { return ComObject.Wrap<Range>(new XlRange(wb, sheet.RangeUsed() ?? sheet.Range(1, 1, 1, 1))); }
        }

        public Range Cells
        {
            get { return new XlRange(wb, sheet.Range(1, 1, XLHelper.MaxRowNumber, XLHelper.MaxColumnNumber)); }
        }

        public Range Range(object Cell1, object Cell2 = null)
        {
            // Cell1 is cast to string and Cell2 is joined as text, so Range objects passed as
            // arguments fail or give wrong addresses here, unlike the host interop, which accepts
            // Range arguments.
            return new XlRange(wb, sheet.Range(Cell2 == null ? (string)Cell1 : Cell1 + ":" + Cell2));
        }
    }
}
