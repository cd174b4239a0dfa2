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
        [DataMember(Name = "items")] public List<ReceiptItem> Items { get; set; }
        [DataMember(Name = "returnTicketId")] public int ReturnTicketId { get; set; }
        [DataMember(Name = "returnItemList")] public List<ReturnLine> ReturnItemList { get; set; }
    }

    [DataContract]
    public class ReceiptItem
    {
        [DataMember(Name = "dep")] public int Dep { get; set; }
        [DataMember(Name = "qty")] public decimal Qty { get; set; }
        [DataMember(Name = "price")] public decimal Price { get; set; }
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
}
