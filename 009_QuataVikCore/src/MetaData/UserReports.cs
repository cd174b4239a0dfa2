/*
 * Parses user report definitions from XML, checks their identifiers, resolves captions through an
 * Environment, and writes them back out as an Extensions/UserReport document. StoreInDB saves that
 * XML, with the key fields, through a stored procedure. LoadFromDB and LoadFromDBScripted read the
 * saved XML from USERREPORTS and parse it again with the string constructor, so the write and read
 * formats must stay in step. UserReportsDefinitionsDataProvider lists the report rows, optionally
 * filtered by data provider or name, fills their captions after loading, and deletes a row only if
 * its timestamp still matches. UserReportDefinitionRow is the row type it fills, keyed by Name.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using System.Xml;

namespace QuataVik.Core.MetaData
{
	#region UserReportDefinition

	/// <summary>
	/// Holds one report definition: the report attributes, an optional parameter dialog,
	/// calculated, grouping and visible columns, sort order, Excel output settings and an optional
	/// script.
	/// </summary>
	public class UserReportDefinition
	{
		public string Name { get; set; }

		public string CaptionId { get; set; }
		/// <summary>
		/// Never read from XML for the report itself; InnerParse derives it from CaptionId, and
		/// StoreToXMLDocument writes only CaptionId.
		/// </summary>
		public string Caption { get; set; }

		public string DataProvider { get; set; }

		public bool System { get; set; }
		public UserReportDialog UserReportDlg { get; set; }
		public Dictionary<string, CalculatedColumn> GroupByCalculatedColumns { get; set; }
		public Dictionary<string, CalculatedColumn> CalculatedColumns { get; set; }
		public Dictionary<string, GroupByColumn> GroupByColumns { get; set; }
		public List<UserReportColumn> UserReportColumns { get; set; }
		public List<ColumnOrder> SortOrder { get; set; }
		public ExcelTransformation ExcelTransformation { get; set; }
		public UserReportShowMode ShowMode { get; set; }
		/// <summary>
		/// Filled either from the ScriptFile attribute or from a script child element; children are
		/// parsed after attributes, so a script element replaces a file-loaded script.
		/// </summary>
		public string Script { get; set; }

		public IUserReportHandler Handler { get; set; }

		/// <summary>
		/// Starts the validated strings at "" so a missing attribute reaches the identifier checks
		/// in InnerParse as an empty string rather than null.
		/// </summary>
		private void InitProperties()
		{
			Name = "";
			CaptionId = "";
			Caption = "";
			DataProvider = "";
			System = false;
		}

		/// <summary>
		/// Parses the given element directly, with StrongCheck false.
		/// </summary>
		public UserReportDefinition(XmlElement Node, Environment Environment)
		{
			InitProperties();
			InnerParse(Node, Environment, false);
		}

		/// <summary>
		/// Parses XML text with StrongCheck true. The UserReport element may sit under an
		/// Extensions root, as StoreToXMLDocument writes it, or at top level. If no UserReport
		/// element is found, InnerParse never runs and only the InitProperties values are set.
		/// </summary>
		public UserReportDefinition(string Xml, Environment Environment)
		{
			InitProperties();

			XmlDocument Doc = new XmlDocument();
			XmlNodeList Children = null;
			XmlElement Child = null;

			Doc.LoadXml(Xml);

			if (Doc.ChildNodes != null && Doc.ChildNodes.Count > 0)
			{
				if (Doc.ChildNodes[0].Name == "Extensions")
				{
					Children = Doc.ChildNodes[0].ChildNodes;
				}
				else
				{
					Children = Doc.ChildNodes;
				}
			}
			else return;

			// Takes only the first UserReport element; any later ones are ignored.
			foreach (XmlNode El in Children)
			{
				XmlElement TempEl = El as XmlElement;
				if (TempEl != null && TempEl.Name == "UserReport")
				{
					Child = TempEl;
					break;
				}
			}

			if (Child != null)
			{
				InnerParse(Child, Environment, true);
			}
		}

		/// <summary>
		/// Recreates every collection first, so repeated parsing starts clean. Attributes are read
		/// before validation, so a check sees the final value whatever the attribute order. Name,
		/// CaptionId and DataProvider must all pass IsIdentifier, and Name must also fit
		/// LenUserReportName. Child sections are then dispatched in document order, and element
		/// names not listed are ignored.
		/// </summary>
		private void InnerParse(XmlElement Node, Environment Environment, bool StrongCheck)
		{
			UserReportDlg = new UserReportDialog();
			CalculatedColumns = new Dictionary<string, CalculatedColumn>();
			GroupByCalculatedColumns = new Dictionary<string, CalculatedColumn>();
			GroupByColumns = new Dictionary<string, GroupByColumn>();
			UserReportColumns = new List<UserReportColumn>();
			SortOrder = new List<ColumnOrder>();

			foreach (XmlAttribute Attr in Node.Attributes)
			{
				switch (Attr.Name)
				{
					case "Name":
						Name = Attr.InnerText.Trim();
						break;
					case "CaptionId":
						CaptionId = Attr.InnerText.Trim();
						break;
					case "DataProvider":
						DataProvider = Attr.InnerText.Trim();
						break;
					case "System":
						System = Environment.ParseBoolean(Attr.InnerText.Trim());
						break;
					case "ShowMode":
						// Enum.Parse throws on an unknown mode name; if the attribute is absent,
						// ShowMode keeps the enum's default value.
						ShowMode = (UserReportShowMode)Enum.Parse(typeof(UserReportShowMode), Attr.InnerText.Trim());
						break;
					case "ScriptFile":
						Script = Environment.LoadScriptFromFile(Attr.InnerText.Trim());
						break;
				}
			}
			if (!Environment.IsIdentifier(Name)) throw new ASException(string.Format(Resources.InvalidIdentifier, Name));
			if (Name.Length > CommonConstants.LenUserReportName) throw new ASException(string.Format(Resources.FieldLengthExceeded,
				String.Format("{0} - {1}","UserReport", "Name"), Name, CommonConstants.LenUserReportName));
			if (!Environment.IsIdentifier(CaptionId)) throw new ASException(string.Format(Resources.InvalidIdentifier, CaptionId));
			// Resolved only after CaptionId has passed the identifier check.
			Caption = Environment.GetStringResource(CaptionId);
			if (!Environment.IsIdentifier(DataProvider)) throw new ASException(string.Format(Resources.InvalidIdentifier, DataProvider));

			foreach (object Child in Node.ChildNodes)
			{
				XmlElement ChildEl = Child as XmlElement;
				if (ChildEl != null)
				{
					switch (ChildEl.Name)
					{
						case "UserReportDialog":
							ParseUserReportDialog(ChildEl, Environment, StrongCheck);
							break;
						case "CalculatedColumns":
							// Uses the static DataViewDefinition helper, passing the target
							// dictionary, so calculated and group-by calculated columns share one
							// parsing routine.
							DataViewDefinition.ParseCalculatedColumns(ChildEl, Environment, CalculatedColumns, StrongCheck);
							break;
						case "GroupByCalculatedColumns":
							DataViewDefinition.ParseCalculatedColumns(ChildEl, Environment, GroupByCalculatedColumns, StrongCheck);
							break;
						case "GroupBy":
							ParseGroupBy(ChildEl, Environment, StrongCheck);
							break;
						case "UserReportColumns":
							ParseUserReportColumns(ChildEl, Environment, StrongCheck);
							break;
						case "SortOrder":
							DataViewDefinition.ParseSortOrder(ChildEl, Environment, SortOrder, StrongCheck);
							break;
						case "ExcelTransformation":
							// A second ExcelTransformation element replaces the first.
							ExcelTransformation = ParseExcelTransformation(ChildEl, Environment, StrongCheck);
							break;
						case "script":
							// Matched in lower case, as StoreToXMLDocument writes it; InnerText
							// also returns the content of a CDATA section.
							Script = ChildEl.InnerText;
							break;
					}
				}
			}
		}

		/// <summary>
		/// Builds the Extensions/UserReport form that the string constructor reads back. Flags are
		/// written only when true, Visible only when false, and strings only when not blank, so
		/// absent attributes reparse to the same defaults. ShowMode and the Excel Mode are always
		/// written. A script taken from ScriptFile is embedded inline, not stored as a file
		/// reference.
		/// </summary>
		public XmlDocument StoreToXMLDocument()
		{
			XmlDocument Doc = new XmlDocument();
			XmlNode NodeExt = Doc.AppendChild(Doc.CreateElement("Extensions"));
			XmlNode Node = NodeExt.AppendChild(Doc.CreateElement("UserReport"));

			Node.Attributes.Append(Doc.CreateAttribute("Name")).InnerText = Name;
			Node.Attributes.Append(Doc.CreateAttribute("CaptionId")).InnerText = CaptionId;
			Node.Attributes.Append(Doc.CreateAttribute("DataProvider")).InnerText = DataProvider;
			if (System) Node.Attributes.Append(Doc.CreateAttribute("System")).InnerText = "true";
			Node.Attributes.Append(Doc.CreateAttribute("ShowMode")).InnerText = ShowMode.ToString();

			// The UserReportDialog element is always added; it stays empty unless DataItems was
			// created, which happens only when a UserReportDialog element was parsed.
			XmlNode UserReportDlgNode = Node.AppendChild(Doc.CreateElement("UserReportDialog"));
			if (UserReportDlg.DataItems != null)
			{
				// CaptionId wins over Caption, because parsing derives Caption from CaptionId
				// whenever one is present.
				if (!string.IsNullOrWhiteSpace(UserReportDlg.CaptionId))
				{
					UserReportDlgNode.Attributes.Append(Doc.CreateAttribute("CaptionId")).InnerText = UserReportDlg.CaptionId;
				}
				else if (!string.IsNullOrWhiteSpace(UserReportDlg.Caption))
				{
					UserReportDlgNode.Attributes.Append(Doc.CreateAttribute("Caption")).InnerText = UserReportDlg.Caption;
				}
				if (!string.IsNullOrWhiteSpace(UserReportDlg.OnValidate))
				{
					UserReportDlgNode.Attributes.Append(Doc.CreateAttribute("OnValidate")).InnerText = UserReportDlg.OnValidate;
				}

				if (UserReportDlg.DataItems.Count > 0)
				{
					XmlNode DataNode = UserReportDlgNode.AppendChild(Doc.CreateElement("Data"));
					foreach (DataItem DataItem in UserReportDlg.DataItems.Values) DataNode.AppendChild(DataItem.ToXml(Doc));
				}

				if (UserReportDlg.Elements.Count > 0)
				{
					XmlNode UINode = UserReportDlgNode.AppendChild(Doc.CreateElement("UI"));
					foreach (UIElement UIElement in UserReportDlg.Elements) UINode.AppendChild(UIElement.ToXml(Doc));
				}
			}
			if (CalculatedColumns.Count > 0)
			{
				XmlNode CalcColNode = Node.AppendChild(Doc.CreateElement("CalculatedColumns"));
				// Columns are written in the dictionary's enumeration order.
				foreach (CalculatedColumn CalcCol in CalculatedColumns.Values) CalcColNode.AppendChild(CalcCol.ToXml(Doc));
			}
			if (GroupByCalculatedColumns.Count > 0)
			{
				XmlNode CalcColNode = Node.AppendChild(Doc.CreateElement("GroupByCalculatedColumns"));
				foreach (CalculatedColumn CalcCol in GroupByCalculatedColumns.Values) CalcColNode.AppendChild(CalcCol.ToXml(Doc));
			}
			if (GroupByColumns.Count > 0)
			{
				XmlNode GroupByColumnNode = Node.AppendChild(Doc.CreateElement("GroupBy"));
				foreach (GroupByColumn GroupByColumn in GroupByColumns.Values)
					GroupByColumnNode.AppendChild(GroupByColumn.ToXml(Doc));
			}
			if (UserReportColumns.Count > 0)
			{
				XmlNode ReportColumnsNode = Node.AppendChild(Doc.CreateElement("UserReportColumns"));
				foreach (UserReportColumn UserReportColumn in UserReportColumns)
				{
					XmlElement el = Doc.CreateElement("UserReportColumn");
					// Name is always written, even when empty; ParseUserReportColumn does not
					// validate it.
					el.Attributes.Append(Doc.CreateAttribute("Name")).InnerText = UserReportColumn.Name;
					if (!string.IsNullOrWhiteSpace(UserReportColumn.CaptionId))
					{
						el.Attributes.Append(Doc.CreateAttribute("CaptionId")).InnerText = UserReportColumn.CaptionId;
					}
					else if (!string.IsNullOrWhiteSpace(UserReportColumn.Caption))
					{
						el.Attributes.Append(Doc.CreateAttribute("Caption")).InnerText = UserReportColumn.Caption;
					}
					if (UserReportColumn.FooterSum) el.Attributes.Append(Doc.CreateAttribute("FooterSum")).InnerText = "true";
					if (!UserReportColumn.Visible) el.Attributes.Append(Doc.CreateAttribute("Visible")).InnerText = "false";

					ReportColumnsNode.AppendChild(el);
				}
			}
			if (SortOrder.Count > 0)
			{
				XmlNode SortOrderNode = Node.AppendChild(Doc.CreateElement("SortOrder"));
				foreach (ColumnOrder Order in SortOrder)
				{
					XmlElement el = Doc.CreateElement("ColumnOrder");
					el.Attributes.Append(Doc.CreateAttribute("Name")).InnerText = Order.Name;
					if (Order.Descending) el.Attributes.Append(Doc.CreateAttribute("Descending")).InnerText = "true";

					SortOrderNode.AppendChild(el);
				}
			}

			if (ExcelTransformation != null)
			{
				XmlNode ExcelTransformationNode = Node.AppendChild(Doc.CreateElement("ExcelTransformation"));
				ExcelTransformationNode.Attributes.Append(Doc.CreateAttribute("Mode")).InnerText = ExcelTransformation.Mode.ToString();
				if (!string.IsNullOrWhiteSpace(ExcelTransformation.OutputFile))
				{
					ExcelTransformationNode.Attributes.Append(Doc.CreateAttribute("OutputFile")).InnerText = ExcelTransformation.OutputFile;
				}
				if (!string.IsNullOrWhiteSpace(ExcelTransformation.CopyFile))
				{
					ExcelTransformationNode.Attributes.Append(Doc.CreateAttribute("CopyFile")).InnerText = ExcelTransformation.CopyFile;
				}
				if (!string.IsNullOrWhiteSpace(ExcelTransformation.TemplateCode))
				{
					ExcelTransformationNode.Attributes.Append(Doc.CreateAttribute("TemplateCode")).InnerText = ExcelTransformation.TemplateCode;
				}
				if (ExcelTransformation.AddTimeToOutputFile)
				{
					ExcelTransformationNode.Attributes.Append(Doc.CreateAttribute("AddTimeToOutputFile")).InnerText = "true";
				}
				if (!string.IsNullOrWhiteSpace(ExcelTransformation.Worksheet))
				{
					ExcelTransformationNode.Attributes.Append(Doc.CreateAttribute("Worksheet")).InnerText = ExcelTransformation.Worksheet;
				}
				if (!string.IsNullOrWhiteSpace(ExcelTransformation.Range))
				{
					ExcelTransformationNode.Attributes.Append(Doc.CreateAttribute("Range")).InnerText = ExcelTransformation.Range;
				}
				if (ExcelTransformation.InsertRows)
				{
					ExcelTransformationNode.Attributes.Append(Doc.CreateAttribute("InsertRows")).InnerText = "true";
				}
				if (ExcelTransformation.ShowCaption)
				{
					ExcelTransformationNode.Attributes.Append(Doc.CreateAttribute("ShowCaption")).InnerText = "true";
				}
				if (ExcelTransformation.ShowColumnCaptions)
				{
					ExcelTransformationNode.Attributes.Append(Doc.CreateAttribute("ShowColumnCaptions")).InnerText = "true";
				}
				if (ExcelTransformation.ShowBorders)
				{
					ExcelTransformationNode.Attributes.Append(Doc.CreateAttribute("ShowBorders")).InnerText = "true";
				}
			}
			if (!string.IsNullOrWhiteSpace(Script))
			{
				XmlNode ScriptNode = Node.AppendChild(Doc.CreateElement("script"));
				// A CDATA section keeps characters such as < and & in the script unescaped;
				// InnerText returns the same text on reparse.
				XmlCDataSection scriptCData = Doc.CreateCDataSection(Script);
				ScriptNode.AppendChild(scriptCData);
			}

			return Doc;
		}

		/// <summary>
		/// Creates new DataItems and Elements collections, so a second UserReportDialog element
		/// discards what the first one built. A Caption attribute is overwritten when a valid
		/// CaptionId is also given.
		/// </summary>
		private void ParseUserReportDialog(XmlElement Node, Environment Environment, bool StrongCheck)
		{
			UserReportDlg.DataItems = new Dictionary<string, DataItem>();
			UserReportDlg.Elements = new List<UIElement>();

			foreach (XmlAttribute Attr in Node.Attributes)
			{
				switch (Attr.Name)
				{
					case "OnValidate":
						UserReportDlg.OnValidate = Attr.InnerText.Trim();
						break;
					case "CaptionId":
						UserReportDlg.CaptionId = Attr.InnerText.Trim();
						break;
					case "Caption":
						UserReportDlg.Caption = Attr.InnerText.Trim();
						break;
				}
			}
			if (!string.IsNullOrWhiteSpace(UserReportDlg.CaptionId))
			{
				if (!Environment.IsIdentifier(UserReportDlg.CaptionId))
					throw new ASException(string.Format(Resources.InvalidIdentifier, UserReportDlg.CaptionId));
				UserReportDlg.Caption = Environment.GetStringResource(UserReportDlg.CaptionId);
			}

			foreach (object Child in Node.ChildNodes)
			{
				XmlElement ChildEl;
				if ((ChildEl = Child as XmlElement) != null)
				{
					switch (ChildEl.Name)
					{
						case "Data":
							DocumentExtensionDefinition.ParseData(ChildEl, Environment, UserReportDlg.DataItems, StrongCheck);
							break;
						case "UI":
							// ParseUI receives the DataItems filled so far; a Data element placed
							// after UI has not yet been parsed when UI is processed.
							DocumentExtensionDefinition.ParseUI(ChildEl, Environment, UserReportDlg.DataItems, UserReportDlg.Elements);
							break;
					}
				}
			}
		}

		/// <summary>
		/// Adds each CalculatedColumn child to CalculatedColumns under its name. Dictionary.Add
		/// throws ArgumentException on a duplicate name, and other element names are skipped.
		/// </summary>
		private void ParseCalculatedColumns(XmlElement Node, Environment Environment, bool StrongCheck)
		{
			foreach (object Child in Node.ChildNodes)
			{
				XmlElement El;
				if ((El = Child as XmlElement) == null) continue;

				CalculatedColumn Column = null;
				switch (El.Name)
				{
					case "CalculatedColumn":
						Column = CalculatedColumn.Parse(El, Environment);
						CalculatedColumns.Add(Column.Name, Column);
						break;
				}
			}
		}

		/// <summary>
		/// Keys each GroupByColumn child by its name; a duplicate name makes Dictionary.Add throw
		/// ArgumentException. Text nodes and other element names are skipped.
		/// </summary>
		private void ParseGroupBy(XmlElement Node, Environment Environment, bool StrongCheck)
		{
			foreach (object Child in Node.ChildNodes)
			{
				XmlElement El;
				if ((El = Child as XmlElement) == null) continue;

				GroupByColumn Column = null;
				switch (El.Name)
				{
					case "GroupByColumn":
						Column = GroupByColumn.Parse(El, Environment);
						GroupByColumns.Add(Column.Name, Column);
						break;
				}
			}
		}

		private void ParseUserReportColumns(XmlElement Node, Environment Environment, bool StrongCheck)
		{
			foreach (object Child in Node.ChildNodes)
			{
				XmlElement El;
				if ((El = Child as XmlElement) == null) continue;

				switch (El.Name)
				{
					case "UserReportColumn":
						ParseUserReportColumn(El, Environment, StrongCheck);
						break;
				}
			}
		}

		/// <summary>
		/// Columns are appended in document order, and duplicate names are kept. A valid CaptionId
		/// replaces any Caption attribute with the resolved resource string.
		/// </summary>
		private void ParseUserReportColumn(XmlElement Node, Environment Environment, bool StrongCheck)
		{
			UserReportColumn Column = new UserReportColumn();

			foreach (XmlAttribute Attr in Node.Attributes)
			{
				switch (Attr.Name)
				{
					case "Name":
						Column.Name = Attr.InnerText.Trim();
						break;
					case "CaptionId":
						Column.CaptionId = Attr.InnerText.Trim();
						break;
					case "Caption":
						Column.Caption = Attr.InnerText.Trim();
						break;
					case "FooterSum":
						Column.FooterSum = Environment.ParseBoolean(Attr.InnerText.Trim());
						break;
					case "Visible":
						Column.Visible = Environment.ParseBoolean(Attr.InnerText.Trim());
						break;
				}
			}

			if (!string.IsNullOrWhiteSpace(Column.CaptionId))
			{
				if (!Environment.IsIdentifier(Column.CaptionId))
					throw new ASException(string.Format(Resources.InvalidIdentifier, Column.CaptionId));
				Column.Caption = Environment.GetStringResource(Column.CaptionId);
			}

			UserReportColumns.Add(Column);
		}

		/// <summary>
		/// Returns a new object on each call. Attributes that are missing keep the
		/// ExcelTransformation defaults, and an unknown Mode name makes Enum.Parse throw.
		/// </summary>
		private ExcelTransformation ParseExcelTransformation(XmlElement Node, Environment Environment, bool StrongCheck)
		{
			var ExcelTransformation = new ExcelTransformation();
			foreach (XmlAttribute Attr in Node.Attributes)
			{
				switch (Attr.Name)
				{
					case "Mode":
						ExcelTransformation.Mode = (UserRepExcelShowMode)Enum.Parse(typeof(UserRepExcelShowMode), Attr.InnerText.Trim());
						break;
					case "OutputFile":
						ExcelTransformation.OutputFile = Attr.InnerText.Trim();
						break;
					case "CopyFile":
						ExcelTransformation.CopyFile = Attr.InnerText.Trim();
						break;
					case "TemplateCode":
						ExcelTransformation.TemplateCode = Attr.InnerText.Trim();
						break;
					case "AddTimeToOutputFile":
						ExcelTransformation.AddTimeToOutputFile = Environment.ParseBoolean(Attr.InnerText.Trim());
						break;
					case "Worksheet":
						ExcelTransformation.Worksheet = Attr.InnerText.Trim();
						break;
					case "Range":
						ExcelTransformation.Range = Attr.InnerText.Trim();
						break;
					case "InsertRows":
						ExcelTransformation.InsertRows = Environment.ParseBoolean(Attr.InnerText.Trim());
						break;
					case "ShowCaption":
						ExcelTransformation.ShowCaption = Environment.ParseBoolean(Attr.InnerText.Trim());
						break;
					case "ShowColumnCaptions":
						ExcelTransformation.ShowColumnCaptions = Environment.ParseBoolean(Attr.InnerText.Trim());
						break;
					case "ShowBorders":
						ExcelTransformation.ShowBorders = Environment.ParseBoolean(Attr.InnerText.Trim());
						break;
				}
			}
			return ExcelTransformation;
		}


		/// <summary>
		/// Refuses a DataProvider that the server metadata does not list before touching the
		/// database. The command is disposed here, but the connection comes from BOS.Connection()
		/// and is left to BOS.
		/// </summary>
		public void StoreInDB(BusinessObjectsServerBase BOS)
		{
			if (!BOS.MetaDataInfo.DataProviders.ContainsKey(this.DataProvider))
				throw new InvalidOperationException("UserReport DataProvider name '" + this.DataProvider + "' not supported.");

			using (SqlCommand Command = new SqlCommand())
			{
				Command.Connection = BOS.Connection();
				Command.CommandType = CommandType.StoredProcedure;
				Command.CommandText = "asp_AddUserReport";

				// The 20-character size matches the @Name parameter used by the loading and
				// deleting code.
				Command.Parameters.Add("@Name", SqlDbType.NVarChar, 20).Value = Name;
				Command.Parameters.Add("@CaptionId", SqlDbType.NVarChar, 50).Value = CaptionId;
				Command.Parameters.Add("@DataProvider", SqlDbType.NVarChar, 50).Value = DataProvider;
				string Doc = StoreToXMLDocument().OuterXml;
				Command.Parameters.Add("@System", SqlDbType.Bit).Value = System;
				// The size is taken from the serialized text, so the whole definition is sent
				// whatever its length.
				Command.Parameters.Add("@Definition", SqlDbType.NVarChar, Doc.Length).Value = Doc;

				Command.ExecuteNonQuery();
			}
		}

		/// <summary>
		/// Reads the definition XML of the first row whose fNAME matches and parses it with the
		/// string constructor. A missing row or a blank definition throws ASException, or returns
		/// null when throwException is false.
		/// </summary>
		public static UserReportDefinition LoadFromDB(string Name, BusinessObjectsServerBase BOS, bool throwException = true)
		{
			string S = "";
			using (SqlCommand Command = new SqlCommand())
			{
				Command.Connection = BOS.Connection();
				Command.CommandText = " SELECT fDEFINITION FROM USERREPORTS  WHERE fNAME = @Name ";

				Command.Parameters.Add("@Name", SqlDbType.NVarChar, 20).Value = Name;

				// SequentialAccess is enough here because only column 0 is read, and it is read
				// once.
				using (SqlDataReader Reader = Command.ExecuteReader(CommandBehavior.SequentialAccess))
				{
					if (Reader.Read())
					{
						S = SettingsHelper.ColumnToString(Reader, 0);
					}
				}
			}
			if (!string.IsNullOrWhiteSpace(S))
			{
				Environment Environment = BOS.CreateEnvironment();
				return new UserReportDefinition(S, Environment);
			}
			else if (throwException)
			{
				throw new ASException(string.Format(Resources.UserReportDoesNotExist, Name));
			}
			return null;
		}

		/// <summary>
		/// Reads every stored definition into memory before parsing anything, so the reader is
		/// finished before any Environment work begins. Blank definitions are skipped, and only
		/// reports with a non-blank Script are returned. One parse failure throws and ends the
		/// whole load.
		/// </summary>
		public static List<UserReportDefinition> LoadFromDBScripted(BusinessObjectsServerBase BOS)
		{
			List<string> Sources = new List<string>();
			using (SqlCommand Command = new SqlCommand())
			{
				Command.Connection = BOS.Connection();
				Command.CommandText = "SELECT fDEFINITION FROM USERREPORTS";

				using (SqlDataReader Reader = Command.ExecuteReader(CommandBehavior.SequentialAccess))
				{
					while (Reader.Read())
					{
						Sources.Add(SettingsHelper.ColumnToString(Reader, 0));
					}
				}
			}
			// One Environment is shared by every definition parsed in this call.
			Environment Environment = BOS.CreateEnvironment();
			List<UserReportDefinition> Ret = new List<UserReportDefinition>();
			foreach(string Source in Sources)
			{
				if(!string.IsNullOrWhiteSpace(Source))
				{
					UserReportDefinition Definition = new UserReportDefinition(Source, Environment);
					if (!string.IsNullOrWhiteSpace(Definition.Script))
					{
						Ret.Add(Definition);
					}
				}
			}
			return Ret;
		}
	}

	#endregion

	#region UserReportsDefinitionsDataProvider

	/// <summary>
	/// Lists USERREPORTS rows through the base provider. The command builder, column-ordinal
	/// caching, per-row reading and the caption pass after loading are the hooks it overrides.
	/// </summary>
	public class UserReportsDefinitionsDataProvider : UpdatableDataProviderBase<UserReportDefinitionRow, BusinessObjectsServerBase>
	{
		private int fNAMEOrdinal;
		private int fCAPTIONIDOrdinal;
		private int fDATAPROVIDEROrdinal;
		private int fSYSTEMOrdinal;
		private int fTSOrdinal;

		/// <summary>
		/// Taken from the server metadata at construction; maps a data provider id to the text
		/// stored as each row's DataProviderName.
		/// </summary>
		private Dictionary<string, string> DataProviders;

		/// <summary>
		/// When not blank, limits the listing to reports of this data provider.
		/// </summary>
		public string ParamDataProvider { get; set; }

		public UserReportsDefinitionsDataProvider(BusinessObjectsServerBase BOS) : base(BOS)
		{
			DataProviders = BOS.MetaDataInfo.DataProviders;
		}

		public string Caption { get; set; }

		protected override SqlCommand MakeSQLCommand()
		{
			return InnerMakeUpdatedSQLCommand();
		}

		protected override SqlCommand MakeUpdatedSQLCommand(object Key)
		{
			return InnerMakeUpdatedSQLCommand(Key);
		}

		private SqlCommand InnerMakeUpdatedSQLCommand(object Key = null)
		{
			string Where = "WHERE";
			SqlCommand Command = new SqlCommand();

			Command.Connection = BOS.Connection();
			Command.CommandText =
				"SELECT fNAME, fCAPTIONID, fDATAPROVIDER, fSYSTEM, fTS \r\n" +
				"FROM USERREPORTS \r\n";

			if (!string.IsNullOrWhiteSpace(ParamDataProvider))
			{
				Command.CommandText += Where + " fDATAPROVIDER = @DataProviderName \r\n";
				Command.Parameters.Add("@DataProviderName", SqlDbType.NVarChar, 50).Value = ParamDataProvider;
				Where = "AND";
			}
			
			if (Key != null)
			{
				Command.CommandText += Where + " fNAME = @Name \r\n";
				Command.Parameters.Add("@Name", SqlDbType.NVarChar, 20).Value = (string)Key;
			}

			Command.CommandText +=
				"ORDER BY fDATAPROVIDER, fNAME";
			return Command;
		}

		/// <summary>
		/// Column positions are looked up once per result set, so ProcessDataReaderRow can read
		/// each row by index.
		/// </summary>
		protected override void BeforeFillRows(SqlDataReader reader)
		{
			fNAMEOrdinal = reader.GetOrdinal("fNAME");
			fCAPTIONIDOrdinal = reader.GetOrdinal("fCAPTIONID");
			fDATAPROVIDEROrdinal = reader.GetOrdinal("fDATAPROVIDER");
			fSYSTEMOrdinal = reader.GetOrdinal("fSYSTEM");
			fTSOrdinal = reader.GetOrdinal("fTS");
		}

		/// <summary>
		/// GetString and GetBoolean throw on NULL values, so these columns must be non-null.
		/// </summary>
		protected override void ProcessDataReaderRow(SqlDataReader reader)
		{
			UserReportDefinitionRow Row = new UserReportDefinitionRow
			{
				Name = reader.GetString(fNAMEOrdinal),
				CaptionId = reader.GetString(fCAPTIONIDOrdinal),
				DataProvider = reader.GetString(fDATAPROVIDEROrdinal),
				System = reader.GetBoolean(fSYSTEMOrdinal)
			};
			// Copies exactly 8 timestamp bytes into the array the row already allocated.
			reader.GetBytes(fTSOrdinal, 0, Row.TS, 0, 8);

			AddRow(Row);
		}

		/// <summary>
		/// Runs after the base has filled Rows. It uses one Environment to resolve each caption,
		/// and gives rows whose provider is not in DataProviders an empty DataProviderName.
		/// </summary>
		protected override void AfterFillRows(RowProcessedCallback callback)
		{
			base.AfterFillRows(callback);
			var environment = BOS.CreateEnvironment();
			foreach (var row in Rows)
			{
				row.Caption = environment.GetStringResource(row.CaptionId);
				if (DataProviders.TryGetValue(row.DataProvider, out string caption))
					row.DataProviderName = caption;
				else
					row.DataProviderName = "";
			}
		}

		public void Delete(string Name, byte[] TS)
		{
			using (SqlCommand Command = new SqlCommand())
			{
				Command.Connection = this.BOS.Connection();
				Command.CommandType = CommandType.StoredProcedure;
				Command.CommandText = "asp_deleteUserReport";

				Command.Parameters.Add("@Name", SqlDbType.NVarChar, 20).Value = Name;
				Command.Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS;

				Command.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output;

				Command.ExecuteNonQuery();
				if (Convert.ToInt32(Command.Parameters["@RowCount"].Value) == 0)
					throw new ASException(Resources.RowChangedWhenDeleted);
			}
		}

		/// <summary>
		/// Static, so it can be called with any server object and without building a provider.
		/// </summary>
		public static void UpdateLastExecDate(BusinessObjectsServerBase bosBase, string Name)
		{
			using (SqlCommand Command = new SqlCommand())
			{
				Command.Connection = bosBase.Connection();
				Command.CommandType = CommandType.StoredProcedure;
				Command.CommandText = "asp_updateLastExecDateUserReport";

				Command.Parameters.Add("@Name", SqlDbType.NVarChar, 20).Value = Name;

				Command.ExecuteNonQuery();
			}
		}
	}

	#endregion

	#region UserReportDefinitionRow

	/// <summary>
	/// A row in the listing; Matched lets the base provider find a row by its Name key.
	/// </summary>
	public class UserReportDefinitionRow : IMatchedUpdateKey
	{
		public string Name { get; set; }  // PK
		public string CaptionId { get; set; }
		public string Caption { get; set; }
		public string DataProvider { get; set; }  // id
		public string DataProviderName { get; set; }
		public bool System { get; set; }

		/// <summary>
		/// Allocated with 8 bytes up front so ProcessDataReaderRow can copy the timestamp into it.
		/// </summary>
		public byte[] TS = new byte[8];

		public UserReportDefinitionRow()
		{
			Name = "";
			Caption = "";
			CaptionId = "";
			DataProvider = "";
			DataProviderName = "";
		}

		public bool Matched(object key)
		{
			// The cast throws for a key that is not a string; the comparison is an ordinal,
			// case-sensitive string equality.
			return (string)key == Name;
		}
	}

	#endregion
}
