/*
 * Caches the rows of the TEMPLATES table for one fTYPE, "D" by default, and answers template
 * queries for printing. Document-type captions come from a type list read once in the constructor:
 * from the report-type provider when the type is "T", and from the print-type provider otherwise.
 * Every reload resolves each row's fDOCTYPE against that list. Each public method reaches
 * ReloadIfNecessary, directly or through GetPrintTemplates, before it reads the cached
 * collections. Default-template resolution combines the user's stored choice from CoreParams with
 * a fallback to the first matching template.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using QuataVik.Core.Directories;
using QuataVik.Core.DirectoriesInner;

namespace QuataVik.Core.DBCache
{
	public class TemplatesCache : DBCache<BusinessObjectsServerBase>
	{
		private List<TemplateRow> TemplatesList;
		private Dictionary<string, TemplateRow> TemplatesByName;
		private List<PrintTemplatesTypesRow> DocTypes;
		private string mTemplateType;

		internal TemplatesCache(BusinessObjectsServerBase BOS, string TemplateType = "D") : base(BOS)
		{
			CacheId = (short)QUATAVIKDictionaryType.adtTemplate;
			TemplatesList = new List<TemplateRow>();
			TemplatesByName = new Dictionary<string, TemplateRow>();
			// DocTypes is not refreshed by Reload, so type captions added later show as
			// Resources.Unknown until a new cache is built.
			if (TemplateType == "T")
				DocTypes = BOS.GetReportsTemplatesTypesDataProvider().Execute();
			else
				DocTypes = BOS.GetPrintTemplatesTypesDataProvider().Execute();
			mTemplateType = TemplateType;
		}

		protected override void Reload()
		{
			TemplatesList.Clear();
			TemplatesByName.Clear();
			using (SqlCommand command = new SqlCommand())
			{
				command.Connection = BOS.Connection();
				command.CommandText =
						@"SELECT fNAME, fCAPTION, fFILE, fDOCTYPE, fENABLED, fSYSTEM, fTS " +
						@" FROM TEMPLATES where fTYPE = @TemplateType ORDER BY fNAME "
						;
				command.Parameters.Add("@TemplateType", SqlDbType.NVarChar).Value = mTemplateType;
				using (SqlDataReader reader = command.ExecuteReader())
				{
					int fNameOrdinal = reader.GetOrdinal("fNAME");
					int fCaptionOrdinal = reader.GetOrdinal("fCAPTION");
					int fFileOrdinal = reader.GetOrdinal("fFILE");
					int fDocTypeOrdinal = reader.GetOrdinal("fDOCTYPE");
					int fEnabledOrdinal = reader.GetOrdinal("fENABLED");
					int fSystemOrdinal = reader.GetOrdinal("fSYSTEM");
					int fTSOrdinal = reader.GetOrdinal("fTS");

					while (reader.Read())
					{
						byte docType = reader.GetByte(fDocTypeOrdinal);
						string docTypeName;
						// fDOCTYPE 0 marks a template not tied to a document type; other values
						// are matched linearly against DocTypes by fType.
						if (docType == 0)
							docTypeName = Resources.NotDocumentTemplate;
						else
						{
							docTypeName = Resources.Unknown;
							foreach (PrintTemplatesTypesRow item in DocTypes)
							{
								if (item.fType == docType)
								{
									docTypeName = item.fComment;
									break;
								}
							}
						}
						byte[] ts = new byte[SqlConstants.SQLTIMESTAMP_LEN];
						reader.GetBytes(fTSOrdinal, 0, ts, 0, SqlConstants.SQLTIMESTAMP_LEN);
						TemplateRow row = new TemplateRow(
							reader.GetString(fNameOrdinal),
							reader.GetString(fCaptionOrdinal),
							reader.GetString(fFileOrdinal),
							docType,
							docTypeName,
							reader.GetBoolean(fEnabledOrdinal),
							reader.GetBoolean(fSystemOrdinal),
							ts);
						TemplatesList.Add(row);
						// Dictionary.Add throws on a duplicate fNAME.
						TemplatesByName.Add(row.Name, row);
					}
				}
			}
		}

		public List<TemplateRow> GetList(byte DocType)
		{
			ReloadIfNecessary();
			List<TemplateRow> res = new List<TemplateRow>();
			foreach (TemplateRow item in TemplatesList)
			{
				// && binds tighter than ||, so DocType 0 returns every cached row, disabled ones
				// included, while any other value returns only the enabled rows of that type.
				if (DocType == 0 || item.DocType == DocType && item.Enabled)
				{
					res.Add(item);
				}
			}
			return res;
		}

		public List<PrintTemplate> GetDocumentPrintTemplates(byte docType, string TemplateName = "")
		{
			return GetPrintTemplates(docType, TemplateName);
		}

		/// <summary>
		/// The extension argument is passed on, so report templates are filtered by
		/// extension here.
		/// </summary>
		public List<PrintTemplate> GetReportPrintTemplates(byte TemplateReportType, string TemplateName = "", string sFileExtension = "")
		{
			return GetPrintTemplates(TemplateReportType, TemplateName, sFileExtension);
		}

		private List<PrintTemplate> GetPrintTemplates(byte docType, string TemplateName = "", string sFileExtension = "")
		{
			ReloadIfNecessary();

			List<PrintTemplate> res = new List<PrintTemplate>();

			foreach (TemplateRow item in TemplatesList)
			{
				if (item.DocType == docType && item.Enabled)
				{
					// Extensions compare case-insensitively through ToUpper; an empty
					// sFileExtension or a blank TemplateName turns that filter off.
					if (string.IsNullOrEmpty(sFileExtension) || sFileExtension.ToUpper() == item.FileExtension.ToUpper())
					{
						if (string.IsNullOrWhiteSpace(TemplateName) || item.Name == TemplateName)
						{
							PrintTemplate printTemplate = new PrintTemplate(item.Name, item.Caption, item.FileExtension);
							res.Add(printTemplate);
						}
					}
				}
			}
			return res;
		}

		public PrintTemplate GetDocumentDefaultPrintTemplate(byte docType, string sFileExtension = "")
		{
			return GetDefaultPrintTemplate(docType, sFileExtension);
		}

		public PrintTemplate GetReportDefaultPrintTemplate(byte TemplateReportType)
		{
			return GetDefaultPrintTemplate(TemplateReportType);
		}

		private PrintTemplate GetDefaultPrintTemplate(byte docType, string sFileExtension = "")
		{
			// The stored default is looked up per document type and current user; if it is blank,
			// the name filter is off and the first enabled template with the extension wins.
			string defaultPrintTemplateName = BOS.CoreParams().PrintTemplate[docType, BOS.UserId];
			List<PrintTemplate> defaultTemplates = GetPrintTemplates(docType, defaultPrintTemplateName, sFileExtension);

			if (defaultTemplates.Count > 0)
			{
				return defaultTemplates[0];
			}

			// The fallback drops both the name and the extension filter and takes the first
			// enabled template of the type in fNAME order. For example, if the stored name is
			// disabled and A1 and INV1 are enabled templates of that type, A1 is returned.
			defaultTemplates = GetPrintTemplates(docType);
			if (defaultTemplates.Count > 0)
			{
				return defaultTemplates[0];
			}

			throw new ASException(Resources.PrintTemplateNotFound);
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
