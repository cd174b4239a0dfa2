/*
 * Caches the CPACODES classifier table in memory as a list ordered by type and code, plus a
 * by-code dictionary. Reload refills both. The readers, after the base class's ReloadIfNecessary
 * check, serve filtered lists, single cloned rows and a read-only map.
 */
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Collections.ObjectModel;
using QuataVik.Core.Directories;

namespace QuataVik.Core.DBCache
{
    public class CPAClassifiersCache : DBCache<BusinessObjectsServerBase>
	{
		private readonly List<CPAClassifierRow> _classifiers;
		private Dictionary<string, CPAClassifierRow> _classifiersByCode;

		public CPAClassifiersCache(BusinessObjectsServerBase bos) : base(bos)
		{
			CacheId = 109;
			_classifiers = new List<CPAClassifierRow>();
			_classifiersByCode = new Dictionary<string, CPAClassifierRow>();
		}

		protected override void Reload()
		{
            _classifiers.Clear();
            _classifiersByCode.Clear();
            using (SqlCommand command = BOS.Connection().CreateCommand())
			{
				// The row count is read first only to set the list capacity before the rows are
				// added.
				command.CommandText = $"SELECT count(*) FROM CPACODES";
				var rowsCount = (int)command.ExecuteScalar();

				command.CommandText = $"SELECT fCODE, fCAPTION, fTYPE, fTS "
									+ $"FROM CPACODES "
									+ $"ORDER BY fTYPE, fCODE ";

				using (var dr = command.ExecuteReader())
				{
					// An empty table returns here, leaving both collections empty from the Clear
					// calls above.
					if (!dr.HasRows)
					{
						return;
					}
					_classifiers.Capacity = rowsCount;
					var codeOrdinal    = dr.GetOrdinal("fCODE");
					var captionOrdinal = dr.GetOrdinal("fCAPTION");
					var typeOrdinal    = dr.GetOrdinal("fTYPE");
					var tsOrdinal      = dr.GetOrdinal("fTS");
					while (dr.Read())
					{
						var row = new CPAClassifierRow
						{
							Code    = dr.GetString(codeOrdinal),
							Caption = dr.GetString(captionOrdinal),
							Type    = dr.GetString(typeOrdinal),
						};
						dr.GetBytes(tsOrdinal, 0, row.TS, 0, CommonConstants.TSLen);
						_classifiers.Add(row);
					};
                    // The dictionary is rebuilt from the finished list; ToDictionary throws if two
                    // rows share an fCODE.
                    _classifiersByCode = _classifiers.ToDictionary(row => row.Code);
                }
			}
		}

		public IReadOnlyCollection<CPAClassifierRow> GetList(System.Predicate<CPAClassifierRow> predicate = null)
		{
			ReloadIfNecessary();
			// With a predicate, FindAll builds a new list on each call; without one, the live list
			// is wrapped.
			return predicate == null ? _classifiers.AsReadOnly() : _classifiers.FindAll(predicate).AsReadOnly();
		}

		public CPAClassifierRow GetCPAByCode(string code)		
		{
			ReloadIfNecessary();
			// Trailing spaces are trimmed from the key. A miss returns null, and a hit returns the
			// row's Clone instead of the cached instance.
			_classifiersByCode.TryGetValue(code.TrimEnd(), out var res);
			return res?.Clone();
		}
        public IReadOnlyDictionary<string, CPAClassifierRow> GetDictionary()
        {
            ReloadIfNecessary();

            return new ReadOnlyDictionary<string, CPAClassifierRow>(_classifiersByCode);
        }
    }
}
