/*
 * Exchange record for one node of a tree: a tree key, code, name, optional parent code, a closed
 * flag and free extension XML. It is serialized under the shared data contract namespace, and its
 * members are written in the listed order. Import validates the record and then stores it as a
 * core tree node flagged as imported.
 */
using System;
using System.Xml;
using System.Runtime.Serialization;
using System.Runtime.InteropServices;
using System.Linq;

namespace QuataVik.Core.Exchange
{
    /// <summary>
    /// The fixed Guid keeps the COM class identity stable, and AutoDual exposes a dual interface
    /// generated from the class's public members.
    /// </summary>
    [ComVisible(true)]
    [Guid("86904CD8-1944-4B67-9B3C-A52F824A2A05"), ClassInterface(ClassInterfaceType.AutoDual)]
    [DataContractAttribute(Namespace = "http://www.quatavik.am/Accountant/6.0")]
    public class TreeNode : ExchangeBase
    {
        /// <summary>
        /// Անբաժանման բանալին
        /// </summary>
        [DataMember(IsRequired = true, Order = 0)]
        [StringValidatorAttribute(8, true, TrimMode.All)]
        public string TreeID { get; set; }

        [DataMember(IsRequired = true, Order = 1)]
        [StringValidatorAttribute(20, true, TrimMode.All)]
        public string Code { get; set; }

        /// <summary>
        /// Խմբի անվանումը
        /// </summary>
        [DataMember(IsRequired = true, Order = 2)]
        [StringValidatorAttribute(150, true, TrimMode.All)]
        public string Name { get; set; }

        /// <summary>
        /// Ծնողի կոդը:
        /// </summary>
        [DataMember(IsRequired = false, Order = 3)]
        [StringValidatorAttribute(20, false, TrimMode.All)]
        public string Parent { get; set; }
              
        [DataMember(IsRequired = false, Order = 4)]
        public bool IsClosed { get; set; }

        [DataMember(IsRequired = false, Order = 5)]
        public System.Xml.XmlNode[] Extension { get; set; }

        public TreeNode()
            : base()
        {
        }

        /// <summary>
        /// Validation runs first with required checks on, so a blank TreeID, Code or Name raises
        /// ASException before anything is looked up. The values are then copied to a core TreeNode
        /// built on the tree BOS returns for TreeID. Extension XML is passed on only when that node
        /// supports extensions, and it is stored with IsImported set.
        /// </summary>
        public override void Import(BusinessObjectsServerBase BOS, ImportMode mode)
        {
            DoAttributeValidations();
            QuataVik.Core.TreeNode TN = new QuataVik.Core.TreeNode(BOS.GetTree(TreeID));
            TN.Code = Code;
            TN.Caption = Name;
            TN.Parent = Parent;
            TN.IsClosed = IsClosed;
            if (TN.HasExtension)
            {
                TN.Extension.FromExchange(Extension, false);
            }
            TN.Store(new StoreRequest() { IsImported = true });
        }
    }
}
