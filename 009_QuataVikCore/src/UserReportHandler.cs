/*
 * Base class for user report handlers that a data provider drives through the explicit
 * IUserReportHandler and IDataProviderExtentionHandler members. These members receive the server
 * objects, data items, parameters, provider and current row. GroupMode decides whether SetRow
 * fills Row or GroupRow, whether the row callback reaches OnEachRow or OnEachGroup, and whether
 * BeforeLoad is skipped. Subclasses override the public virtual hooks, whose defaults leave rows
 * unchanged, accept every row and give no caption or formatting.
 */
using QuataVik.Core;
using QuataVik.Core.MetaData;
using System.Collections.Generic;

public abstract class UserReportHandler<T, B> : IUserReportHandler, IDataProviderExtentionHandler where T : ExtendableRow where B : BusinessObjectsServerBase
{
  private T _row;
  private ExtendableRow _groupRow;
  private B _bos;
  private Dictionary<string, object> _parameters;
  private Dictionary<string, object> _DataItems;
  private IDataProvider _DataProvider;

  bool IUserReportHandler.GroupMode { get; set; }

  public T Row
  {
    get
    {
      return this._row;
    }
  }

  public ExtendableRow GroupRow
  {
    get
    {
      return this._groupRow;
    }
  }

  public B BOS
  {
    get
    {
      return this._bos;
    }
  }

  public Dictionary<string, object> Parameters
  {
    get
    {
      return this._parameters;
    }
  }

  void IDataProviderExtentionHandler.SetRow(ExtendableRow row)
  {
    // Only one of Row and GroupRow is set at a time; the other is cleared so a handler never reads
    // a row left over from the other mode.
    if (((IUserReportHandler) this).GroupMode)
    {
      this._groupRow = row;
      this._row = default (T);
    }
    else
    {
      // The cast throws InvalidCastException if a detail row is not a T.
      this._row = (T) row;
      this._groupRow = null;
    }
  }

  void IUserReportHandler.SetDataItems(Dictionary<string, object> value)
  {
    this._DataItems = value;
  }

  public void SetBOS(BusinessObjectsServerBase bos)
  {
    this._bos = (B) bos;
  }

  private void InnerSetBOS(BusinessObjectsServerBase bos)
  {
    this._bos = (B) bos;
  }

  void IUserReportHandler.SetBOS(BusinessObjectsServerBase bos)
  {
    this.InnerSetBOS(bos);
  }

  void IDataProviderExtentionHandler.SetParameters(Dictionary<string, object> Parameters)
  {
    this._parameters = Parameters;
  }

  public IDataProviderExtentionHandler DataProviderHandler
  {
    get
    {
      return this;
    }
  }

  public virtual void OnApplyDataProviderParameters()
  {
  }

  private void InnerBeforeLoad(bool UpdateRows)
  {
    if (((IUserReportHandler) this).GroupMode)
      return;
    this.BeforeLoad(UpdateRows);
  }

  void IDataProviderExtentionHandler.BeforeLoad(bool UpdateRows)
  {
    this.InnerBeforeLoad(UpdateRows);
  }

  public virtual List<ExtendableRow> EditRows(List<ExtendableRow> Rows, ExtendableRowSchema scm)
  {
    return Rows;
  }

  public virtual List<ExtendableRow> EditGroupRows(List<ExtendableRow> GroupRows, ExtendableRowSchema scm)
  {
    return GroupRows;
  }

  public virtual List<AsFormatting> ConditionalFormatting()
  {
    return null;
  }

  public virtual void BeforeLoad(bool UpdateRows)
  {
  }

  public virtual bool OnEachRow()
  {
    return true;
  }

  public virtual bool OnEachGroup()
  {
    return true;
  }

  private bool InnerOnEachRow()
  {
    if (((IUserReportHandler) this).GroupMode)
      return this.OnEachGroup();
    return this.OnEachRow();
  }

  bool IDataProviderExtentionHandler.OnEachRow()
  {
    return this.InnerOnEachRow();
  }

  public object InnerHandler
  {
    get
    {
      return this;
    }
  }

  public object DataItem(string sName)
  {
    object obj;
    // TryGetValue leaves obj null when the name is missing, so unknown items read as null.
    this._DataItems.TryGetValue(sName, out obj);
    return obj;
  }

  /// <summary>
  /// This works only when the provider passed to SetDataProvider is a UserReportDataProvider;
  /// otherwise the cast throws.
  /// </summary>
  public void SetParam(string sParamName, object Value)
  {
    ((UserReportDataProvider) this._DataProvider).SetParameter(sParamName, Value);
  }

  void IUserReportHandler.SetDataProvider(IDataProvider idp)
  {
    this._DataProvider = idp;
  }

  public virtual string Caption()
  {
    return null;
  }

  public virtual string CaptionToolTip()
  {
    // Defaults to the caption text unless overridden.
    return this.Caption();
  }
}
