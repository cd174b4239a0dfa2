/*
 * Lists stored document extensions as rows of name, caption and row version, and deletes one by
 * name only while its row version still matches. The base provider calls MakeSQLCommand or
 * MakeUpdatedSQLCommand, then BeforeFillRows once per reader and ProcessDataReaderRow for each
 * row.
 */
using System;
using System.Text;
using System.Data.SqlClient;
using System.Data;

namespace QuataVik.Core.MetaData
{
  /// <summary>
  /// Matched casts the key to string and compares it with Name, so keys must be strings.
  /// </summary>
  public class DocumentExtensionRow : IMatchedUpdateKey
  {
    public string Name { get; set; }
    public string Caption { get; set; }
    public bool Matched(object key)
    {
      return (string)key == this.Name;
    }
    /// <summary>
    /// Holds the 8-byte fTS value read for this row; Delete sends it back to detect changes.
    /// </summary>
    public byte[] TS = new byte[8];
  }

  public class DocumentsExtensionsDataProvider : UpdatableDataProviderBase<DocumentExtensionRow, BusinessObjectsServerBase>
  {
    int fNAMEOrdinal;
    int fTSOrdinal;

    public DocumentsExtensionsDataProvider(BusinessObjectsServerBase BOS)
      : base(BOS)
    {
    }

    protected override System.Data.SqlClient.SqlCommand MakeSQLCommand()
    {
      return InnerMakeUpdatedSQLCommand(null);
    }
    protected override SqlCommand MakeUpdatedSQLCommand(object Key)
    {
      return InnerMakeUpdatedSQLCommand(Key);
    }

    /// <summary>
    /// Without a key all rows come back ordered by name descending; with a key only that name is
    /// selected.
    /// </summary>
    private SqlCommand InnerMakeUpdatedSQLCommand(object Key = null)
    {
      SqlCommand cmd = new SqlCommand() { Connection = BOS.Connection() };
      cmd.CommandText = "SELECT fNAME, fTS FROM DOCUMENTEXTENSIONS ";

      if (Key == null)
      {
        cmd.CommandText += " ORDER BY fNAME DESC ";
      }
      else
      {
        cmd.CommandText += " WHERE fNAME = @Name ";
        cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 32).Value = (string)Key;
      }
      return cmd;
    }

    /// <summary>
    /// Column ordinals are looked up once per reader and reused for every row.
    /// </summary>
    protected override void BeforeFillRows(System.Data.SqlClient.SqlDataReader reader)
    {
      fNAMEOrdinal = reader.GetOrdinal("fNAME");
      fTSOrdinal = reader.GetOrdinal("fTS");
    }

    protected override void ProcessDataReaderRow(System.Data.SqlClient.SqlDataReader reader)
    {
      DocumentExtensionRow newDocExt = new DocumentExtensionRow()
      {
        Name = reader.GetString(fNAMEOrdinal)
      };
      // The caption comes from the extendable document with the same name, so every stored name
      // must be a key there.
      newDocExt.Caption = BOS.MetaDataInfo.ExtendableDocuments[newDocExt.Name].Caption;
      reader.GetBytes(fTSOrdinal, 0, newDocExt.TS, 0, 8);
      AddRow(newDocExt);
    }

    public void Delete(string Name, byte[] TS)
    {
      using (SqlCommand cmd = new SqlCommand())
      {
        cmd.Connection = BOS.Connection();
        cmd.CommandText =
        @" DELETE FROM DOCUMENTEXTENSIONS 
           WHERE fNAME = @Name AND fTS = @TS 
           SET @RowCount = @@ROWCOUNT ";
        cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 32).Value = Name;
        cmd.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS;
        cmd.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output;

        cmd.ExecuteNonQuery();
        if (Convert.ToInt32(cmd.Parameters["@RowCount"].Value) == 0)
        {
          throw new ASException(Resources.RowChangedWhenDeleted);
        }
      }
    }
  }

}
