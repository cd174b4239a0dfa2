/*
 * Carries one goods line of a waybill as plain settable properties, built on DocumentGridRow.
 */
namespace QuataVik.Core.GE.eWayBills
{
    public class RSWayBillGoodsRow : DocumentGridRow
    {
        public long Id { get; set; }
        public string Code { get; set; }
        public string Name { get; set; }
        public string UnitText { get; set; }
        public decimal Quantity { get; set; }
        public decimal Price { get; set; }
        public decimal Amount { get; set; }
        public string  BarCode { get; set; }
        public decimal QuantityExt { get; set; }
        public string VATType { get; set; }
        /// <summary>
        /// Starts every string property as an empty string instead of null; the numeric properties
        /// stay at zero until a caller assigns them.
        /// </summary>
        public RSWayBillGoodsRow()
        {
            Code = "";
            Name = "";
            UnitText = "";
            BarCode = "";
            VATType = "";
        }
    }
}
