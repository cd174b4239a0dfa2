/*
 * Describes groups of UI elements that can hold fields and further groups, parsed from XML and
 * written back. Parse reads attributes, then children recursively, passing the same DataItems down
 * so every nested field resolves against one set of data items, and finally turns a CaptionId into
 * a resource caption. ToXml writes only values that differ from the constructor defaults.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace QuataVik.Core.MetaData
{
  /// <summary>
  /// A layout container; by default it is horizontal, not collapsible and not collapsed.
  /// </summary>
  public class UIGroup : UIElement
  {
    public string CaptionId { get; set; }
    public string Caption { get; set; }
    public bool isHorisontal { get; set; }
    public bool IsCollapsible { get; set; }
    public bool IsCollapsed { get; set; }
    public List<UIElement> Elements { get; set; }
    public UIGroup()
    {
      Elements = new List<UIElement>();
      isHorisontal = true;
      IsCollapsible = false;
      IsCollapsed = false;
    }

    public static UIGroup Parse(System.Xml.XmlElement Node, Environment Environment, Dictionary<string, DataItem> DataItems)
    {
      UIGroup newElem = new UIGroup();
      foreach (XmlAttribute a in Node.Attributes)
      {
        switch (a.Name)
        {
          case "CaptionId":
            newElem.CaptionId = a.InnerText.Trim();
            break;
          case "Caption":
            newElem.Caption = a.InnerText.Trim();
            break;
          case "isHorisontal":
            newElem.isHorisontal = Environment.ParseBoolean(a.InnerText.Trim());
            break;
          case "IsCollapsible":
            newElem.IsCollapsible = Environment.ParseBoolean(a.InnerText.Trim());
            break;
          case "IsCollapsed":
            newElem.IsCollapsed = Environment.ParseBoolean(a.InnerText.Trim());
            break;
        }
      }
      // Unknown child elements are ignored, and children keep their order from the XML.
      foreach (XmlNode n in Node.ChildNodes)
      {
        XmlElement Elem = n as XmlElement;
        if (Elem != null)
        {
          UIElement childElem = null;
          switch (Elem.Name)
          {
            case "UIField":
              childElem = UIField.Parse(Elem, Environment, DataItems);
              break;
            case "UIGroup":
              childElem = UIGroup.Parse(Elem, Environment, DataItems);
              break;
          }
          if (childElem != null)
          {
            newElem.Elements.Add(childElem);
          }
        }
      }
      // A CaptionId overrides any Caption attribute; an invalid identifier throws only after all
      // children have been parsed.
      if (!string.IsNullOrWhiteSpace(newElem.CaptionId))
      {
        if (Environment.IsIdentifier(newElem.CaptionId))
        {
          newElem.Caption = Environment.GetStringResource(newElem.CaptionId);
        }
        else
        {
          throw new ASException(string.Format(Resources.InvalidIdentifier, newElem.CaptionId));
        }
      }
      return newElem;
    }

    /// <summary>
    /// CaptionId wins over Caption, so a caption resolved from a resource is not written out.
    /// </summary>
    public override System.Xml.XmlElement ToXml(System.Xml.XmlDocument xmldoc)
    {
      System.Xml.XmlElement ps = xmldoc.CreateElement("UIGroup");

      // CaptionId/Caption
      if (!string.IsNullOrWhiteSpace(CaptionId))
      {
        ps.Attributes.Append(xmldoc.CreateAttribute("CaptionId")).InnerText = CaptionId;
      }
      else if (!string.IsNullOrWhiteSpace(Caption))
      {
        ps.Attributes.Append(xmldoc.CreateAttribute("Caption")).InnerText = Caption;
      }

      // Written only as false, since true is the default; a horizontal, non-collapsible, expanded
      // group writes just its caption and children.
      if (!this.isHorisontal)
      {
        ps.Attributes.Append(xmldoc.CreateAttribute("isHorisontal")).InnerText = "false";
      }
      if (this.IsCollapsible)
      {
        ps.Attributes.Append(xmldoc.CreateAttribute("IsCollapsible")).InnerText = "true";
      }
      if (this.IsCollapsed)
      {
        ps.Attributes.Append(xmldoc.CreateAttribute("IsCollapsed")).InnerText = "true";
      }

      if (this.Elements.Count > 0)
      {
        foreach (UIElement ue in this.Elements)
        {
          ps.AppendChild(ue.ToXml(xmldoc));
        }
      }

      return ps;
    }

  }

  /// <summary>
  /// Base for everything placed in a UI element list; each kind writes itself as one XML element.
  /// </summary>
  public abstract class UIElement
  {
    public abstract System.Xml.XmlElement ToXml(System.Xml.XmlDocument xmldoc);
  }
}
