// Stands in for the spreadsheet host's interop (Microsoft.Office.Interop.Excel): the host application.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    /// <summary>
    /// The spreadsheet host. CreateObject("Excel.Application") finds it by its ProgId.
    /// </summary>
    [ComVisible(true), ProgId("Excel.Application")]
    public class Application : _Application
    {
        internal readonly List<XlWorkbook> books = new List<XlWorkbook>();
        internal XlWorkbook active;

        public event AppEvents_WorkbookAfterSaveEventHandler WorkbookAfterSave;

        public string Name
        {
            get { return "Microsoft Excel"; }
        }

        public string Version
        {
            // The version is fixed in this stub, whereas Excel reports the version of the copy
            // that is running.
            get { return "16.0"; }
        }

        public bool Visible { get; set; }

        public Workbooks Workbooks
        {
            get { return new XlWorkbooks(this); }
        }

        public Workbook ActiveWorkbook
        {
            get { return ComObject.Wrap<Workbook>(active); }
        }

        public object ActiveSheet
        {
            get { return active == null ? null : new XlWorksheet(active, active.ActiveSheet); }
        }

        public Range ActiveCell
        {
            get
            {
                if (active == null)
                    return null;
                var ws = active.ActiveSheet;
                return ComObject.Wrap<Range>(new XlRange(active, (ws.ActiveCell ?? ws.Cell(1, 1)).AsRange()));
            }
        }

        internal void OnWorkbookAfterSave(XlWorkbook wb)
        {
            // Success is always true in this stub, whereas Excel passes false when the save did
            // not succeed.
            WorkbookAfterSave?.Invoke(ComObject.Wrap<Workbook>(wb), true);
        }
    }

    internal class XlWorkbooks : Workbooks, IEnumerable
    {
        private readonly Application app;

        public XlWorkbooks(Application app)
        {
            this.app = app;
        }

        public int Count
        {
            get { return app.books.Count; }
        }

        // A template opens as a new, unsaved workbook named after it, as the host does.
        public Workbook Add(object Template = null)
        {
            string template = Template as string;
            string name = template == null ? "Book" : System.IO.Path.GetFileNameWithoutExtension(template);
            int n = 1;
            while (app.books.Any(b => b.Name == name + n))
                n++;
            return Opened(new XlWorkbook(app, template == null ? null : System.IO.Path.GetFullPath(template), name + n, ""));
        }

        public Workbook Open(string Filename)
        {
            string path = System.IO.Path.GetFullPath(Filename);
            // Opening a file that is already open adds another workbook in this stub, whereas
            // Excel returns the one already open.
            return Opened(new XlWorkbook(app, path, System.IO.Path.GetFileName(path), System.IO.Path.GetDirectoryName(path)));
        }

        public IEnumerator GetEnumerator()
        {
            return app.books.Cast<Workbook>().ToList().GetEnumerator();
        }

        private Workbook Opened(XlWorkbook wb)
        {
            app.books.Add(wb);
            app.active = wb;
            return wb;
        }
    }
}
