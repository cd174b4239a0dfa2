/*
 * Serves CPA classification rows from a server-side cache and writes changes to them through
 * stored procedures. The provider builds a code-to-caption lookup of classifiers once, when it is
 * constructed. It then fills each cached row's TypeName from that lookup, both when listing all
 * rows and when refreshing one row by key. Add, Edit, Delete and the bulk AddCPACode each call a
 * stored procedure on the server's connection. Once the call succeeds, they bump the cache
 * timestamp so that ReloadRequired can report stale copies. CPAClassifierRow is the row type, and
 * it is matched to update keys by its code.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using QuataVik.b2b;
using QuataVik.Core.DirectoriesInner;

namespace QuataVik.Core.Directories
{
    public class CPAClassifiersDataProvider : UpdatableDataProviderBase<CPAClassifierRow, BusinessObjectsServerBase>
    {
		/// <summary>
		/// Optional filter handed unchanged to the cache's GetList in FillData.
		/// </summary>
		private readonly Predicate<CPAClassifierRow> _predicate;
		private readonly Dictionary<string, string> _classifiers;

	public CPAClassifiersDataProvider(BusinessObjectsServerBase bos, Predicate<CPAClassifierRow> predicate = null)
	    : base(bos)
	{
	    _predicate = predicate;
	    // The lookup is built once here, so classifiers added later are not seen by this instance;
	    // ToDictionary throws ArgumentException if two classifier rows share a code.
	    _classifiers = new ClassifiersDataProvider(bos).Execute().ToDictionary(row => row.Code, row => row.Caption);
	}

	/// <summary>
	/// Rows come from the cache in FillData, not from a SQL query.
	/// </summary>
	public override bool IsSSQLBased => false;

    protected override void FillData(RowProcessedCallback callback, ref byte[] ts)
    {
	    foreach (var cpa in BOS.CacheBase().CPACodes.GetList(_predicate))
	    {
		    // A type with no matching classifier leaves TypeName as the cache row had it.
		    if (_classifiers.TryGetValue(cpa.Type, out var typeName))
		    {
			    cpa.TypeName = typeName;
		    }
		    AddRow(cpa);
	    }

	    // The cache's timestamp is handed back after filling, for later ReloadRequired checks.
	    ts = BOS.CacheBase().CPACodes.TS;
    }

    protected override void FillUpdatedRows(object key)
    {
	    // A code that is no longer in the cache adds no row.
	    var cpa = BOS.CacheBase().CPACodes.GetCPAByCode(key.ToString());
	    if (cpa != null)
	    {
		    if (_classifiers.TryGetValue(cpa.Type, out var typeName))
		    {
			    cpa.TypeName = typeName;
		    }
		    AddRow(cpa);
	    }
    }

    public override bool ReloadRequired(byte[] cachedTS)
    {
	    return BOS.CacheBase().CPACodes.ReloadRequired(cachedTS);
    }

    public void Add(string code, string caption, string type)
    {
	    code = SettingsHelper.RemoveIllegalChars(code);
	    using (var command = BOS.Connection().CreateCommand())
	    {
		    command.CommandType = System.Data.CommandType.StoredProcedure;
		    command.CommandText = "asp_addCPACode";
		    command.Parameters.Add("@Code", System.Data.SqlDbType.NVarChar, 10).Value = code;
		    command.Parameters.Add("@Caption", System.Data.SqlDbType.NVarChar, 255).Value =
			    SettingsHelper.RemoveIllegalChars(caption);
		    command.Parameters.Add("@Type", System.Data.SqlDbType.Char, 1).Value = type;
		    command.Parameters.Add("@Status", System.Data.SqlDbType.Int).Direction =
			    System.Data.ParameterDirection.Output;
		    command.ExecuteNonQuery();

		    // Status 2 is turned into a duplicate-code error, and the cache timestamp is then not
		    // bumped.
		    if ((int) command.Parameters["@Status"].Value == 2)
		    {
			    throw new ASException(string.Format(Resources.RowWithCodeAlreadyExists, code, Resources.CPAClassification));
		    }
	    }
	    BOS.CacheBase().CPACodes.UpdateTS();
    }

    public void Edit(string code, string caption, string type, byte[] ts)
    {
	    using (var command = BOS.Connection().CreateCommand())
	    {
		    command.CommandType = System.Data.CommandType.StoredProcedure;
		    command.CommandText = "asp_editCPACode";
		    command.Parameters.Add("@Code", System.Data.SqlDbType.NVarChar, 10).Value = code;
		    command.Parameters.Add("@Caption", System.Data.SqlDbType.NVarChar, 255).Value = caption;
		    command.Parameters.Add("@Type", System.Data.SqlDbType.Char, 1).Value = type;
		    command.Parameters.Add("@TS", System.Data.SqlDbType.VarBinary, 8).Value = ts;
		    command.Parameters.Add("@RowCount", System.Data.SqlDbType.Int).Direction =
			    System.Data.ParameterDirection.Output;
		    command.ExecuteNonQuery();

		    if ((int) command.Parameters["@RowCount"].Value == 0)
		    {
			    throw new ASException(Resources.RowChangedWhenEdited);
		    }
	    }
	    BOS.CacheBase().CPACodes.UpdateTS();
    }

    /// <summary>
    /// Hook that Delete calls before touching the database; an override can throw to stop the
    /// delete.
    /// </summary>
    public virtual void ValidateDelete(string code)
    {
    }
  
      public void Delete(string code, byte[] ts)
      {
          ValidateDelete(code);
	    using (var command = BOS.Connection().CreateCommand())
	    {
		    command.CommandType = System.Data.CommandType.StoredProcedure;
		    command.CommandText = "asp_deleteCPACode";
		    command.Parameters.Add("@Code", System.Data.SqlDbType.NVarChar, 10).Value = code;
		    command.Parameters.Add("@TS", System.Data.SqlDbType.VarBinary, 8).Value = ts;
		    command.Parameters.Add("@RowCount", System.Data.SqlDbType.Int).Direction =
			    System.Data.ParameterDirection.Output;
		    command.ExecuteNonQuery();

		    // A row count of 0 from the procedure is reported as the row having been changed, and
		    // the cache timestamp is then left as it was.
		    if ((int) command.Parameters["@RowCount"].Value == 0)
		    {
			    throw new ASException(Resources.RowChangedWhenDeleted);
		    }
	    }
	    BOS.CacheBase().CPACodes.UpdateTS();
    }

    /// <summary>
    /// Inserts a batch with one reused command whose parameters are declared once and refilled per
    /// item, and returns the codes whose status came back as 1. An empty array gives an empty list
    /// but still bumps the cache timestamp once.
    /// </summary>
    public List<string> AddCPACode(CPA[] CPACodes)
    {
	    var result = new List<string>(CPACodes.Length);
	    using (var command = BOS.Connection().CreateCommand())
	    {
		    command.CommandType = System.Data.CommandType.StoredProcedure;
		    command.CommandText = "asp_addCPACode";
		    command.Parameters.Add("@Code", System.Data.SqlDbType.NVarChar, 10);
		    command.Parameters.Add("@Caption", System.Data.SqlDbType.NVarChar, 255);
		    command.Parameters.Add("@Type", System.Data.SqlDbType.Char, 1);
		    command.Parameters.Add("@Status", System.Data.SqlDbType.Int).Direction =
			    System.Data.ParameterDirection.Output;

		    foreach (var cpa in CPACodes)
		    {
			    command.Parameters["@Code"].Value = cpa.Code;
			    command.Parameters["@Caption"].Value = cpa.Name;
			    // IsService maps to type 2; anything else maps to type 1.
			    command.Parameters["@Type"].Value = cpa.IsService ? (byte) 2 : (byte) 1;
			    command.ExecuteNonQuery();
			    if ((int) command.Parameters["@Status"].Value == 1)
			    {
				    result.Add(cpa.Code);
			    }
		    }
	    }
	    BOS.CacheBase().CPACodes.UpdateTS();
	    return result;
    }
  }

    /// <summary>
    /// Row of the CPA provider, matched against an update key by comparing the key's ToString()
    /// with Code.
    /// </summary>
    public class CPAClassifierRow : IMatchedUpdateKey
    {
      #region IMatchedUpdateKey Members

      bool IMatchedUpdateKey.Matched(object key)
      {
        return (key.ToString() == Code);
      }
      #endregion

      #region Public members
      public CPAClassifierRow Clone()
      {
        // Shallow copy: the clone shares the same TS array as the original.
        return new CPAClassifierRow()
        {
          Code = Code,
          Caption = Caption,
          Type = Type,
          TypeName = TypeName,
          TS = TS
        };
      }

      public string Code { get; set; }
      public string Caption { get; set; }
      public string Type { get; set; }      //: Char(1)
      public string TypeName { get; set; }
      public byte[] TS = new byte[8];    //: timestamp 
      #endregion
    }
}
