/*
 * Builds an AWPTreeNode hierarchy from nested AWPNode and AWPLeaf XML elements, and writes nodes
 * back out as XML. Parse reads an element's attributes and resolves caption and tooltip through
 * Environment string resources. It then attaches the result under the given parent tree node and
 * recurses into child elements. Branch ids come from one counter passed by ref through the whole
 * recursion, while Order is copied into each call. NodeToXml and LeafToXml emit attributes that
 * Parse can read back, preferring resource ids over literal text and leaving out tooltips that
 * Parse would rebuild from the caption.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace QuataVik.Core.MetaData
{
    public class AWPNode
    {
        public short Id { get; set; }
        public string CaptionId { get; set; }
        public string Caption { get; set; }
        public string TooltipId { get; set; }
        public string Tooltip { get; set; }
        public string Icon { get; set; }
        public AWPCommandType CommandType { get; set; }
        public string Command { get; set; }
        /// <summary>
        /// Order is passed by value, so each call numbers its own children upward from the Order it
        /// received. Example: with Order 0, Id 1 at the root, a first child AWPNode gets Order 1
        /// and Id 2. A leaf inside it gets Order 2, and the root's next child also gets Order 2. Id
        /// is passed by ref and only AWPNode elements advance it, so it keeps rising across the
        /// whole tree.
        /// </summary>
        public static AWPNode Parse(XmlElement Node, Environment Environment, List<AWPTreeNode> AWPNodes, AWPTreeNode ownAPWTreeNode, int Order, bool isLeaf, ref short Id)
        {
            AWPNode AWPNode = new AWPNode();
            foreach (XmlAttribute attribute in Node.Attributes)
            {
                switch (attribute.Name)
                {
                    case "CaptionId":
                        AWPNode.CaptionId = attribute.InnerText.Trim();
                        break;
                    case "Caption":
                        AWPNode.Caption = attribute.InnerText.Trim();
                        break;
                    case "TooltipId":
                        AWPNode.TooltipId = attribute.InnerText.Trim();
                        break;
                    case "Tooltip":
                        AWPNode.Tooltip = attribute.InnerText.Trim();
                        break;
                    case "Icon":
                        AWPNode.Icon = attribute.InnerText.Trim();
                        break;
                    case "CommandType":
                        // Enum.Parse is case-sensitive here and throws ArgumentException for a
                        // name that is not an AWPCommandType member.
                        AWPNode.CommandType = (AWPCommandType)Enum.Parse(typeof(AWPCommandType), attribute.InnerText.Trim());
                        break;
                    case "Command":
                        AWPNode.Command = attribute.InnerText.Trim();
                        break;
                }
            }
            // A CaptionId takes precedence: it must be a valid identifier, and its resource string
            // replaces any literal Caption attribute.
            if (!string.IsNullOrWhiteSpace(AWPNode.CaptionId))
            {
                if (!Environment.IsIdentifier(AWPNode.CaptionId))
                    throw new ASException(string.Format(Resources.InvalidIdentifier, AWPNode.CaptionId));

                AWPNode.Caption = Environment.GetStringResource(AWPNode.CaptionId);
            }
            // Whichever way it is obtained, the caption must end up non-blank or parsing stops
            // with FieldIsEmpty.
            if (string.IsNullOrWhiteSpace(AWPNode.Caption))
                throw new ASException(string.Format(Resources.FieldIsEmpty, "Caption"));


            // With no TooltipId, a missing Tooltip falls back to the resolved caption; with one,
            // the resource string replaces any literal Tooltip.
            if (string.IsNullOrWhiteSpace(AWPNode.TooltipId))
            {
                if (string.IsNullOrWhiteSpace(AWPNode.Tooltip))
                    AWPNode.Tooltip = AWPNode.Caption;
            }
            else
            {
                if (!Environment.IsIdentifier(AWPNode.TooltipId))
                    throw new ASException(string.Format(Resources.InvalidIdentifier, AWPNode.TooltipId));

                AWPNode.Tooltip = Environment.GetStringResource(AWPNode.TooltipId);
            }

            // Only branch nodes take a number from the shared counter; leaves keep Id 0.
            if (isLeaf == false)
            {
                if (AWPNode.Id == 0)
                    AWPNode.Id = Id;
            }

            AWPTreeNode CurentAWPTreeNode = null;
            if (isLeaf)//если текущая нода в xml является листом, а не рутом или развилкой, то лист добавляется к текущей ноде
            {
                AWPTreeNode NewLeaf = new AWPTreeNode() { treeNode = AWPNode };//в текущую запись xml пишем лист вершины 
                ownAPWTreeNode.AWPTreeNodes.Add(NewLeaf);
                NewLeaf.Order = Order;
                // Because the current node stays the parent for a leaf, any elements nested inside
                // an AWPLeaf are attached at the leaf's own level.
                CurentAWPTreeNode = ownAPWTreeNode;

            }
            else
            {
                CurentAWPTreeNode = new AWPTreeNode() { treeNode = AWPNode };//если рутовая нода или развлика идем на глубину следующией записи и пишем как дочернию
                ownAPWTreeNode.AWPTreeNodes.Add(CurentAWPTreeNode);
                CurentAWPTreeNode.Order = Order;
            }

            
            // Only AWPNode and AWPLeaf elements are followed; text, comments and other element
            // names are skipped.
            foreach (var AWPXML in Node.ChildNodes)//полученой записи присваиваем все дочерние записи xml
            {
                XmlElement element;

                if ((element = AWPXML as XmlElement) != null)
                {
                    switch (element.Name)
                    {
                        // Id is advanced before the recursive call so the child branch receives
                        // the next number, and increments made deeper in the subtree come back
                        // through ref.
                        case "AWPNode": Order++; Id++; Parse(element, Environment, AWPNodes, CurentAWPTreeNode, Order, false, ref Id); break;
                        case "AWPLeaf": Order++; Parse(element, Environment, AWPNodes, CurentAWPTreeNode, Order, true, ref Id); break;
                    }
                }
            }

            // The caller reaches the built tree through ownAPWTreeNode; the returned AWPNode is
            // only this element's own data.
            return AWPNode;
        }

        /// <summary>
        /// Writes into the element the caller supplies; the Id attribute is taken from the Id
        /// property.
        /// </summary>
        public XmlElement NodeToXml(XmlDocument xmldoc, XmlElement node, short id)
        {
            CommonAttributesAppendToXmlNode(xmldoc, node);
            node.Attributes.Append(xmldoc.CreateAttribute("Id")).InnerText = Id.ToString();
            return node;
        }

        public XmlElement LeafToXml(XmlDocument xmldoc)
        {
            XmlElement node = xmldoc.CreateElement("AWPLeaf");

            // Only UserReport and Tree produce a CommandType attribute; any other value leaves it
            // out.
            if (CommandType == AWPCommandType.UserReport)
                node.Attributes.Append(xmldoc.CreateAttribute("CommandType")).InnerText = AWPCommandType.UserReport.ToString();
            else if (CommandType == AWPCommandType.Tree)
                node.Attributes.Append(xmldoc.CreateAttribute("CommandType")).InnerText = AWPCommandType.Tree.ToString();

            if (!string.IsNullOrWhiteSpace(Command))
            {
                short v;
                // A numeric Command is written in normalised form, so "042" or "+42" comes out as
                // "42"; other text is written unchanged.
                if (short.TryParse(Command, out v))
                    node.Attributes.Append(xmldoc.CreateAttribute("Command")).InnerText = v.ToString();
                else
                    node.Attributes.Append(xmldoc.CreateAttribute("Command")).InnerText = Command;
            }

            CommonAttributesAppendToXmlNode(xmldoc, node);
            return node;
        }

        private void CommonAttributesAppendToXmlNode(XmlDocument xmldoc, XmlElement node)
        {
            // Writing the id instead of the text keeps the resource link, and Parse resolves the
            // caption again on reload.
            if (!string.IsNullOrWhiteSpace(CaptionId))
                node.Attributes.Append(xmldoc.CreateAttribute("CaptionId")).InnerText = CaptionId;
            else if (!string.IsNullOrWhiteSpace(Caption))
                node.Attributes.Append(xmldoc.CreateAttribute("Caption")).InnerText = Caption;
            if (!string.IsNullOrWhiteSpace(TooltipId))
            {
                // A TooltipId equal to CaptionId is left out, because Parse then falls back to the
                // same resolved caption.
                if (TooltipId.Trim() != (CaptionId ?? "").Trim())
                    node.Attributes.Append(xmldoc.CreateAttribute("TooltipId")).InnerText = TooltipId;
            }
            else if (!string.IsNullOrWhiteSpace(Tooltip))
            {
                // Caption must be non-null here, which Parse guarantees. A tooltip equal to it is
                // dropped for the same fallback reason.
                if (Tooltip.Trim() != Caption.Trim())
                    node.Attributes.Append(xmldoc.CreateAttribute("Tooltip")).InnerText = Tooltip;
            }
            if (!string.IsNullOrWhiteSpace(Icon))
                node.Attributes.Append(xmldoc.CreateAttribute("Icon")).InnerText = Icon;
        }
    }
}
