/*
 * Describes data view columns: sort entries, display settings, and calculated columns that
 * round-trip through XML. CalculatedColumn.Parse reads attributes plus an Expression child,
 * validates the name, and resolves the caption from string resources. ToXml writes the same
 * attributes and child back, so its output can be parsed again.
 */
using System;
using System.Linq;
using System.Xml;

namespace QuataVik.Core.MetaData
{
	/// <summary>
	/// Sort entry for one column by name; it sorts ascending unless Descending is set.
	/// </summary>
	public class ColumnOrder
	{
		public string Name { get; set; }
		public bool Descending { get; set; }

		public ColumnOrder()
		{
			Descending = false;
		}
	}

	/// <summary>
	/// Простой класс для колонки окна сведений
	/// </summary>
	public class ViewColumn
	{
		public ViewColumnAction Action { get; set; }
		public string Name { get; set; }
		public string CaptionId { get; set; }
		public string Caption { get; set; }
		public bool FooterSum { get; set; }
		public bool Visible { get; set; }
		public string After { get; set; }
		public string Before { get; set; }
		public string Format { get; set; }

		/// <summary>
		/// Text settings start as empty strings instead of null, and a new column is visible with
		/// no footer sum.
		/// </summary>
		public ViewColumn()
		{
			CaptionId = "";
			Caption = "";
			FooterSum = false;
			Visible = true;
			this.After = "";
			this.Before = "";
			this.Format = "";
		}
	}

	public class CalculatedColumn
	{
		public string Name { get; set; }
		public string CaptionId { get; set; }
		public string Caption { get; set; }
		public string Expression { get; set; }
		public ColumnType Type { get; set; }
		public string Format { get; set; }
		/// <summary>
		/// Источник данных для упрощенного описания выражения
		/// </summary>
		public string Source { get; set; }


		/// <summary>
		/// Парсинг вычисляемой колонки из xml
		/// </summary>
		/// <param name="Node">Текущая нода метаданных</param>
		/// <param name="Environment">Окружение для проверки идентификаторов и получения строковых ресурсов</param>
		/// <returns>Создает объект вычисляемой колонки</returns>
		public static CalculatedColumn Parse(XmlElement Node, Environment Environment)
		{
			CalculatedColumn ColumnCalculated = new CalculatedColumn();

			foreach (XmlAttribute attribute in Node.Attributes)
			{
				switch (attribute.Name)
				{
					case "Name":
						ColumnCalculated.Name = attribute.InnerText.Trim();
						break;
					case "CaptionId":
						ColumnCalculated.CaptionId = attribute.InnerText.Trim();
						break;
					case "Caption":
						ColumnCalculated.Caption = attribute.InnerText.Trim();
						break;
					case "Format":
						ColumnCalculated.Format = attribute.InnerText.Trim();
						break;
					case "Source":
						ColumnCalculated.Source = attribute.InnerText.Trim();
						break;
					case "Type":
						ColumnCalculated.Type = (ColumnType)Enum.Parse(typeof(ColumnType), attribute.InnerText.Trim());
						break;
				}
			}

			foreach (var xml in Node.ChildNodes)
				if (xml is XmlElement)
					switch (((XmlElement)xml).Name)
					{
						case "Expression":
							ColumnCalculated.Expression = ((XmlElement)xml).InnerText.Trim();
							break;
					}
			// Name is validated only after every attribute is read, so attribute order in the XML
			// does not matter.
			if (!Environment.IsIdentifier(ColumnCalculated.Name))
				throw new ASException(String.Format(Resources.InvalidIdentifier, ColumnCalculated.Name));

			// Caption fallback: with no CaptionId and no Caption, the name is used. For example,
			// Name="Total" with neither attribute gives Caption "Total"; a valid CaptionId
			// replaces any literal Caption with its resource string.
			if (string.IsNullOrWhiteSpace(ColumnCalculated.CaptionId))
			{
				if (string.IsNullOrWhiteSpace(ColumnCalculated.Caption))
					ColumnCalculated.Caption = ColumnCalculated.Name;
			}
			else
			{
				if (!Environment.IsIdentifier(ColumnCalculated.CaptionId))
					throw new ASException(string.Format(Resources.InvalidIdentifier, ColumnCalculated.CaptionId));

				ColumnCalculated.Caption = Environment.GetStringResource(ColumnCalculated.CaptionId);
			}
			return ColumnCalculated;

		}

		// Выкидывает вычисляемую колонку в xml
		public XmlElement ToXml(XmlDocument xmldoc)
		{
			XmlElement xmlcol = xmldoc.CreateElement("CalculatedColumn");

			xmlcol.Attributes.Append(xmldoc.CreateAttribute("Name")).InnerText = this.Name;
			if (!string.IsNullOrWhiteSpace(this.CaptionId))
				xmlcol.Attributes.Append(xmldoc.CreateAttribute("CaptionId")).InnerText = this.CaptionId;
			else if (!string.IsNullOrWhiteSpace(this.Caption))
				xmlcol.Attributes.Append(xmldoc.CreateAttribute("Caption")).InnerText = this.Caption;

			xmlcol.Attributes.Append(xmldoc.CreateAttribute("Type")).InnerText = this.Type.ToString();
			if (!string.IsNullOrWhiteSpace(this.Format))
				xmlcol.Attributes.Append(xmldoc.CreateAttribute("Format")).InnerText = this.Format;
			if (!string.IsNullOrWhiteSpace(this.Source))
				xmlcol.Attributes.Append(xmldoc.CreateAttribute("Source")).InnerText = this.Source;
			// The expression goes out as element text, matching what Parse reads; a blank
			// expression is omitted.
			if (!string.IsNullOrWhiteSpace(this.Expression))
			{
				XmlElement AttributeXml = xmlcol.AppendChild(xmldoc.CreateElement("Expression")) as XmlElement;
				AttributeXml.InnerText = this.Expression;
			}
			return xmlcol;
		}
	}
}
