using System;
using System.Collections.Generic;
using System.Data;
using System.Xml;
using QuataVik.Core.MetaData;
using System.Data.SqlClient;

namespace QuataVik.Core.MetaData
{
	/// <summary>
	/// Data view definition
	/// </summary>
	public class DataViewDefinition
	{
		/// <summary>
		/// The name of the view
		/// </summary>
		public String Name { get; set; }
		/// <summary>
		/// The identifier of the string resource with a list title
		/// </summary>
		public String CaptionId { get; set; }
		/// <summary>
		/// The list title.
		/// </summary>
		public String Caption { get; set; }
		/// <summary>
		/// Group name
		/// </summary>
		public String Group { get; set; }
		/// <summary>
		/// Displays whether the view is a system one.
		/// </summary>
		public Boolean System { get; set; }
		/// <summary>
		/// Displays whether the view is enabled
		/// </summary>
		public Boolean IsEnabled { get; set; }
		/// <summary>
		/// Flag to show whether the definition is default for the given group
		/// </summary>
		public Boolean IsDefault { get; set; }
		/// <summary>
		/// Determines if it is mandatory to display the same columns as in the previous view
		/// </summary>
		public Boolean PreserveColumns { get; set; }
		/// <summary>
		/// View loading indication
		/// </summary>
		public ViewLoadIndication Indication { get; set; }
		/// <summary>
		/// Expanded VIEW script of the screen
		/// </summary>
		public String Script { get; set; }
		/// <summary>
		/// List of calculated columns
		/// </summary>
		public Dictionary<String, CalculatedColumn> CalculatedColumns { get; set; }
		/// <summary>
		/// List of view columns
		/// </summary>
		public List<ViewColumn> ViewColumns { get; set; }
		/// <summary>
		/// Data sorting order
		/// </summary>
		public List<ColumnOrder> SortOrder { get; set; }
		/// <summary>
		/// Dialog extension
		/// </summary>
		public DataViewDialogExtention DialogExtention { get; set; }
		/// <summary>
		/// Constructor of data view definition
		/// </summary>
		/// <param name="Node">XML definition</param>
		/// <param name="Environment">Execution Environment</param>
		public DataViewDefinition(XmlElement Node, Environment Environment, Boolean isDefault)
		{
			// InnerParse resets every flag and collection first, so a node without attributes
			// still yields an enabled, column-preserving view with empty lists.
			InnerParse(Node, Environment, false);
			// IsDefault is set after parsing because InnerParse never reads it; it comes from the
			// caller, normally the fDEFAULT column, not from the XML.
			this.IsDefault = isDefault;
		}
		/// <summary>
		/// Constructor of data view definition
		/// </summary>
		/// <param name="Xml">Xml definition</param>
		/// <param name="Environment">Execution Environment</param>
		public DataViewDefinition(String Xml, Environment Environment, Boolean isDefault)
		{
			// LoadXml throws XmlException on malformed text, so a corrupt stored definition
			// surfaces as an exception rather than a null view.
			XmlDocument DOM = new XmlDocument(); DOM.LoadXml(Xml);
			this.IsDefault = isDefault;
			// find the corresponding node of view outside the comments
			XmlElement Node = null;
			// Only top-level element children are examined; the first element named "View" wins
			// and any later ones are ignored.
			foreach (var item in DOM.ChildNodes)
			{
				if (item is XmlElement && (item as XmlElement).Name == "View") { Node = item as XmlElement; break; }
			}
			// With no "View" element nothing is parsed, so Name, Group, collections and flags keep
			// their defaults (null collections included) and the object is returned half-built.
			if (Node != null) { InnerParse(Node, Environment, true); }
		}
		/// <summary>
		/// Processes the data view definition
		/// </summary>
		/// <param name="Node">data view definition XML element</param>
		/// <param name="Environment">Execution Environment</param>
		/// <param name="StrongCheck">Indicates whether the source checking is needed</param>
		private void InnerParse(XmlElement Node, Environment Environment, Boolean StrongCheck)
		{
			#region Initialization
			System = false;
			IsEnabled = true;
			// Columns are preserved unless the XML explicitly says false; StoreToXMLDocument
			// writes the attribute only in that case, keeping the round trip symmetric.
			PreserveColumns = true; // view indicator
			Indication = ViewLoadIndication.Default;
			CalculatedColumns = new Dictionary<String, CalculatedColumn>();
			ViewColumns = new List<ViewColumn>();
			SortOrder = new List<ColumnOrder>();
			#endregion
			#region Primary attributes processing
			// Unknown attributes are silently skipped, and a repeated attribute name would
			// overwrite the earlier value.
			foreach (XmlAttribute XAttr in Node.Attributes)
			{
				switch (XAttr.Name)
				{
					case "Name": Name = XAttr.InnerText.Trim(); break;
					case "CaptionId": CaptionId = XAttr.InnerText.Trim(); break;
					case "Group": Group = XAttr.InnerText.Trim(); break;
					case "System": System = Environment.ParseBoolean(XAttr.InnerText.Trim()); break;
					case "IsEnabled": IsEnabled = Environment.ParseBoolean(XAttr.InnerText.Trim()); break;
					case "PreserveColumns": PreserveColumns = Environment.ParseBoolean(XAttr.InnerText.Trim()); break;
					// Enum.Parse is case-sensitive here and throws ArgumentException for a value
					// that is not a ViewLoadIndication member.
					case "Indication": Indication = (ViewLoadIndication)Enum.Parse(typeof(ViewLoadIndication), XAttr.InnerText.Trim()); break;
					// ScriptFile is read during the attribute pass, so a child "script" element
					// processed later replaces the file's contents.
					case "ScriptFile": Script = Environment.LoadScriptFromFile(XAttr.InnerText.Trim()); break;
				}
			}
			// check validity
			if (!Environment.IsIdentifier(Name)) { throw new ASException(String.Format(Resources.InvalidIdentifier, Name)); }
			// The 20-character limit matches the NVarChar(20) size used for @Name in every query,
			// so a longer name would be truncated in the database.
			if (Name.Length > CommonConstants.LenDataViewName) { throw new ASException(String.Format(Resources.FieldLengthExceeded, "View - Name", Name, CommonConstants.LenDataViewName)); }
			if (!Environment.IsIdentifier(CaptionId)) { throw new ASException(String.Format(Resources.InvalidIdentifier, CaptionId)); }
			// Caption is resolved only after CaptionId passes the identifier check, so
			// GetStringResource never sees an invalid id.
			Caption = Environment.GetStringResource(CaptionId);
			if (!Environment.IsIdentifier(Group)) { throw new ASException(String.Format(Resources.InvalidIdentifier, Group)); }

			#endregion

			#region The child attributes processing
			// Child elements are applied in document order; repeated ViewColumns or SortOrder
			// blocks append to the same lists.
			foreach (XmlNode Nd in Node.ChildNodes)
			{
				XmlElement Element = Nd as XmlElement; if (Element == null) { continue; }
				switch (Element.Name)
				{
					case "ViewColumns": ParseViewColumns(Element, Environment, StrongCheck); break;
					case "SortOrder": ParseSortOrder(Element, Environment, SortOrder, StrongCheck); break;
					case "CalculatedColumns": ParseCalculatedColumns(Element, Environment, CalculatedColumns, StrongCheck); break;
					case "DialogExtension": ParseDialogExtension(Element, Environment, StrongCheck); break;
					// The lowercase "script" name must match what StoreToXMLDocument writes; a
					// "Script" element would be ignored.
					case "script": Script = Element.InnerText; break;
				}
			}
			#endregion
		}
		/// <summary>
		/// Processes the Data View dialog extension
		/// </summary>
		/// <param name="Node">The data view dialog extension definition XML element</param>
		/// <param name="Environment">Execution Environment</param>
		/// <param name="StrongCheck">Indicates whether the source checking is needed</param>
		private void ParseDialogExtension(XmlElement Node, Environment Environment, Boolean StrongCheck)
		{
			// Each DialogExtension element replaces the previous extension, so only the last one
			// in the document survives.
			this.DialogExtention = new DataViewDialogExtention()
			{
				DataItems = new Dictionary<string, DataItem>(),
				Elements = new List<UIElement>()
			}; //对话框，如果自定义窗口的情况
			foreach (XmlNode Nd in Node.ChildNodes)
			{
				XmlElement Element = Nd as XmlElement; if (Element == null) { continue; }
				switch (Element.Name)
				{
					// ParseData runs before ParseUI in a well-ordered document; ParseUI receives
					// the same DataItems so UI elements can refer to them.
					case "Data": DocumentExtensionDefinition.ParseData(Element, Environment, this.DialogExtention.DataItems, StrongCheck); break;
					case "UI": DocumentExtensionDefinition.ParseUI(Element, Environment, this.DialogExtention.DataItems, this.DialogExtention.Elements); break;
				}
			}
		}

		/// <summary>
		/// Processes the calculated columns definition
		/// </summary>
		/// <param name="Node">The calculated column definition XML element</param>
		/// <param name="Environment">Execution Environment</param>
		/// <param name="CalculatedColumns">Calculated column collection</param>
		/// <param name="StrongCheck">Indicates whether the source checking is needed</param>
		internal static void ParseCalculatedColumns(XmlElement Node, Environment Environment, Dictionary<String, CalculatedColumn> CalculatedColumns, Boolean StrongCheck)
		{
			foreach (XmlNode Nd in Node.ChildNodes)
			{
				XmlElement Element = Nd as XmlElement; if (Element == null) { continue; }
				CalculatedColumn NewColumn = null;
				switch (Element.Name)
				{
					case "CalculatedColumn":
						NewColumn = CalculatedColumn.Parse(Element, Environment);
						// Dictionary.Add throws ArgumentException if two calculated columns share
						// a name, so duplicate names abort the whole parse.
						CalculatedColumns.Add(NewColumn.Name, NewColumn);
						break;
				}
			}
		}

		/// <summary>
		/// Processes the combination of data sorting fields
		/// </summary>
		/// <param name="Node">A View Order to the item with Order Column child definition XML element definition</param>
		/// <param name="Environment">Execution Environment</param>
		/// <param name="SortOrder">The collection of data sorting fields</param>
		/// <param name="StrongCheck">Indicates whether the source checking is needed</param>
		internal static void ParseSortOrder(XmlElement Node, Environment Environment, List<ColumnOrder> SortOrder, Boolean StrongCheck)
		{
			foreach (XmlNode Nd in Node.ChildNodes)
			{
				XmlElement Element = Nd as XmlElement; if (Element == null) { continue; }
				switch (Element.Name)
				{
					case "ColumnOrder": ParseColumnOrder(Element, Environment, SortOrder, StrongCheck); break;
				}
			}
		}

		/// <summary>
		/// Processes the combination of data sorting fields
		/// </summary>
		/// <param name="Node">Data sorting item definition XML element</param>
		/// <param name="Environment">Execution Environment</param>
		/// <param name="SortOrder">The collection of data sorting fields</param>
		/// <param name="StrongCheck">Indicates whether the source checking is needed</param>
		private static void ParseColumnOrder(XmlElement Node, Environment Environment, List<ColumnOrder> SortOrder, Boolean StrongCheck)
		{
			// A ColumnOrder without a Name attribute is still added with a null name; Descending
			// defaults to ascending when absent.
			ColumnOrder Order = new ColumnOrder();
			foreach (XmlAttribute Atr in Node.Attributes)
			{
				switch (Atr.Name)
				{
					case "Name": Order.Name = Atr.InnerText.Trim(); break;
					case "Descending": Order.Descending = Environment.ParseBoolean(Atr.InnerText.Trim()); break;
				}
			}
			SortOrder.Add(Order);
		}

		/// <summary>
		/// Processes the data view columns
		/// </summary>
		/// <param name="Node">The data view column combination definition XML element</param>
		/// <param name="Environment">Execution Environment</param>
		/// <param name="StrongCheck">Indicates whether the source checking is needed</param>
		private void ParseViewColumns(XmlElement Node, Environment Environment, Boolean StrongCheck)
		{
			foreach (XmlNode Nd in Node.ChildNodes)
			{
				XmlElement Element = Nd as XmlElement; if (Element == null) { continue; }
				switch (Element.Name)
				{
					case "AddColumn": ParseColumn(Element, ViewColumnAction.Add, Environment, StrongCheck); break;
					case "ModifyColumn": ParseColumn(Element, ViewColumnAction.Modify, Environment, StrongCheck); break;
					case "RemoveColumn": RemoveColumn(Element, Environment, StrongCheck); break;
				}
			}
		}

		/// <summary>
		/// Removes the view column
		/// </summary>
		/// <param name="Node">The data view column definition XML element</param>
		/// <param name="Environment">Execution Environment</param>
		/// <param name="StrongCheck">Indicates whether the source checking is needed</param>
		private void RemoveColumn(XmlElement Node, Environment Environment, bool StrongCheck)
		{
			// Removal entries carry only a name; StoreToXMLDocument writes back nothing else for
			// them.
			ViewColumn Column = new ViewColumn() { Action = ViewColumnAction.Remove };
			foreach (XmlAttribute XAttr in Node.Attributes)
			{
				switch (XAttr.Name)
				{
					case "Name": Column.Name = XAttr.InnerText.Trim(); break;
				}
			}
			ViewColumns.Add(Column);
		}

		/// <summary>
		/// Processes the view column
		/// </summary>
		/// <param name="Node">The data view column definition XML element</param>
		/// <param name="ActionType">View the column handling type</param>
		/// <param name="Environment">Execution Environment</param>
		/// <param name="StrongCheck">Indicates whether the source checking is needed</param>
		private void ParseColumn(XmlElement Node, ViewColumnAction ActionType, Environment Environment, Boolean StrongCheck)
		{
			ViewColumn Column = new ViewColumn() { Action = ActionType };
			foreach (XmlAttribute XAttr in Node.Attributes)
			{
				switch (XAttr.Name)
				{
					case "Name": Column.Name = XAttr.InnerText.Trim(); break;
					case "CaptionId": Column.CaptionId = XAttr.InnerText.Trim(); break;
					case "Caption": Column.Caption = XAttr.InnerText.Trim(); break;
					case "FooterSum": Column.FooterSum = Environment.ParseBoolean(XAttr.InnerText.Trim()); break;
					case "Visible": Column.Visible = Environment.ParseBoolean(XAttr.InnerText.Trim()); break;
					case "After": Column.After = XAttr.InnerText.Trim(); break;
					case "Before": Column.Before = XAttr.InnerText.Trim(); break;
					case "Format": Column.Format = XAttr.InnerText.Trim(); break;
				}
			}
			// A CaptionId, when present, overrides any literal Caption attribute regardless of
			// attribute order.
			if (!String.IsNullOrWhiteSpace(Column.CaptionId))
			{
				if (Environment.IsIdentifier(Column.CaptionId))
				{
					Column.Caption = Environment.GetStringResource(Column.CaptionId);
				}
				else { throw new ASException(String.Format(Resources.InvalidIdentifier, Column.CaptionId)); }
			}
			ViewColumns.Add(Column);
		}

		/// <summary>
		/// Generates the data view definition XML document
		/// </summary>
		/// <returns>XML document</returns>
		public XmlDocument StoreToXMLDocument()
		{
			XmlDocument DOM = new XmlDocument();
			// Attributes equal to their parse defaults are omitted below, so reparsing this
			// document restores the same values.
			var RootNode = DOM.AppendChild((System.Xml.XmlNode)DOM.CreateElement("View"));
			RootNode.Attributes.Append(DOM.CreateAttribute("Name")).InnerText = Name;//属性
			RootNode.Attributes.Append(DOM.CreateAttribute("CaptionId")).InnerText = CaptionId;
			RootNode.Attributes.Append(DOM.CreateAttribute("Group")).InnerText = Group;
			if (System) { RootNode.Attributes.Append(DOM.CreateAttribute("System")).InnerText = "true"; }//C#中是bool类型并不是系统的System
			if (!IsEnabled) { RootNode.Attributes.Append(DOM.CreateAttribute("IsEnabled")).InnerText = "false"; }
			if (!PreserveColumns) { RootNode.Attributes.Append(DOM.CreateAttribute("PreserveColumns")).InnerText = "false"; }
			if (Indication != ViewLoadIndication.Default) { RootNode.Attributes.Append(DOM.CreateAttribute("Indication")).InnerText = Indication.ToString(); }

			// The extension node is written even when it has no data or UI, producing an empty
			// DialogExtension element.
			if (this.DialogExtention != null)
			{
				var DialogExtensionNode = RootNode.AppendChild((System.Xml.XmlNode)DOM.CreateElement("DialogExtension"));
				if (this.DialogExtention.DataItems != null && this.DialogExtention.DataItems.Count > 0)
				{
					var DataNode = DialogExtensionNode.AppendChild((System.Xml.XmlNode)DOM.CreateElement("Data"));
					foreach (var item in this.DialogExtention.DataItems.Values)
					{
						DataNode.AppendChild((XmlNode)item.ToXml(DOM));
					}
				}
				if (this.DialogExtention.Elements != null && this.DialogExtention.Elements.Count > 0)
				{
					var UINode = DialogExtensionNode.AppendChild((System.Xml.XmlNode)DOM.CreateElement("UI"));
					foreach (var item in this.DialogExtention.Elements)
					{
						UINode.AppendChild((XmlNode)item.ToXml(DOM));
					}
				}
			}

			#region Calculation row
			// Calculated columns are written before ViewColumns and SortOrder; InnerParse accepts
			// any child order, so this order is for readability only.
			if (CalculatedColumns.Count > 0)
			{
				var CalculatedColumnsNode = RootNode.AppendChild((System.Xml.XmlNode)DOM.CreateElement("CalculatedColumns"));//计算行
				foreach (var item in CalculatedColumns.Values)
				{
					CalculatedColumnsNode.AppendChild((System.Xml.XmlNode)item.ToXml(DOM));
				}
			}
			#endregion

			#region View column
			if (ViewColumns.Count > 0)
			{
				var ViewColumnsNode = RootNode.AppendChild((System.Xml.XmlNode)DOM.CreateElement("ViewColumns"));//视图列
				foreach (var item in ViewColumns)
				{
					System.Xml.XmlElement XColumn = null;
					switch (item.Action)
					{
						case ViewColumnAction.Add:
							XColumn = DOM.CreateElement("AddColumn");
							break;
						case ViewColumnAction.Modify:
							XColumn = DOM.CreateElement("ModifyColumn");
							break;
						case ViewColumnAction.Remove:
							XColumn = DOM.CreateElement("RemoveColumn");
							break;
					}
					// For an Action value outside the three cases XColumn stays null and this line
					// throws NullReferenceException.
					XColumn.Attributes.Append(DOM.CreateAttribute("Name")).InnerText = item.Name;
					if (item.Action != ViewColumnAction.Remove)
					{
						// CaptionId is preferred; the literal Caption is written only when no
						// CaptionId exists, matching how ParseColumn resolves captions.
						if (!String.IsNullOrWhiteSpace(item.CaptionId))
							XColumn.Attributes.Append(DOM.CreateAttribute("CaptionId")).InnerText = item.CaptionId;
						else if (!String.IsNullOrWhiteSpace(item.Caption))
							XColumn.Attributes.Append(DOM.CreateAttribute("Caption")).InnerText = item.Caption;
						if (!String.IsNullOrWhiteSpace(item.Format))
							XColumn.Attributes.Append(DOM.CreateAttribute("Format")).InnerText = item.Format;
						if (item.FooterSum) XColumn.Attributes.Append(DOM.CreateAttribute("FooterSum")).InnerText = "true";
						if (!item.Visible) XColumn.Attributes.Append(DOM.CreateAttribute("Visible")).InnerText = "false";
						if (!String.IsNullOrWhiteSpace(item.After))
							XColumn.Attributes.Append(DOM.CreateAttribute("After")).InnerText = item.After;
						if (!String.IsNullOrWhiteSpace(item.Before))
							XColumn.Attributes.Append(DOM.CreateAttribute("Before")).InnerText = item.Before;
					}
					ViewColumnsNode.AppendChild((System.Xml.XmlNode)XColumn);
				}
			}
			#endregion

			#region data sort
			if (SortOrder.Count > 0)
			{
				var SortOrderNode = RootNode.AppendChild((System.Xml.XmlNode)DOM.CreateElement("SortOrder"));//数据排序
				foreach (var item in SortOrder)
				{
					var ColumnOrderNode = DOM.CreateElement("ColumnOrder");
					ColumnOrderNode.Attributes.Append(DOM.CreateAttribute("Name")).InnerText = item.Name;
					if (item.Descending)
						ColumnOrderNode.Attributes.Append(DOM.CreateAttribute("Descending")).InnerText = "true";
					SortOrderNode.AppendChild((System.Xml.XmlNode)ColumnOrderNode);
				}
			}
			#endregion
			#region Script
			if (!String.IsNullOrWhiteSpace(Script))
			{
				var Script = RootNode.AppendChild((System.Xml.XmlNode)DOM.CreateElement("script"));
				// The script goes in a CDATA section so characters like < and & in it need no
				// escaping.
				var Cdata = DOM.CreateCDataSection(this.Script);
				Script.AppendChild((System.Xml.XmlNode)Cdata);
			}
			#endregion
			return DOM;
		}

		/// <summary>
		/// Filling the definition data from the database
		/// </summary>
		/// <param name="Group">The action group name</param>
		/// <param name="Name">Definition name</param>
		/// <param name="BOS">Business objects server</param>
		public static DataViewDefinition LoadFromDB(String Group, String Name, BusinessObjectsServerBase BOS)
		{
			// An empty string means "not found"; the method then returns null instead of a
			// definition.
			string XmlDefinition = ""; bool isDefault = false;
			using (SqlCommand SQLC = new SqlCommand())
			{
				SQLC.Connection = BOS.Connection();
				SQLC.CommandText = "SELECT fDEFINITION, fDEFAULT FROM DATAVIEWDEF WHERE fGROUP = @Group and fNAME = @Name";
				SQLC.Parameters.Add("@Name", SqlDbType.NVarChar, 20).Value = Name;
				SQLC.Parameters.Add("@Group", SqlDbType.NVarChar, 20).Value = Group;
				// SequentialAccess requires reading columns in ascending order, so fDEFINITION (0)
				// must be read before fDEFAULT (1).
				using (SqlDataReader Reader = SQLC.ExecuteReader(CommandBehavior.SequentialAccess))
				{
					if (Reader.Read())
					{
						XmlDefinition = SettingsHelper.ColumnToString(Reader, 0); isDefault = Reader.GetBoolean(1);
					}
				}
			}
			if (!String.IsNullOrWhiteSpace(XmlDefinition))
			{
				Environment Environment = BOS.CreateEnvironment();
				return new DataViewDefinition(XmlDefinition, Environment, isDefault);
			}
			return null;
		}

		/// <summary>
		/// Filling the data view definition from the database
		/// </summary>
		/// <param name="BOS">Business objects server</param>
		public static List<DataViewDefinition> LoadFromDBScripted(BusinessObjectsServerBase BOS)
		{
			// All rows are buffered before parsing so the reader and its connection are closed
			// before any definition is built.
			List<Tuple<string, bool>> XmlDefinitions = new List<Tuple<string, bool>>();
			using (SqlCommand SQLC = new SqlCommand())
			{
				SQLC.Connection = BOS.Connection();
				SQLC.CommandText = "SELECT fDEFINITION, fDEFAULT FROM DATAVIEWDEF";
				using (SqlDataReader Reader = SQLC.ExecuteReader(CommandBehavior.SequentialAccess))
				{
					while (Reader.Read())
					{
						XmlDefinitions.Add(new Tuple<string, bool>(SettingsHelper.ColumnToString(Reader, 0), Reader.GetBoolean(1)));
					}
				}
			}
			Environment Environment = BOS.CreateEnvironment();
			List<DataViewDefinition> Out = new List<DataViewDefinition>();
			foreach (var XmlDefinition in XmlDefinitions)
			{
				if (!string.IsNullOrWhiteSpace(XmlDefinition.Item1))
				{
					DataViewDefinition DataView = new DataViewDefinition(XmlDefinition.Item1, Environment, XmlDefinition.Item2);
					// Only views that carry a script are returned; views without one are parsed
					// and discarded.
					if (!string.IsNullOrWhiteSpace(DataView.Script)) Out.Add(DataView);
				}
			}
			return Out;
		}


		/// <summary>
		/// Filling the data view definition from the database
		/// </summary>
		/// <param name="Group">Action group</param>
		/// <param name="BOS">Business objects server</param>
		public static DataViewDefinition LoadDefaultFromDB(String Group, BusinessObjectsServerBase BOS)
		{
			string XmlDefinition = "";
			using (SqlCommand SQLC = new SqlCommand())
			{
				SQLC.Connection = BOS.Connection();
				// If several rows in a group have fDEFAULT = 1, only the first one the server
				// returns is used.
				SQLC.CommandText = "SELECT fDEFINITION FROM DATAVIEWDEF WHERE fGROUP = @Group and fDEFAULT = 1";
				SQLC.Parameters.Add("@Group", SqlDbType.NVarChar, 20).Value = Group;
				using (SqlDataReader Reader = SQLC.ExecuteReader(CommandBehavior.SequentialAccess))
				{
					if (Reader.Read())
					{
						XmlDefinition = SettingsHelper.ColumnToString(Reader, 0);
					}
				}
			}
			if (!String.IsNullOrWhiteSpace(XmlDefinition))
			{
				Environment Environment = BOS.CreateEnvironment();
				return new DataViewDefinition(XmlDefinition, Environment, true);
			}
			return null;
		}
		/// <summary>
		/// Sets the data in the database
		/// </summary>
		/// <param name="BOS">Business objects server</param>
		public void StoreInDB(BusinessObjectsServerBase BOS)
		{
			// Groups not registered in the metadata are rejected before any database call.
			if (!BOS.MetaDataInfo.DataViewGroups.ContainsKey(Group)) { throw new InvalidOperationException("View group name '" + Group + "' not supported."); }
			using (SqlCommand SQLC = new SqlCommand())
			{
				SQLC.Connection = BOS.Connection();
				SQLC.CommandType = CommandType.StoredProcedure;
				SQLC.CommandText = "asp_AddDATAVIEWDEF";
				SQLC.Parameters.Add("@Name", SqlDbType.NVarChar, 20).Value = this.Name;
				SQLC.Parameters.Add("@CaptionId", SqlDbType.NVarChar, 50).Value = this.CaptionId;
				SQLC.Parameters.Add("@Group", SqlDbType.NVarChar, 20).Value = this.Group;
				String XMLDefines = StoreToXMLDocument().OuterXml;
				SQLC.Parameters.Add("@System", SqlDbType.Bit).Value = this.System;
				SQLC.Parameters.Add("@Enabled", SqlDbType.Bit).Value = this.IsEnabled;
				// The parameter size equals the serialized length, so the whole XML is sent
				// without truncation.
				SQLC.Parameters.Add("@Definition", SqlDbType.NVarChar, XMLDefines.Length).Value = XMLDefines;
				SQLC.ExecuteNonQuery();
			}
		}
	}
}
