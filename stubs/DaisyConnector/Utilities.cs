// Stand-in for DaisyConnector.Utilities (DaisyConnector, Daisy fiscal printer library): one sale line of a receipt.
namespace DaisyConnector.Utilities
{
    public class Item
    {
        /// <summary>The tax group letter of the line ("A", "B"...).</summary>
        public string TaxGrp { get; set; } = "";
        public string productCode { get; set; } = "";
        public string productName { get; set; } = "";
        public decimal Qty { get; set; }
        public decimal Price { get; set; }
        /// <summary>A surcharge in percent of the line; a negative value is a discount.</summary>
        public decimal Percent { get; set; }
    }
}
