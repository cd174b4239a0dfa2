// Stand-in for Independentsoft.Office.Word.Tables (Independentsoft.Office library): tables, rows
// and cells of a DOCX document, as live views of DocumentFormat.OpenXml elements.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace Independentsoft.Office.Word.Tables
{
    /// <summary>A row of a table.</summary>
    public interface IRowContent
    {
        IRowContent Clone();
    }

    public class Table : WordElement, IBlockElement
    {
        internal Table(W.Table table) : base(table)
        {
            Content = new RowCollection(table);
        }

        public RowCollection Content { get; }
    }

    public class Row : WordElement, IRowContent
    {
        internal Row(W.TableRow row) : base(row) { }

        /// <summary>The cells of the row.</summary>
        public IList<Cell> Content
        {
            get { return Element.Elements<W.TableCell>().Select(c => new Cell(c)).ToList(); }
        }

        /// <summary>A deep copy of the row, not yet in any table.</summary>
        public IRowContent Clone()
        {
            return new Row((W.TableRow)Element.CloneNode(true));
        }
    }

    public class Cell : WordElement
    {
        internal Cell(W.TableCell cell) : base(cell)
        {
            Content = new BlockElementCollection(cell);
        }

        public BlockElementCollection Content { get; }
    }

    /// <summary>The rows of a table; enumerating takes a copy, so rows may be moved meanwhile.</summary>
    public class RowCollection : IEnumerable<IRowContent>
    {
        private readonly W.Table _table;

        internal RowCollection(W.Table table)
        {
            _table = table;
        }

        private List<W.TableRow> Rows
        {
            get { return _table.Elements<W.TableRow>().ToList(); }
        }

        public int Count
        {
            get { return Rows.Count; }
        }

        public IRowContent this[int index]
        {
            get { return new Row(Rows[index]); }
        }

        public void Insert(int index, IRowContent row)
        {
            var element = ((Row)row).Element;
            if (element.Parent != null)
                element.Remove();
            var rows = Rows;
            if (index < rows.Count)
                rows[index].InsertBeforeSelf(element);
            else if (rows.Count > 0)
                rows[rows.Count - 1].InsertAfterSelf(element);
            else
                _table.AppendChild(element);
        }

        public bool Remove(IRowContent row)
        {
            var element = ((Row)row).Element;
            if (element.Parent != _table)
                return false;
            element.Remove();
            return true;
        }

        public IEnumerator<IRowContent> GetEnumerator()
        {
            return Rows.Select(r => (IRowContent)new Row(r)).ToList().GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
