/*
 * Holds one named table of string values for a template grid. Columns are added first, each
 * receiving the next index into the row arrays. Rows are then appended as arrays sized to the
 * column count and filled through the name-based indexer. AddColumn refuses once any row exists,
 * which keeps every row array as long as the column list.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using QuataVik.Core.Text;

namespace QuataVik.Core.PrintTemplatesSubstitution
{
	public class PrintTemplateSubstitionGrid
	{
		private string mName;

		private Dictionary<string, PrintTemplateSubstitionGrid.GridColumn> mColumns;

		/// <summary>
		/// Index given to the most recently added column; -1 means no columns, so mLastIndex + 1 is
		/// always the column count.
		/// </summary>
		private int mLastIndex;

		/// <summary>
		/// Stays null until the first AddRow; RowCount reports 0 in that state.
		/// </summary>
		private List<string[]> mValues;

		public string Name
		{
			get
			{
				return this.mName;
			}
		}

		public Dictionary<string, PrintTemplateSubstitionGrid.GridColumn> Columns
		{
			get
			{
				return this.mColumns;
			}
		}

		public int RowCount
		{
			get
			{
				if (this.mValues == null)
				{
					return 0;
				}
				return this.mValues.Count;
			}
		}

		[IndexerName("Value")]
		public string this[int row, string column]
		{
			get
			{
				PrintTemplateSubstitionGrid.GridColumn gridColumn;
				// The column name is resolved to its array position. An unknown name throws, and a
				// row index outside the list throws from the List indexer.
				if (this.mColumns.TryGetValue(column, out gridColumn))
				{
					return this.mValues[row][gridColumn.Index];
				}
				throw new InvalidOperationException("Invalid column name '" + this.Name + "'");
			}
			set
			{
				PrintTemplateSubstitionGrid.GridColumn gridColumn;
				if (this.mColumns.TryGetValue(column, out gridColumn))
				{
					this.mValues[row][gridColumn.Index] = value.RemoveXMLRestrictedCharacters();
					return;
				}
				throw new InvalidOperationException("Invalid column name '" + this.Name + "'");
			}
		}

		internal PrintTemplateSubstitionGrid(string name)
		{
			this.mName = name;
			this.mColumns = new Dictionary<string, PrintTemplateSubstitionGrid.GridColumn>();
			this.mLastIndex = -1;
			this.mValues = null;
		}

		public void AddColumn(string name, string caption)
		{
			if (string.IsNullOrEmpty(name))
			{
				throw new InvalidOperationException("Column Name is Empty");
			}
			if (this.mColumns.ContainsKey(name))
			{
				throw new InvalidOperationException("Column with '" + name + "' Name already exists");
			}
			// Existing rows were sized for the old column count, so no column can be added once a
			// row exists.
			if (this.mValues != null)
			{
				throw new InvalidOperationException("Grid contains values");
			}
			this.mLastIndex++;
			this.mColumns.Add(name, new PrintTemplateSubstitionGrid.GridColumn(name, caption, this.mLastIndex));
		}

		public void AddRow()
		{
			// Every cell starts as string.Empty, so a cell that is never set writes an empty
			// string into the document.
			string[] values = new string[this.mLastIndex + 1];
			for (int i = 0; i <= this.mLastIndex; i++)
			{
				values[i] = string.Empty;
			}
			if (this.mValues == null)
			{
				this.mValues = new List<string[]>();
			}
			this.mValues.Add(values);
		}

		internal List<PrintTemplateSubstitionGrid.GridColumn> GetSortedByLengthColumns()
		{
			List<PrintTemplateSubstitionGrid.GridColumn> columnsList = new List<PrintTemplateSubstitionGrid.GridColumn>();
			if (this.mColumns.Count > 0)
			{
				PrintTemplateSubstitionGrid.GridColumn[] columnsArray = new PrintTemplateSubstitionGrid.GridColumn[this.mColumns.Count];
				this.mColumns.Values.CopyTo(columnsArray, 0);
				// Example: the columns Qty, Amount and Amount2 come back as Amount2, Amount, Qty.
				Array.Sort<PrintTemplateSubstitionGrid.GridColumn>(columnsArray, new Comparison<PrintTemplateSubstitionGrid.GridColumn>(PrintTemplateSubstitionGrid.GridColumn.CompareByNameLength));
				columnsList.AddRange(columnsArray);
			}
			return columnsList;
		}

		internal void ConvertToArmenianUnicode()
		{
			// Only captions and cell values are converted; column names stay unchanged, so the
			// template placeholders still match them.
			if (this.mColumns != null)
			{
				foreach (KeyValuePair<string, PrintTemplateSubstitionGrid.GridColumn> keyValuePair in this.Columns)
				{
					keyValuePair.Value.Caption = keyValuePair.Value.Caption.ToArmenianUnicode();
				}
			}
			if (this.mValues != null)
			{
				foreach (string[] values in this.mValues)
				{
					for (int i = 0; i <= this.mLastIndex; i++)
					{
						values[i] = values[i].ToArmenianUnicode();
					}
				}
			}
		}

		public class GridColumn
		{
			public GridColumn(string name, string caption, int index)
			{
				this.Name = name;
				this.Caption = caption;
				this.Index = index;
			}

			internal static int CompareByNameLength(PrintTemplateSubstitionGrid.GridColumn x, PrintTemplateSubstitionGrid.GridColumn y)
			{
				if (x == null)
				{
					if (y == null)
					{
						return 0;
					}
					return 1;
				}
				else
				{
					if (y == null)
					{
						return -1;
					}
					if (x.Name == null)
					{
						if (y.Name == null)
						{
							return 0;
						}
						return 1;
					}
					else
					{
						if (y.Name == null)
						{
							return -1;
						}
						// Negating the length comparison puts longer names first; names of equal
						// length fall back to ordinary string order.
						int result = 0 - x.Name.Length.CompareTo(y.Name.Length);
						if (result != 0)
						{
							return result;
						}
						return x.Name.CompareTo(y.Name);
					}
				}
			}

			public string Name;

			public string Caption;

			public int Index;
		}
	}
}
