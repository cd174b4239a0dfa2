/*
 * Defines the data contracts exchanged with the waybill service. These cover the WayBill with its
 * goods, sub-waybills and wood documents, the list request filters, the list rows and the save
 * result. WayBill converts itself into a WayBillsResponseRow, or into a BuyerWayBillsResponseRow
 * that also carries seller name and TIN. During conversion it fills string copies of the ids and
 * turns nullable dates into plain ones. Request objects turn their integer filter lists into
 * comma-separated text, response rows match update keys by Id, and WayBillSaveResult throws when
 * its status is nonzero.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Runtime.Serialization;
using System.ServiceModel;

namespace QuataVik.Core.GE.eWayBills
{
    #region Data Transfer Objects

    /// <summary>
    /// Full waybill as carried by the service. The lists SubWayBills, Goods and WoodDocs are not
    /// created by the constructor and stay null unless assigned or received.
    /// </summary>
    [DataContract]
    public class WayBill
    {
        [DataMember]
        public int Id { get; set; }
        [DataMember]
        public int Type { get; set; }
        [DataMember]
        public DateTime? CreateDate { get; set; }
        [DataMember]
        public string BuyerTIN { get; set; }

        [DataMember]
        public bool CheckBuyerTIN { get; set; }

        [DataMember]
        public string BuyerName { get; set; }

        [DataMember]
        public string StartAddress { get; set; }
        [DataMember]
        public string EndAddress { get; set; }
        [DataMember]
        public string DriverTIN { get; set; }

        [DataMember]
        public bool CheckDriverTIN { get; set; }

        [DataMember]
        public string DriverName { get; set; }

        [DataMember]
        public decimal TransportCost { get; set; }
        [DataMember]
        public string ReceptionInfo { get; set; }
        [DataMember]
        public string ReceiverInfo { get; set; }
        [DataMember]
        public DateTime? DeliveryDate { get; set; }

        [DataMember]
        public int Status { get; set; }

        [DataMember]
        public DateTime? ActivateDate { get; set; }

        [DataMember]
        public int SellerUnId { get; set; }

        [DataMember]
        public int ParentInvoiceId { get; set; }

        [DataMember]
        public decimal FullAmount { get; set; }

        [DataMember]
        public string FullAmountTxt { get; set; }

        [DataMember]
        public string CarNumber { get; set; }

        [DataMember]
        public string WayBillNumber { get; set; }

        [DataMember]
        public DateTime? CloseDate { get; set; }

        [DataMember]
        public int UserId { get; set; }

        [DataMember]
        public DateTime? BeginDate { get; set; }

        [DataMember]
        public int TransportCostPayer { get; set; }

        [DataMember]
        public int TransportType { get; set; }

        [DataMember]
        public string TransportText { get; set; }

        [DataMember]
        public string Comment { get; set; }

        [DataMember]
        public int InvoiceId { get; set; }

        [DataMember]
        public bool IsConfirmed { get; set; }   

        [DataMember]
        public DateTime? ConfirmationDate { get; set; }

        [DataMember]
        public string SellerTIN { get; set; }
        [DataMember]
        public string SellerName { get; set; }
        [DataMember]
        public int Category { get; set; }
        [DataMember]
        public int OriginType { get; set; }
        [DataMember]
        public string OriginText { get; set; }
        [DataMember]
        public int Buyer_s_User_Id { get; set; }
        [DataMember]
        public decimal TotalQTY { get; set; }
        [DataMember]
        public string TransporterTIN { get; set; }
        [DataMember]
        public string WoodLabels { get; set; }

        [DataMember]
        public int CustStatus { get; set; }

        [DataMember]
        public string CustName { get; set; }

        [DataMember]
        public List<SubWayBill> SubWayBills { get; set; }
        [DataMember]
        public List<Good> Goods { get; set; }
        [DataMember]
        public List<WoodDoc> WoodDocs { get; set; }

        /// <summary>
        /// Only construction in code gets these empty-string defaults. DataContractSerializer does
        /// not run constructors, so a deserialized WayBill has null for any string the message
        /// omits.
        /// </summary>
        public WayBill ()
        {
            BuyerTIN = "";
            BuyerName = "";
            StartAddress = "";
            EndAddress = "";
            DriverTIN = "";
            DriverName = "";
            ReceptionInfo = "";
            ReceiverInfo = "";
            ParentInvoiceId = 0;
            FullAmountTxt = "";
            CarNumber = "";
            WayBillNumber = "";
            TransportText = "";
            Comment = "";

            SellerTIN = "";
            SellerName = "";

            OriginText = "";

            TransporterTIN = "";
            WoodLabels = "";

            CustName = "";
        }

        /// <summary>
        /// Copies list fields into a new WayBillsResponseRow. A zero id leaves its string twin
        /// empty: Id 0 keeps WayBillID "", while Id 57 gives "57". UserIDStr is set
        /// unconditionally, so UserId 0 becomes "0". TypeCaption, StatusCaption, BuyerSt,
        /// IsCorrected and IsImportedToOurSystemFromRS are not touched and keep their defaults.
        /// </summary>
        internal WayBillsResponseRow ConvertToResponseRow()
        {
            WayBillsResponseRow row = new WayBillsResponseRow();
            row.Id = Id;
            if (row.Id != 0)
            {
                row.WayBillID = row.Id.ToString();
            }
            row.Type = Type;
            // The row's CreateDate is a non-nullable DateTime, so a null source leaves
            // DateTime.MinValue. The same holds for ActivateDate and BeginDate below, whereas
            // DeliveryDate and CloseDate are nullable and copied as they are.
            if (CreateDate.HasValue)
            {
                row.CreateDate = Convert.ToDateTime(CreateDate);
            }
            row.BuyerName = BuyerName;
            row.BuyerTIN = BuyerTIN;
            row.StartAddress = StartAddress;
            row.EndAddress = EndAddress;
            row.DriverTIN = DriverTIN;
            row.DriverName = DriverName;
            row.TransportCost = TransportCost;
            row.ReceptionInfo = ReceptionInfo;
            row.ReceiverInfo = ReceiverInfo;
            row.DeliveryDate = DeliveryDate;
            row.Status = Status;
            if (ActivateDate.HasValue)
            {
                row.ActivateDate = Convert.ToDateTime(ActivateDate);
            }
            row.ParentInvoiceId = ParentInvoiceId;
            if (row.ParentInvoiceId != 0)
            {
                row.ParentInvoiceIDStr = row.ParentInvoiceId.ToString();
            }
            row.InvoiceId = InvoiceId;
            if (row.InvoiceId != 0)
            {
                row.InvoiceIDStr = row.InvoiceId.ToString();
            }
            row.FullAmount = FullAmount;
            row.CarNumber = CarNumber;
            row.WayBillNumber = WayBillNumber;
            row.CloseDate = CloseDate;
            row.UserId = UserId;
            row.UserIDStr = row.UserId.ToString();
            if (BeginDate.HasValue)
            {
                row.BeginDate = Convert.ToDateTime(BeginDate);
            }
            row.Comment = Comment;
            row.IsConfirmed = IsConfirmed;
            return row;
        }

        /// <summary>
        /// Same mapping as ConvertToResponseRow plus SellerName and SellerTIN; SellerSt is left as
        /// "". The two methods share no code, so a field added to one is not copied by the other.
        /// </summary>
        internal BuyerWayBillsResponseRow ConvertToBuyerResponseRow()
        {
            BuyerWayBillsResponseRow row = new BuyerWayBillsResponseRow();
            row.Id = Id;
            if (row.Id != 0)
            {
                row.WayBillID = row.Id.ToString();
            }
            row.Type = Type;
            if (CreateDate.HasValue)
            {
                row.CreateDate = Convert.ToDateTime(CreateDate);
            }
            row.BuyerName = BuyerName;
            row.BuyerTIN = BuyerTIN;

            row.SellerName = SellerName;
            row.SellerTIN = SellerTIN;

            row.StartAddress = StartAddress;
            row.EndAddress = EndAddress;
            row.DriverTIN = DriverTIN;
            row.DriverName = DriverName;
            row.TransportCost = TransportCost;
            row.ReceptionInfo = ReceptionInfo;
            row.ReceiverInfo = ReceiverInfo;
            row.DeliveryDate = DeliveryDate;
            row.Status = Status;
            if (ActivateDate.HasValue)
            {
                row.ActivateDate = Convert.ToDateTime(ActivateDate);
            }
            row.ParentInvoiceId = ParentInvoiceId;
            if (row.ParentInvoiceId != 0)
            {
                row.ParentInvoiceIDStr = row.ParentInvoiceId.ToString();
            }
            row.InvoiceId = InvoiceId;
            if (row.InvoiceId != 0)
            {
                row.InvoiceIDStr = row.InvoiceId.ToString();
            }
            row.FullAmount = FullAmount;
            row.CarNumber = CarNumber;
            row.WayBillNumber = WayBillNumber;
            row.CloseDate = CloseDate;
            row.UserId = UserId;
            row.UserIDStr = row.UserId.ToString();
            if (BeginDate.HasValue)
            {
                row.BeginDate = Convert.ToDateTime(BeginDate);
            }
            row.Comment = Comment;
            row.IsConfirmed = IsConfirmed;
            return row;
        }

    }

    /// <summary>
    /// Summary of a sub-waybill: id, number, buyer, totals and status. Its string fields start
    /// empty.
    /// </summary>
    [DataContract]
    public class SubWayBill
    {
        [DataMember]
        public int Id { get; set; }
        [DataMember]
        public string WayBillNumber { get; set; }
        [DataMember]
        public string BuyerTIN { get; set; }
        [DataMember]
        public string BuyerName { get; set; }
        [DataMember]
        public decimal FullAmount { get; set; }
        [DataMember]
        public int Status { get; set; }
        [DataMember]
        public decimal TotalQTY { get; set; }

        public SubWayBill()
        {
            WayBillNumber = "";
            BuyerTIN = "";
            BuyerName = "";
        }
    }

    /// <summary>
    /// One goods line. The constructor sets VATType to 1, so a Good built in code without a VAT
    /// code is shown by RSWayBillDoc as zero VAT. ExciseId starts at 0 here, while Barcode starts
    /// it at -1.
    /// </summary>
    [DataContract]
    public class Good
    {
        [DataMember]
        public long Id { get; set; }
        [DataMember]
        public string Code { get; set; }
        [DataMember]
        public string Name { get; set; }
        [DataMember]
        public int UnitId { get; set; }
        [DataMember]
        public string UnitText { get; set; }
        [DataMember]
        public decimal Quantity { get; set; }
        [DataMember]
        public decimal Price { get; set; }
        [DataMember]
        public decimal Amount { get; set; }
        [DataMember]
        public string BarCode { get; set; }
        [DataMember]
        public decimal QuantityExt { get; set; }
        [DataMember]
        public int ExciseId { get; set; }
        [DataMember]
        public int VATType { get; set; }
        [DataMember]
        public int Status { get; set; }
        [DataMember]
        public decimal QuantityF { get; set; }
        public Good()
        {
            Code = "";
            Name = "";
            UnitText = "";
            BarCode = "";
            ExciseId = 0;
            VATType = 1;
        }

        /// <summary>
        /// Carries only Id, Name, UnitText (as Unit), Quantity, Amount and ExciseId into an
        /// eInvoicing.Good. Code, Price, BarCode, VATType, Status and the other quantities are
        /// dropped.
        /// </summary>
        public eInvoicing.Good ConvertToInvoicingGood()
        {
            return new eInvoicing.Good
            {
                Id = Id,
                Name = Name,
                Unit = UnitText,
                Quantity = Quantity,
                Amount = Amount,
                ExciseId = ExciseId
            };
        }

    }

    /// <summary>
    /// Wood document reference. DocDate is non-nullable, so an unset date is DateTime.MinValue.
    /// </summary>
    [DataContract]
    public class WoodDoc
    {
        [DataMember]
        public int Id { get; set; }
        [DataMember]
        public string DocN { get; set; }
        [DataMember]
        public DateTime DocDate { get; set; }
        [DataMember]
        public string DocDesc { get; set; }
        [DataMember]
        public int Status { get; set; }

        public WoodDoc()
        {
            DocN = "";
            DocDesc = "";
        }
    }


    /// <summary>
    /// Shared filter set for waybill list requests. Date filters come as nullable Start/End pairs.
    /// The three list filters are null until assigned, and the ToString helpers turn them into
    /// comma-separated text.
    /// </summary>
    [DataContract]
    public class WayBillsRequestBase
    {
        [DataMember]
        public List<int> Types { get; set; }
        [DataMember]
        public List<int> Statuses { get; set; }
        [DataMember]
        public string CarNumber { get; set; }
        [DataMember]
        public DateTime? BeginDateStart { get; set; }
        [DataMember]
        public DateTime? BeginDateEnd { get; set; }
        [DataMember]
        public DateTime? CreateDateStart { get; set; }
        [DataMember]
        public DateTime? CreateDateEnd { get; set; }
        [DataMember]
        public string DriverTIN { get; set; }
        [DataMember]
        public DateTime? DeliveryDateStart { get; set; }
        [DataMember]
        public DateTime? DeliveryDateEnd { get; set; }
        [DataMember]
        public decimal? FullAmount { get; set; }
        [DataMember]
        public string WayBillNumber { get; set; }
        [DataMember]
        public DateTime? CloseDateStart { get; set; }
        [DataMember]
        public DateTime? CloseDateEnd { get; set; }
        [DataMember]
        public List<int> UserIds { get; set; }
        [DataMember]
        public string Comment { get; set; }

        /// <summary>
        /// Only the four text filters are initialised; the lists, dates and FullAmount stay null.
        /// </summary>
        public WayBillsRequestBase()
        {
            CarNumber = string.Empty;
            DriverTIN = string.Empty;
            WayBillNumber = string.Empty;
            Comment = string.Empty;
        }

        public string TypesToString()
        {
            return ListToString(Types);
        }

        public string StatusesToString()
        {
            return ListToString(Statuses);
        }

        public string UserIdsToString()
        {
            return ListToString(UserIds);
        }

        /// <summary>
        /// Joins the values with commas and no spaces, and returns "" for a null or empty list.
        /// Example: [3, 15, 7] builds "3", then "3,15", then "3,15,7"; [4] gives "4".
        /// </summary>
        public static string ListToString(List<int> list)
        {
            if (list == null || list.Count == 0)
            {
                return string.Empty;
            }
            string value = list[0].ToString();
            for (int i = 1; i < list.Count; i++)
            {
                value += "," + list[i].ToString();
            }
            return value;
        }
    }

    /// <summary>
    /// Adds a BuyerTIN filter to the shared filters.
    /// </summary>
    [DataContract]
    public class WayBillsRequest : WayBillsRequestBase
    {
        [DataMember]
        public string BuyerTIN { get; set; }

        public WayBillsRequest()
        {
            BuyerTIN = "";
        }
    }

    /// <summary>
    /// Counterpart of WayBillsRequest that filters by SellerTIN instead.
    /// </summary>
    [DataContract]
    public class BuyerWayBillsRequest : WayBillsRequestBase
    {
        [DataMember]
        public string SellerTIN { get; set; }

        public BuyerWayBillsRequest()
        {
            SellerTIN = "";
        }
    }

    /// <summary>
    /// Common list row. CreateDate, ActivateDate and BeginDate are non-nullable, while DeliveryDate
    /// and CloseDate are nullable. The WayBill conversion methods give each numeric id a string
    /// twin: WayBillID, ParentInvoiceIDStr, InvoiceIDStr and UserIDStr.
    /// </summary>
    [DataContract]
    public class WayBillsResponseRowBase : IMatchedUpdateKey
    {
        [DataMember]
        public bool IsImportedToOurSystemFromRS { get; set; }

        [DataMember]
        public int Id { get; set; }
        [DataMember]
        public string WayBillID { get; set; }
        [DataMember]
        public string BuyerName { get; set; }
        [DataMember]
        public string BuyerTIN { get; set; }
        [DataMember]
        public int Type { get; set; }
        [DataMember]
        public string TypeCaption { get; set; }
        [DataMember]
        public DateTime CreateDate { get; set; }
        [DataMember]
        public string StartAddress { get; set; }
        [DataMember]
        public string EndAddress { get; set; }
        [DataMember]
        public string DriverTIN { get; set; }
        [DataMember]
        public string DriverName { get; set; }
        [DataMember]
        public decimal TransportCost { get; set; }
        [DataMember]
        public string ReceptionInfo { get; set; }
        [DataMember]
        public string ReceiverInfo { get; set; }
        [DataMember]
        public DateTime? DeliveryDate { get; set; }

        [DataMember]
        public int Status { get; set; }
        [DataMember]
        public string StatusCaption { get; set; }
        [DataMember]
        public DateTime ActivateDate { get; set; }

        [DataMember]
        public int ParentInvoiceId { get; set; }

        [DataMember]
        public string ParentInvoiceIDStr { get; set; }

        [DataMember]
        public int InvoiceId { get; set; }

        [DataMember]
        public string InvoiceIDStr { get; set; }

        [DataMember]
        public decimal FullAmount { get; set; }

        [DataMember]
        public string CarNumber { get; set; }

        [DataMember]
        public string WayBillNumber { get; set; }

        [DataMember]
        public DateTime? CloseDate { get; set; }

        [DataMember]
        public int UserId { get; set; }

        [DataMember]
        public string UserIDStr { get; set; }

        [DataMember]
        public DateTime BeginDate { get; set; }

        [DataMember]
        public string Comment { get; set; }

        [DataMember]
        public bool IsConfirmed { get; set; }

        [DataMember]
        public bool IsCorrected { get; set; }

        public WayBillsResponseRowBase()
        {
            WayBillID = "";
            BuyerName = "";
            BuyerTIN = "";
            TypeCaption = "";
            StartAddress = "";
            EndAddress = "";
            DriverTIN = "";
            DriverName = "";
            ReceptionInfo = "";
            ReceiverInfo = "";
            StatusCaption = "";
            ParentInvoiceIDStr = "";
            InvoiceIDStr = "";
            CarNumber = "";
            WayBillNumber = "";
            UserIDStr = "";
            Comment = "";
        }

        #region IMatchedUpdateKey Members
        /// <summary>
        /// Matches when the key unboxes to an int equal to Id. The key must be a boxed int: a boxed
        /// long or a string throws InvalidCastException, and null throws NullReferenceException.
        /// </summary>
        public bool Matched(object key)
        {
            return (int)key == Id;
        }
        #endregion

    }

    /// <summary>
    /// Adds BuyerSt to the base fields. WayBill.ConvertToResponseRow fills this row but leaves
    /// BuyerSt as "".
    /// </summary>
    [DataContract]
    public class WayBillsResponseRow : WayBillsResponseRowBase
    {
        [DataMember]
        public string BuyerSt { get; set; }

        public WayBillsResponseRow()
        {
            BuyerSt = "";
        }
    }

    /// <summary>
    /// Adds seller name, TIN and SellerSt. WayBill.ConvertToBuyerResponseRow fills this row but
    /// leaves SellerSt as "".
    /// </summary>
    [DataContract]
    public class BuyerWayBillsResponseRow : WayBillsResponseRowBase
    {
        [DataMember]
        public string SellerName { get; set; }
        [DataMember]
        public string SellerTIN { get; set; }
        [DataMember]
        public string SellerSt { get; set; }

        public BuyerWayBillsResponseRow()
        {
            SellerName = "";
            SellerTIN = "";
            SellerSt = "";
        }
    }

    /// <summary>
    /// Outcome of a save: status, message, assigned Id and number, and per-good errors in Goods,
    /// which the constructor leaves null.
    /// </summary>
    [DataContract]
    public class WayBillSaveResult
    {
        [DataMember]
        public int Status { get; set; }
        [DataMember]
        public string ErrorMessage { get; set; }
        [DataMember]
        public int Id { get; set; }
        [DataMember]
        public string WayBillNumber { get; set; }
        [DataMember]
        public List<GoodWithError> Goods { get; set; }

        public WayBillSaveResult()
        {
            ErrorMessage = "";
            WayBillNumber = "";
        }

        /// <summary>
        /// Status 0 returns quietly. Any other value, positive or negative, throws ASException
        /// carrying ErrorMessage, which is "" unless set; for example, Status 3 throws.
        /// </summary>
        public void ThrowException()
        {
            if (Status != 0)
            {
                throw new ASException(ErrorMessage);
            }
        }
    }

    /// <summary>
    /// A Good with an integer Error code, as listed in a save result.
    /// </summary>
    [DataContract]
    public class GoodWithError : Good
    {
        [DataMember]
        public int Error { get; set; }
    }
    #endregion
}
