// Stand-in for the Armenian fiscal cash register: the JSON bodies it reads and writes, named as the
// ECR client of QuataVik.ECRConnector sends and expects them.
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ECRSimulator
{
    /// <summary>Every request member the register reads; members an operation lacks stay at their defaults.</summary>
    [DataContract]
    public class Request
    {
        [DataMember(Name = "password")] public string Password { get; set; }
        [DataMember(Name = "cashier")] public int Cashier { get; set; }
        [DataMember(Name = "pin")] public string Pin { get; set; }
        [DataMember(Name = "seq")] public int Seq { get; set; }
        [DataMember(Name = "paidAmount")] public double PaidAmount { get; set; }
        [DataMember(Name = "paidAmountCard")] public double PaidAmountCard { get; set; }
        [DataMember(Name = "prePaymentAmount")] public double PrePaymentAmount { get; set; }
        [DataMember(Name = "partialAmount")] public double PartialAmount { get; set; }
        [DataMember(Name = "mode")] public int Mode { get; set; }
        [DataMember(Name = "items")] public List<ReceiptItem> Items { get; set; }
        [DataMember(Name = "crn")] public string Crn { get; set; }
        [DataMember(Name = "returnTicketId")] public int ReturnTicketId { get; set; }
        [DataMember(Name = "returnItemList")] public List<ReturnLine> ReturnItemList { get; set; }
        [DataMember(Name = "cashAmountForReturn")] public decimal CashAmountForReturn { get; set; }
        [DataMember(Name = "cardAmountForReturn")] public decimal CardAmountForReturn { get; set; }
        [DataMember(Name = "headers")] public List<HeaderFooter> Headers { get; set; }
        [DataMember(Name = "footers")] public List<HeaderFooter> Footers { get; set; }
        [DataMember(Name = "headerLogo")] public string HeaderLogo { get; set; }
        [DataMember(Name = "reportType")] public int ReportType { get; set; }
        [DataMember(Name = "deptId")] public int DeptId { get; set; }
        [DataMember(Name = "cashierId")] public int CashierId { get; set; }
        [DataMember(Name = "transactionTypeId")] public int TransactionTypeId { get; set; }
        [DataMember(Name = "startDate")] public long StartDate { get; set; }
        [DataMember(Name = "endDate")] public long EndDate { get; set; }
        [DataMember(Name = "receiptId")] public string ReceiptId { get; set; }
        [DataMember(Name = "amount")] public double Amount { get; set; }
        [DataMember(Name = "isCashIn")] public bool IsCashIn { get; set; }
        [DataMember(Name = "description")] public string Description { get; set; }
    }

    [DataContract]
    public class ReceiptItem
    {
        [DataMember(Name = "dep")] public int Dep { get; set; }
        [DataMember(Name = "qty")] public decimal Qty { get; set; }
        [DataMember(Name = "price")] public decimal Price { get; set; }
        [DataMember(Name = "productCode")] public string ProductCode { get; set; }
        [DataMember(Name = "productName")] public string ProductName { get; set; }
        [DataMember(Name = "adgCode")] public string AdgCode { get; set; }
        [DataMember(Name = "unit")] public string Unit { get; set; }
        /// <summary>discountType: 1 percent, 2 off the price, 4 off the line total; additionalDiscountType: 8 percent, 16 off the price.</summary>
        [DataMember(Name = "discount")] public decimal Discount { get; set; }
        [DataMember(Name = "discountType")] public int DiscountType { get; set; }
        [DataMember(Name = "additionalDiscount")] public decimal AdditionalDiscount { get; set; }
        [DataMember(Name = "additionalDiscountType")] public int AdditionalDiscountType { get; set; }
    }

    [DataContract]
    public class HeaderFooter
    {
        [DataMember(Name = "align")] public int Align { get; set; }
        [DataMember(Name = "bold")] public int Bold { get; set; }
        [DataMember(Name = "fsize")] public int FontSize { get; set; }
        [DataMember(Name = "text")] public string Text { get; set; }
    }

    /// <summary>rpid is the position of the line in the sold receipt, from 0.</summary>
    [DataContract]
    public class ReturnLine
    {
        [DataMember(Name = "rpid")] public long Rpid { get; set; }
        [DataMember(Name = "quantity")] public decimal Quantity { get; set; }
    }

    [DataContract]
    public class Cashier
    {
        [DataMember(Name = "id", Order = 1)] public int Id { get; set; }
        [DataMember(Name = "name", Order = 2)] public string Name { get; set; }
        [DataMember(Name = "deps", Order = 3)] public int[] Deps { get; set; }
        public string Pin { get; set; }
    }

    [DataContract]
    public class Department
    {
        [DataMember(Name = "id", Order = 1)] public int Id { get; set; }
        [DataMember(Name = "name", Order = 2)] public string Name { get; set; }
        [DataMember(Name = "type", Order = 3)] public int Type { get; set; }
    }

    [DataContract]
    public class OperatorsReply
    {
        [DataMember(Name = "c", Order = 1)] public List<Cashier> Cashiers { get; set; }
        [DataMember(Name = "d", Order = 2)] public List<Department> Departments { get; set; }
    }

    [DataContract]
    public class LoginReply
    {
        [DataMember(Name = "key")] public string Key { get; set; }
    }

    [DataContract]
    public class ReceiptReply
    {
        [DataMember(Name = "rseq", Order = 1)] public int Rseq { get; set; }
        [DataMember(Name = "crn", Order = 2)] public string Crn { get; set; }
        [DataMember(Name = "time", Order = 6)] public double Time { get; set; }
        [DataMember(Name = "fiscal", Order = 7)] public string Fiscal { get; set; }
        [DataMember(Name = "total", Order = 10)] public double Total { get; set; }
        [DataMember(Name = "change", Order = 11)] public double Change { get; set; }
    }

    /// <summary>A receipt as the register gives it back: every member a string; totals are its lines.</summary>
    [DataContract]
    public class GetReceiptReply
    {
        [DataMember(Name = "cid", Order = 1)] public string Cid { get; set; }
        [DataMember(Name = "time", Order = 2)] public string Time { get; set; }
        [DataMember(Name = "ta", Order = 3)] public string Ta { get; set; }
        [DataMember(Name = "cash", Order = 4)] public string Cash { get; set; }
        [DataMember(Name = "card", Order = 5)] public string Card { get; set; }
        [DataMember(Name = "ppa", Order = 6)] public string Ppa { get; set; }
        [DataMember(Name = "type", Order = 9)] public string Type { get; set; }
        [DataMember(Name = "ref", Order = 10)] public string Ref { get; set; }
        [DataMember(Name = "refcrn", Order = 11)] public string RefCrn { get; set; }
        [DataMember(Name = "saleType", Order = 12)] public string SaleType { get; set; }
        [DataMember(Name = "totals", Order = 14)] public List<SubTotal> Totals { get; set; }
    }

    [DataContract]
    public class SubTotal
    {
        [DataMember(Name = "did", Order = 1)] public string Did { get; set; }
        [DataMember(Name = "t", Order = 4)] public string T { get; set; }
        [DataMember(Name = "gc", Order = 7)] public string Gc { get; set; }
        [DataMember(Name = "gn", Order = 8)] public string Gn { get; set; }
        [DataMember(Name = "qty", Order = 9)] public string Qty { get; set; }
        [DataMember(Name = "p", Order = 10)] public string P { get; set; }
        [DataMember(Name = "adg", Order = 11)] public string Adg { get; set; }
        [DataMember(Name = "mu", Order = 12)] public string Mu { get; set; }
        [DataMember(Name = "rpid", Order = 16)] public string Rpid { get; set; }
    }
}
