/*
 * Caches user-report templates, the TEMPLATES rows with fTYPE 'U', in a name-ordered list and a
 * name-keyed dictionary. Every public accessor reaches ReloadIfNecessary before reading, so a
 * change to the user-report dictionary timestamp triggers a refill. Rows carry fixed values for
 * the fields this query does not read: document type 0, the caption "UserReport", enabled, and not
 * system.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Data.SqlClient;
using QuataVik.Core.Directories;
using QuataVik.Core.DirectoriesInner;

namespace QuataVik.Core.DBCache
{
	public class URTemplatesCache : DBCache<BusinessObjectsServerBase>
	{
		private List<TemplateRow> TemplatesList;
		private Dictionary<string, TemplateRow> TemplatesByName;

		internal URTemplatesCache(BusinessObjectsServerBase BOS) : base(BOS)
		{
			CacheId = (short)QUATAVIKDictionaryType.adtUserReport;
			TemplatesList = new List<TemplateRow>();
			TemplatesByName = new Dictionary<string, TemplateRow>();
		}

		protected override void Reload()
		{
			TemplatesList.Clear();
			TemplatesByName.Clear();
			using (SqlCommand command = new SqlCommand())
			{
				command.Connection = BOS.Connection();
				command.CommandText =
						@"SELECT fNAME, fCAPTION, fFILE, fTS " +
						@" FROM TEMPLATES where fTYPE = 'U' ORDER BY fNAME "
						;
				using (SqlDataReader reader = command.ExecuteReader())
				{
					int fNameOrdinal = reader.GetOrdinal("fNAME");
					int fCaptionOrdinal = reader.GetOrdinal("fCAPTION");
					int fFileOrdinal = reader.GetOrdinal("fFILE");
					int fTSOrdinal = reader.GetOrdinal("fTS");

					while (reader.Read())
					{
						byte[] ts = new byte[SqlConstants.SQLTIMESTAMP_LEN];
						reader.GetBytes(fTSOrdinal, 0, ts, 0, SqlConstants.SQLTIMESTAMP_LEN);
						TemplateRow row = new TemplateRow(
							reader.GetString(fNameOrdinal),
							reader.GetString(fCaptionOrdinal),
							reader.GetString(fFileOrdinal),
							0,
							"UserReport",
							true,
							false,
							ts);
						TemplatesList.Add(row);
						// Dictionary.Add throws on a duplicate fNAME.
						TemplatesByName.Add(row.Name, row);
					}
				}
			}
		}

		public ReadOnlyCollection<TemplateRow> GetList()
		{
			ReloadIfNecessary();
			// AsReadOnly wraps the live list rather than copying it, and Reload clears and refills
			// that same list, so a collection returned earlier shows the contents of later
			// reloads.
			return TemplatesList.AsReadOnly();
		}

		public List<PrintTemplate> GetDocumentPrintTemplates(string TemplateName = "")
		{
			// No extension is passed, so templates of every file type are returned.
			return GetPrintTemplates(TemplateName);
		}

		/// <summary>
		/// The extension argument is passed on to the filter in GetPrintTemplates.
		/// </summary>
		public List<PrintTemplate> GetReportPrintTemplates(string TemplateName = "", string sFileExtension = "")
		{
			return GetPrintTemplates(TemplateName, sFileExtension);
		}

		private List<PrintTemplate> GetPrintTemplates(string TemplateName = "", string sFileExtension = "")
		{
			ReloadIfNecessary();

			List<PrintTemplate> res = new List<PrintTemplate>();

			foreach (TemplateRow item in TemplatesList)
			{
				// No Enabled check is needed because every row is built enabled; the extension
				// compares case-insensitively, and a blank filter argument is ignored.
				if (string.IsNullOrEmpty(sFileExtension) || sFileExtension.ToUpper() == item.FileExtension.ToUpper())
				{
					if (string.IsNullOrWhiteSpace(TemplateName) || item.Name == TemplateName)
					{
						PrintTemplate printTemplate = new PrintTemplate(item.Name, item.Caption, item.FileExtension);
						res.Add(printTemplate);
					}
				}
			}
			return res;
		}

		public TemplateRow GetTemplateByName(string Name)
		{
			ReloadIfNecessary();
			TemplateRow res = null;

			TemplatesByName.TryGetValue(Name, out res);
			return res;
		}
	}
}
