/*
 * Serves a caller-supplied list of AvailableDatabase objects as provider rows without querying
 * SQL, and after filling builds a lookup from each database Name to its ComboView text.
 */
using QuataVik.Core;
using QuataVik.Core.ConnectionManagment;
using System.Collections.Generic;

public class AvailableDatabasesDataProvider : DataProviderBase<AvailableDatabase, BusinessObjectsServerBase>
{
  private List<AvailableDatabase> CachedList;

  public AvailableDatabasesDataProvider(BusinessObjectsServerBase BOS, List<AvailableDatabase> source)
    : base(BOS)
  {
    this.CachedList = source;
  }

  protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
  {
    foreach (AvailableDatabase database in this.CachedList)
      this.AddRow(database);
  }

  public override bool IsSSQLBased
  {
    get
    {
      return false;
    }
  }

  public override bool EnableKeyValuesDictionary
  {
    get
    {
      return true;
    }
  }

  protected override void AfterFillRows(RowProcessedCallback callback)
  {
    // Rebuilt on every fill; a duplicate Name makes Dictionary.Add throw ArgumentException.
    this.mKeyValuesDict = new Dictionary<string, string>();
    foreach (AvailableDatabase row in this.Rows)
      this.mKeyValuesDict.Add(row.Name, row.ComboView);
  }
}
