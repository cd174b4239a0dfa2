/*
 * Parses a UI field bound to a data item, with an optional drop-down list, from XML and writes it
 * back. UIField.Parse reads attributes, then child elements, then checks that the named data item
 * exists in the given dictionary and is not calculated, and last resolves CaptionId into Caption.
 * A field holds at most one drop-down, given as a DropDown, DropDownComment or MultiSelect
 * element, and ParseDropDown records which one through flags. ToXml writes only attributes that
 * differ from the constructor defaults.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace QuataVik.Core.MetaData
{
  /// <summary>
  /// Settings of a field's drop-down list; by default values are checked, comments shown, text
  /// editable, no addition buttons, and neither comment nor multi-select mode.
  /// </summary>
  public class DropDown
  {
    public DropDown()
    {
      CheckValue = true;
      ShowComment = true;
      AllowAdditionButtons = false;
      IsDropDownComment = false;
      IsTextEditable = true;
      IsMultiSelect = false;
    }

    public string Name { get; set; }
    public string Group { get; set; }
    public bool CheckValue { get; set; }
    public bool ShowComment { get; set; }
    public bool AllowAdditionButtons { get; set; }
    public bool IsTextEditable { get; set; }
    public bool IsMultiSelect { get; set; }
    public bool IsDropDownComment { get; set; }
  }
  public class UIField : UIElement
  {
    /// <summary>
    /// The three element names that may carry a drop-down, used both when parsing and when writing.
    /// </summary>
    const string DropDownId = "DropDown";
    const string DropDownCommentId = "DropDownComment";
    const string MultiSelectId = "MultiSelect";

    public string Name { get; set; }
    public DataItem DataItem { get; set; }
    public DropDown DropDownItem { get; set; }
    public string ReadOnlySource { get; set; }
    public HorizontalAlignment HorizontalAlignment { get; set; }
    public string CaptionId { get; set; }
    public string Caption { get; set; }
    public bool HideCaption { get; set; }
    public bool StoreValue { get; set; }

    /// <summary>
    /// Defaults: left aligned, caption shown, value stored.
    /// </summary>
    public UIField()
    {
      this.HorizontalAlignment = HorizontalAlignment.Left;
      HideCaption = false;
      StoreValue = true;
    }

    /// <summary>
    /// The DataItem attribute fills Name, which links the field to an entry in DataItems.
    /// </summary>
    public static UIField Parse(XmlElement Node, Environment Environment, Dictionary<string, DataItem> DataItems)
    {
      UIField newElem = new UIField();
      foreach (XmlAttribute a in Node.Attributes)
      {
        switch (a.Name)
        {
          case "DataItem":
            newElem.Name = a.InnerText.Trim();
            break;
          case "CaptionId":
            newElem.CaptionId = a.InnerText.Trim();
            break;
          case "Caption":
            newElem.Caption = a.InnerText.Trim();
            break;
          case "ReadOnlySource":
            newElem.ReadOnlySource = a.InnerText.Trim();
            break;
          case "HideCaption":
            newElem.HideCaption = Environment.ParseBoolean(a.InnerText.Trim());
            break;
          case "StoreValue":
            newElem.StoreValue = Environment.ParseBoolean(a.InnerText.Trim());
            break;
          case "HorizontalAlignment":
            // Enum.Parse matches member names case-sensitively and throws for an unknown name, so
            // "left" fails where "Left" works.
            newElem.HorizontalAlignment = (HorizontalAlignment)Enum.Parse(typeof(HorizontalAlignment), a.InnerText.Trim());
            break;
        }
      }
      foreach (XmlNode n in Node.ChildNodes)
      {
        XmlElement Elem = n as XmlElement;
        if (Elem != null)
        {
          switch (Elem.Name)
          {
            case "ReadOnly":
              // A ReadOnly child element is rejected as an invalid identifier; the ReadOnlySource
              // attribute is the form this parser accepts.
              throw new ASException(string.Format(Resources.InvalidIdentifier, "ReadOnly"));
            case DropDownId:
            case DropDownCommentId:
            case MultiSelectId:
              // A second drop-down element of any of the three kinds throws, so a field cannot
              // have both a DropDown and a MultiSelect.
              if (newElem.DropDownItem != null)
              {
                throw new ASException(string.Format(Resources.DataItemHasMultipleDefinitions, Elem.Name));
              }
              newElem.DropDownItem = ParseDropDown(Elem, Environment);
              break;
          }
        }
      }
      // check DataItem
      if (!Environment.IsIdentifier(newElem.Name))
      {
        throw new ASException(string.Format(Resources.InvalidIdentifier, newElem.Name));
      }
      DataItem di;
      // Lookup is by exact key, so the Data element defining this name must already be parsed; a
      // calculated item is refused for the UI.
      if (DataItems.TryGetValue(newElem.Name, out di))
      {
        newElem.DataItem = di;
        if (newElem.DataItem.IsCalculated)
        {
          throw new ASException(string.Format(Resources.DataItemNotForUI, newElem.Name));
        }
      }
      else
      {
        throw new ASException(string.Format(Resources.DataItemNotExists, newElem.Name));
      }
      // Caption
      if (!string.IsNullOrWhiteSpace(newElem.CaptionId))
      {
        // A CaptionId is resolved to a resource string and replaces any Caption attribute.
        if (!Environment.IsIdentifier(newElem.CaptionId))
        {
          throw new ASException(string.Format(Resources.InvalidIdentifier, newElem.CaptionId));
        }
        newElem.Caption = Environment.GetStringResource(newElem.CaptionId);
      }
      return newElem;
    }

    /// <summary>
    /// The element name sets the mode: DropDownComment sets IsDropDownComment, MultiSelect sets
    /// IsMultiSelect, DropDown sets neither; no attribute sets these flags.
    /// </summary>
    private static DropDown ParseDropDown(System.Xml.XmlElement Node, Environment Environment)
    {
      DropDown newElem = new DropDown();
      if (Node.Name == DropDownCommentId)
      {
        newElem.IsDropDownComment = true;
      }
      else if (Node.Name == MultiSelectId)
      {
        newElem.IsMultiSelect = true;
      }

      foreach (XmlAttribute a in Node.Attributes)
      {
        switch (a.Name)
        {
          case "Name":
            newElem.Name = a.InnerText.Trim();
            break;
          case "Group":
            newElem.Group = a.InnerText.Trim();
            break;
          case "CheckValue":
            newElem.CheckValue = Environment.ParseBoolean(a.InnerText.Trim());
            break;
          case "ShowComment":
            newElem.ShowComment = Environment.ParseBoolean(a.InnerText.Trim());
            break;
          case "AllowAdditionButtons":
            newElem.AllowAdditionButtons = Environment.ParseBoolean(a.InnerText.Trim());
            break;
          case "IsTextEditable":
            newElem.IsTextEditable = Environment.ParseBoolean(a.InnerText.Trim());
            break;
        }
      }
      // DropDown Name
      if (!Environment.IsIdentifier(newElem.Name))
      {
        throw new ASException(string.Format(Resources.InvalidIdentifier, newElem.Name));
      }
      // Group falls back to Name, so Name="Cities" without a Group gives Group "Cities".
      if (string.IsNullOrWhiteSpace(newElem.Group))
      {
        newElem.Group = newElem.Name;
      }
      return newElem;
    }

    /// <summary>
    /// Attributes equal to the defaults are left out, and a resolved CaptionId is written instead
    /// of Caption.
    /// </summary>
    public override XmlElement ToXml(XmlDocument xmldoc)
    {
      System.Xml.XmlElement uf = xmldoc.CreateElement("UIField");

      // Name
      uf.Attributes.Append(xmldoc.CreateAttribute("DataItem")).InnerText = Name;
      // CaptionId/Caption
      if (!string.IsNullOrWhiteSpace(CaptionId))
      {
        uf.Attributes.Append(xmldoc.CreateAttribute("CaptionId")).InnerText = CaptionId;
      }
      else if (!string.IsNullOrWhiteSpace(Caption))
      {
        uf.Attributes.Append(xmldoc.CreateAttribute("Caption")).InnerText = Caption;
      }
      // HideCaption
      if (this.HideCaption)
      {
        uf.Attributes.Append(xmldoc.CreateAttribute("HideCaption")).InnerText = "true";
      }
      // StoreValue
      if (!this.StoreValue)
      {
        uf.Attributes.Append(xmldoc.CreateAttribute("StoreValue")).InnerText = "false";
      }
      // HorizontalAlignment
      if (this.HorizontalAlignment != HorizontalAlignment.Left)
      {
        uf.Attributes.Append(xmldoc.CreateAttribute("HorizontalAlignment")).InnerText = this.HorizontalAlignment.ToString();
      }
      // ReadOnlySource
      if (!string.IsNullOrWhiteSpace(ReadOnlySource))
      {
        uf.Attributes.Append(xmldoc.CreateAttribute("ReadOnlySource")).InnerText = ReadOnlySource;
      }

      if (this.DropDownItem != null)
      {
        XmlElement dd;
        // The comment flag is checked first, so a drop-down with both flags set is written as
        // DropDownComment; parsing sets at most one of them.
        if (this.DropDownItem.IsDropDownComment)
          dd = xmldoc.CreateElement(DropDownCommentId);
        else if (this.DropDownItem.IsMultiSelect)
          dd = xmldoc.CreateElement(MultiSelectId);
        else
          dd = xmldoc.CreateElement(DropDownId);
        dd.Attributes.Append(xmldoc.CreateAttribute("Name")).InnerText = DropDownItem.Name;
        // Group is omitted when it equals Name, since parsing restores that default: Name="Cities"
        // with Group="Cities" writes only Name.
        if (!string.IsNullOrWhiteSpace(DropDownItem.Group) && (DropDownItem.Name != DropDownItem.Group))
        {
          dd.Attributes.Append(xmldoc.CreateAttribute("Group")).InnerText = DropDownItem.Group;
        }
        if (!DropDownItem.CheckValue)
        {
          dd.Attributes.Append(xmldoc.CreateAttribute("CheckValue")).InnerText = "false";
        }
        if (!DropDownItem.ShowComment)
        {
          dd.Attributes.Append(xmldoc.CreateAttribute("ShowComment")).InnerText = "false";
        }
        if (DropDownItem.AllowAdditionButtons)
        {
          dd.Attributes.Append(xmldoc.CreateAttribute("AllowAdditionButtons")).InnerText = "true";
        }
        if (!DropDownItem.IsTextEditable)
        {
          dd.Attributes.Append(xmldoc.CreateAttribute("IsTextEditable")).InnerText = "false";
        }
        uf.AppendChild(dd);
      }

      return uf;
    }
  }
}
