// Stands in for the spreadsheet host's interop (Microsoft.Office.Interop.Excel): ranges, comments and workbook names, kept in ClosedXML.
using System;
using System.Collections;
using System.Linq;
using ClosedXML.Excel;

namespace Microsoft.Office.Interop.Excel
{
    internal class XlRange : Range, IEnumerable
    {
        private readonly XlWorkbook wb;
        private readonly IXLRange range;

        public XlRange(XlWorkbook wb, IXLRange range)
        {
            this.wb = wb;
            this.range = range;
        }

        private IXLCell First
        {
            get { return range.FirstCell(); }
        }

        // Reads the first cell; writing sets every cell of the range.
        public object Value
        {
            get
            {
                // Excel gives a two-dimensional array of values for a range of more than one cell;
                // this stub never does.
                XLCellValue v = First.Value;
                switch (v.Type)
                {
                    case XLDataType.Blank: return null;
                    case XLDataType.Boolean: return v.GetBoolean();
                    case XLDataType.Number: return v.GetNumber();
                    case XLDataType.DateTime: return v.GetDateTime();
                    case XLDataType.TimeSpan: return v.GetTimeSpan();
                    // An error cell gives ClosedXML's XLError value here, whereas Excel gives an
                    // integer error code.
                    case XLDataType.Error: return v.GetError();
                    default: return v.GetText();
                }
            }
            set
            {
                foreach (var c in range.Cells(false))
                    c.Value = XLCellValue.FromObject(value);
            }
        }

        // Assigning makes a workbook name that refers to this range; reading gives that name.
        public object Name
        {
            get
            {
                var n = wb.Book.DefinedNames.FirstOrDefault(d => d.Ranges.Any(r => r.RangeAddress.ToStringFixed() == range.RangeAddress.ToStringFixed()
                                                                                  && r.Worksheet == range.Worksheet));
                // A range with no name gives null in this stub, whereas Excel throws.
                return n == null ? null : new XlName(wb, n);
            }
            set { wb.Book.DefinedNames.Add((string)value, range); }
        }

        public string Address
        {
            get
            {
                string a = First.Address.ToStringFixed();
                return range.RangeAddress.NumberOfCells == 1 ? a : a + ":" + range.LastCell().Address.ToStringFixed();
            }
        }

        public Worksheet Worksheet
        {
            get { return new XlWorksheet(wb, range.Worksheet); }
        }

        public Range Cells
        {
            get { return new XlRange(wb, range); }
        }

        public Range this[object RowIndex, object ColumnIndex]
        {
            get
            {
                return new XlRange(wb, First.CellBelow(Convert.ToInt32(RowIndex) - 1).CellRight(Convert.ToInt32(ColumnIndex) - 1).AsRange());
            }
        }

        public Comment Comment
        {
            get { return First.HasComment ? new XlComment(First) : null; }
        }

        public Comment AddComment(object Text = null)
        {
            var comment = new XlComment(First);
            First.CreateComment();
            if (Text != null)
                comment.Text(Text);
            return comment;
        }

        public Range Offset(object RowOffset = null, object ColumnOffset = null)
        {
            int r = Convert.ToInt32(RowOffset ?? 0), c = Convert.ToInt32(ColumnOffset ?? 0);
            var a = range.RangeAddress;
            return new XlRange(wb, range.Worksheet.Range(a.FirstAddress.RowNumber + r, a.FirstAddress.ColumnNumber + c,
                                                          a.LastAddress.RowNumber + r, a.LastAddress.ColumnNumber + c));
        }

        // Makes the first cell the active cell and its sheet the active sheet.
        public void Activate()
        {
            // This stub switches to the range's sheet, whereas Excel throws when the range's sheet
            // is not the active one.
            wb.ActiveSheet = range.Worksheet;
            range.Worksheet.ActiveCell = First;
        }

        public IEnumerator GetEnumerator()
        {
            return range.Cells(false).Select(c => new XlRange(wb, c.AsRange())).ToList().GetEnumerator();
        }
    }

    internal class XlComment : Comment
    {
        private readonly IXLCell cell;

        public XlComment(IXLCell cell)
        {
            this.cell = cell;
        }

        // Replaces the comment's text and returns it.
        public string Text(object Text = null)
        {
            var comment = cell.GetComment();
            if (Text != null)
            {
                comment.ClearText();
                comment.AddText((string)Text);
            }
            return comment.Text;
        }

        public void Delete()
        {
            cell.Clear(XLClearOptions.Comments);
        }
    }

    internal class XlNames : Names, IEnumerable
    {
        private readonly XlWorkbook wb;

        public XlNames(XlWorkbook wb)
        {
            this.wb = wb;
        }

        public int Count
        {
            // Only workbook-scoped names are counted and listed here, whereas Excel's
            // Workbook.Names also holds names scoped to a single sheet.
            get { return wb.Book.DefinedNames.Count(); }
        }

        // Index is a name or 1-based.
        public Name Item(object Index)
        {
            var name = Index as string;
            return new XlName(wb, name != null ? wb.Book.DefinedNames.DefinedName(name) : wb.Book.DefinedNames.ElementAt(Convert.ToInt32(Index) - 1));
        }

        public IEnumerator GetEnumerator()
        {
            return wb.Book.DefinedNames.Select(n => new XlName(wb, n)).ToList().GetEnumerator();
        }
    }

    internal class XlName : Name
    {
        private readonly XlWorkbook wb;
        private readonly IXLDefinedName name;

        public XlName(XlWorkbook wb, IXLDefinedName name)
        {
            this.wb = wb;
            this.name = name;
        }

        public string Name
        {
            get { return name.Name; }
        }

        // Throws when the name refers to no range, as in the host.
        public Range RefersToRange
        {
            get { return new XlRange(wb, name.Ranges.First()); }
        }

        public void Delete()
        {
            name.Delete();
        }
    }
}
