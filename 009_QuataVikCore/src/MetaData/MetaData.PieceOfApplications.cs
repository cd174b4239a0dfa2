/*
 * Reads, writes and stores user script definitions kept as XML in the USERSCRIPTS table. A
 * definition is parsed either from an XmlElement or from an XML string whose first UserScript
 * element is used. InnerParse reads the Name, Caption and ScriptFile attributes, checks Name and
 * Caption, then takes the script text from a script child element. StoreToXMLDocument writes the
 * same shape back with the script inlined as CDATA, and StoreInDB sends that XML to a stored
 * procedure. The two static loaders read definitions back and parse them with an Environment
 * created from BOS.
 */
using System;
using System.Xml;
using System.Data.SqlClient;
using System.Data;
using System.Collections.Generic;

namespace QuataVik.Core.MetaData
{

public class UserScriptDefinition
{
	public string Name { get; set; }
	public string Caption { get; set; }
	public string Script { get; set; }

	private void InitProperties()
	{
		Name = "";
		Caption = "";
	}
	public UserScriptDefinition(XmlElement Node, Environment Environment) : base()
	{
		InitProperties();
		InnerParse(Node, Environment, false);
	}
	public UserScriptDefinition(string Xml, Environment Environment) : base()
	{
		InitProperties();
		XmlDocument doc = new XmlDocument();
		XmlNodeList nodes = null;
		doc.LoadXml(Xml);
		if (doc.ChildNodes != null && doc.ChildNodes.Count > 0) {
			// A root named Extensions, as StoreToXMLDocument writes it, is stepped into; otherwise
			// the document's own children are searched.
			if (doc.ChildNodes[0].Name == "Extensions") {
				nodes = doc.ChildNodes[0].ChildNodes;
			} else {
				nodes = doc.ChildNodes;
			}
		} else {
			return;
		}
		XmlElement elem = null;
		foreach (XmlElement node in nodes) {
			XmlElement n = (node as XmlElement);
			if (node != null && n.Name == "UserScript") {
				elem = n;
				break;
			}
		}
		// Without a UserScript element nothing is parsed or checked, leaving Name and Caption
		// empty and Script null.
		if (elem != null) {
			InnerParse(elem, Environment, true);
		}
	}
	private void InnerParse(XmlElement Node, Environment Environment, bool StrongCheck)
	{
		foreach (XmlAttribute Attr in Node.Attributes) {
			switch (Attr.Name) {
				case "Name":
					Name = Attr.InnerText.Trim();
					break;
				case "Caption":
					Caption = Attr.InnerText.Trim();
					break;
				case "ScriptFile":
					// ScriptFile loads the script text through Environment; a script child
					// element, read after the attributes, overrides it.
					Script = Environment.LoadScriptFromFile(Attr.InnerText.Trim());
					break;
			}
		}

		if (!Environment.IsIdentifier(Name)) {
			throw new ASException(string.Format(Resources.InvalidIdentifier, Name));
		}
		// The limits of 32 and 150 characters match the NVarChar sizes of the @Name and @Caption
		// parameters in StoreInDB.
		if (Name.Length > 32) {
			throw new ASException(string.Format(Resources.FieldLengthExceeded, string.Format("{0} - {1}", "UserScript", nameof(Name)), Name, 32));
		}
		if (string.IsNullOrWhiteSpace(Caption)) {
			throw new ASException(string.Format(Resources.FieldIsEmpty, "Caption"));
		}
		if (Caption.Length > 150) {
			throw new ASException(string.Format(Resources.FieldLengthExceeded, string.Format("{0} - {1}", "UserScript", nameof(Caption)), Caption, 150));
		}

		foreach (object obj in Node.ChildNodes) {
			XmlElement n;
			if ((n = (obj as XmlElement)) != null) {
				string s = n.Name;
				if (s == "script") {
					Script = n.InnerText;
				}
			}
		}
	}
	/// <summary>
	/// Produces what the string constructor reads: Extensions, then UserScript with Name and
	/// Caption, then an optional script element; a ScriptFile reference is not written, only its
	/// loaded text.
	/// </summary>
	public XmlDocument StoreToXMLDocument()
	{
		XmlDocument doc = new XmlDocument();
		XmlNode node = doc.AppendChild(doc.CreateElement("Extensions"));
		node = node.AppendChild(doc.CreateElement("UserScript"));
		node.Attributes.Append(doc.CreateAttribute("Name")).InnerText = Name;
		node.Attributes.Append(doc.CreateAttribute("Caption")).InnerText = Caption;
		// A blank script is left out entirely, so parsing the result again leaves Script null.
		if (!string.IsNullOrWhiteSpace(Script)) {
			XmlNode scriptNode = node.AppendChild(doc.CreateElement("script"));
			XmlCDataSection codeCDATA = doc.CreateCDataSection(Script);
			scriptNode.AppendChild(codeCDATA);
		}

		return doc;
	}
	public void StoreInDB(BusinessObjectsServerBase BOS)
	{
		using (SqlCommand com = new SqlCommand()) {
			com.Connection = BOS.Connection();
			com.CommandType = CommandType.StoredProcedure;
			com.CommandText = "asp_AddUserScript";
			com.Parameters.Add("@Name", SqlDbType.NVarChar, 32).Value = Name;
			com.Parameters.Add("@Caption", SqlDbType.NVarChar, 150).Value = Caption;
			string d = StoreToXMLDocument().OuterXml;
			// The parameter size is taken from the XML's own length, so the whole definition is
			// sent.
			com.Parameters.Add("@Definition", SqlDbType.NVarChar, d.Length).Value = d;
			com.ExecuteNonQuery();
		}
	}
	static public UserScriptDefinition LoadFromDB(string Name, BusinessObjectsServerBase BOS, bool throwException = true)
	{
		string def = "";
		using (SqlCommand com = new SqlCommand()) {
			com.Connection = BOS.Connection();
			com.CommandText = " select fDEFINITION from USERSCRIPTS " + " where fNAME = @Name " ;
			com.Parameters.Add("@Name", SqlDbType.NVarChar, 32).Value = Name;

			using (SqlDataReader r = com.ExecuteReader(CommandBehavior.SequentialAccess)) {
				// Only the first matching row is read; a missing or blank definition throws
				// UserScriptDoesNotExist, or returns null when throwException is false.
				if (r.Read()) {
					def = SettingsHelper.ColumnToString(r, 0);
				}
			}
		}
		if (!string.IsNullOrWhiteSpace(def)) {
			Environment En = BOS.CreateEnvironment();
			return new UserScriptDefinition(def, En);
		} else if (throwException) {
			throw new ASException(string.Format(Resources.UserScriptDoesNotExist, Name));
		}
		return null;
	}
	static public List<UserScriptDefinition> LoadFromDBScripted(BusinessObjectsServerBase BOS)
	{
		List<string> ObjectsList = new List<string>();
		using (SqlCommand com = new SqlCommand()) {
			com.Connection = BOS.Connection();
			com.CommandText = "select fDEFINITION from USERSCRIPTS";
			// All definitions are collected and the reader closed before any parsing starts; one
			// Environment is then shared by every parse.
			using (SqlDataReader r = com.ExecuteReader(CommandBehavior.SequentialAccess)) {
				while (r.Read()) {
					ObjectsList.Add(SettingsHelper.ColumnToString(r, 0));
				}
			}
		}
		Environment En = BOS.CreateEnvironment();
		List<UserScriptDefinition> def = new List<UserScriptDefinition>();
		foreach (string d in ObjectsList) {
			if (!string.IsNullOrWhiteSpace(d))
			{
				UserScriptDefinition uCmd = new UserScriptDefinition(d, En);
				// Blank definitions and those without script text are left out; a definition that
				// fails the checks in InnerParse throws and ends the whole load.
				if (!string.IsNullOrWhiteSpace(uCmd.Script))
				{
					def.Add(uCmd);
				}
			}
		}
		return def;
	}
}
}
