// Stand-in for AclasConnector.Utilities (AclasConnector, Aclas fiscal printer library): one sale line of a receipt.
namespace AclasConnector.Utilities
{
    public class Item
    {
        /// <summary>The department (tax group) the line is sold in.</summary>
        public string Department { get; set; } = "";
        public string productName { get; set; } = "";
        public decimal Qty { get; set; }
        public decimal Price { get; set; }
        /// <summary>A surcharge in percent of the line; a negative value is a discount.</summary>
        public decimal Percent { get; set; }
    }
}
