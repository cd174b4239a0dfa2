using QuataVik.Core;
using QuataVik.Core.MetaData;
using System;
using System.Collections;
using System.Collections.Generic;

public class ExtendableRowComparer : IComparer<ExtendableRow>
{
  private List<ColumnOrder> _sortColumns;

  public ExtendableRowComparer(List<ColumnOrder> SortColumns)
  {
    this._sortColumns = SortColumns;
  }

  /// <summary>
  /// Compares column by column in list order. The first non-zero result wins. Descending columns
  /// swap x and y. Rows equal on all columns return 0, and a null list returns 1.
  /// </summary>
  public int Compare(ExtendableRow x, ExtendableRow y)
  {
    int result = 1;
    if (this._sortColumns == null)
      return 1;
    for (int index = 0; index <= this._sortColumns.Count - 1; ++index)
    {
      string name = this._sortColumns[index].Name;
      // Each non-null value must implement IComparable against the other row's value of the same
      // column; a null value sorts before any other.
      result = this._sortColumns[index].Descending ? Comparer.Default.Compare(y[Convert.ToString((object) name)], x[Convert.ToString((object) name)]) : Comparer.Default.Compare(x[Convert.ToString((object) name)], y[Convert.ToString((object) name)]);
      if (result != 0)
        return result;
    }
    return result;
  }
}
