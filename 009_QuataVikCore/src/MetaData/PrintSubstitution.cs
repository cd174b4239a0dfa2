/*
 * Reads a named print substitution and its caption from XML and writes it back. A CaptionId must
 * be an identifier and is replaced by a string resource as Caption; without one, Caption is the
 * given text or else the Name.
 */
using System;
using System.Linq;

namespace QuataVik.Core.MetaData
{
  public class PrintSubstitution
  {
    public string Name { get; set; }
    public string CaptionId { get; set; }
    public string Caption { get; set; }

    public static PrintSubstitution Parse(System.Xml.XmlElement Node, Environment Environment)
    {
      PrintSubstitution newElem = new PrintSubstitution();
      foreach (System.Xml.XmlAttribute a in Node.Attributes)
      {
        switch (a.Name)
        {
          case "Name":
            newElem.Name = a.InnerText.Trim();
            break;
          case "CaptionId":
            newElem.CaptionId = a.InnerText.Trim();
            break;
          case "Caption":
            newElem.Caption = a.InnerText.Trim();
            break;
        }
      }

      if (!Environment.IsIdentifier(newElem.Name))
      {
        throw new ASException(string.Format(Resources.InvalidIdentifier, newElem.Name));
      }

      // Example: Name="Total" with no caption attributes gives Caption "Total".
      if (string.IsNullOrWhiteSpace(newElem.CaptionId))
      {
        if (string.IsNullOrWhiteSpace(newElem.Caption))
        {
          newElem.Caption = newElem.Name;
        }
      }
      else
      {
        if (!Environment.IsIdentifier(newElem.CaptionId))
        {
          throw new ASException(string.Format(Resources.InvalidIdentifier, newElem.CaptionId));
        }
        newElem.Caption = Environment.GetStringResource(newElem.CaptionId);
      }

      return newElem;
    }

    /// <summary>
    /// Writes CaptionId when present, otherwise Caption, so a caption defaulted from Name is
    /// written out as a Caption attribute equal to Name.
    /// </summary>
    public System.Xml.XmlElement ToXml(System.Xml.XmlDocument xmldoc)
    {
      System.Xml.XmlElement ps = xmldoc.CreateElement("PrintSubstitution");

      // Name
      ps.Attributes.Append(xmldoc.CreateAttribute("Name")).InnerText = Name;
      // CaptionId/Caption
      if (!string.IsNullOrWhiteSpace(CaptionId))
      {
        ps.Attributes.Append(xmldoc.CreateAttribute("CaptionId")).InnerText = CaptionId;
      }
      else if (!string.IsNullOrWhiteSpace(Caption))
      {
        ps.Attributes.Append(xmldoc.CreateAttribute("Caption")).InnerText = Caption;
      }
      return ps;
    }
  }
}
