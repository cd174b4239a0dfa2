/*
 * Builds a persistable copy of a waybill fetched by id from the waybill service. The id
 * constructor opens an eWayBillsClient, loads the WayBill and passes it to InnerLoad. InnerLoad
 * copies header fields, turns numeric codes into strings and converts each Good into an
 * RSWayBillGoodsRow. For each good, GetUnitBrief queries the local QNTUNIT table through the base
 * class connection to swap the service's unit text for the stored brief name. Only a load that
 * returns a waybill marks the object as stored.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Text;
using QuataVik.Core.GE.Common;

namespace QuataVik.Core.GE.eWayBills
{
    public class RSWayBillDoc : PersistableObject
    {
        #region Properties
        public int Id { get; set; }
        public string ShippingType { get; set; }
        public DateTime? CreateDate { get; set; }
        public string StartAddress { get; set; }
        public string EndAddress { get; set; }
        public string DriverTIN { get; set; }
        public string DriverName { get; set; }
        public decimal TransportCost { get; set; }
        public string ReceptionInfo { get; set; }
        public string ReceiverInfo { get; set; }
        public DateTime? DeliveryDate { get; set; }
        public int Status { get; set; }
        public DateTime? ActivateDate { get; set; }
        public string CarNumber { get; set; }
        public string WayBillNumber { get; set; }
        public DateTime? CloseDate { get; set; }
        public DateTime? BeginDate { get; set; }
        public string TransportCostPayer { get; set; }
        public string TransportType { get; set; }
        public string TransportText { get; set; }
        public string Comment { get; set; }
        public string SellerTIN { get; set; }
        public string SellerName { get; set; }
        #endregion

       #region Tabulars
        public List<RSWayBillGoodsRow> Goods { get; set; }
        #endregion

       #region CTORs
        /// <summary>
        /// String properties start as empty strings and Goods as an empty list, so a document that
        /// found nothing still has empty values. Nullable dates stay null and numbers stay zero.
        /// </summary>
        public RSWayBillDoc(BusinessObjectsServerBase BOS) : base(BOS)
        {
            Id = 0;
            Goods = new List<RSWayBillGoodsRow>();
            ShippingType = "";
            StartAddress = "";
            EndAddress = "";
            DriverTIN = "";
            DriverName = "";
            ReceptionInfo = "";
            ReceiverInfo = "";

            CarNumber = "";

            WayBillNumber = "";

            TransportCostPayer = "";
            TransportType = "";
            TransportText = "";
            Comment = "";
            SellerTIN = "";
            SellerName = "";
        }

        /// <summary>
        /// Loads by service id. The this(BOS) call runs first, so InnerLoad appends goods to the
        /// list created there. When the service returns null, the object keeps its defaults and
        /// StoredInDb is not set here. The using block disposes the client when the load ends,
        /// including when it throws.
        /// </summary>
        public RSWayBillDoc(BusinessObjectsServerBase BOS, RSIdentityCallback IdentityCallBack, int Id) : this(BOS)
        {
            using (eWayBillsClient rsWayBillsClient = new eWayBillsClient(eWayBillsClientBufferSize.Medium, IdentityCallBack))
            {
                WayBill wayBill = rsWayBillsClient.LoadWayBillByID(Id);
                if (wayBill != null)
                {
                    InnerLoad(BOS, wayBill);
                    StoredInDb = true;
                }
            }
        }
        #endregion

        #region Abstract Members
        /// <summary>
        /// These overrides return fixed answers to the base class's abstract members: no drafts,
        /// log id 0 and not document based.
        /// </summary>
        public override bool AllowStoreAsDraft
        {
            get { return false; }
        }

        public override byte DirectoryLogID
        {
            get { return 0; }
        }

        public override bool DocBased
        {
            get { return false; }
        }
        #endregion

        #region Methods
        private void InnerLoad(BusinessObjectsServerBase BOS, WayBill wayBill)
        {
            Id = wayBill.Id;
            // Type 0 counts as no value and leaves ShippingType as "". Any other number is stored
            // as its decimal text, so 2 becomes "2".
            if (wayBill.Type != 0)
            {
                ShippingType = Convert.ToString(wayBill.Type);
            }
            CreateDate = wayBill.CreateDate;
            wayBill.BuyerTIN = wayBill.BuyerTIN;
            wayBill.CheckBuyerTIN = wayBill.CheckBuyerTIN;

            StartAddress = wayBill.StartAddress;
            EndAddress = wayBill.EndAddress;
            DriverName = wayBill.DriverName;
            TransportCost = wayBill.TransportCost;

            ReceptionInfo = wayBill.ReceptionInfo;
            DriverTIN = wayBill.DriverTIN;
            ReceiverInfo = wayBill.ReceiverInfo;

            DeliveryDate = wayBill.DeliveryDate;

            BeginDate = wayBill.BeginDate;

            Status = wayBill.Status;
            ActivateDate = wayBill.ActivateDate;
            CarNumber = wayBill.CarNumber;
            WayBillNumber = wayBill.WayBillNumber;
            CloseDate = wayBill.CloseDate;
            // A payer of 0 keeps the empty default. Any other value becomes one of two codes: a
            // value equal to GEConst.TransportCostPayer.Suplier gives "1", and anything else gives
            // "2".
            if (wayBill.TransportCostPayer != 0)
            {
                TransportCostPayer = wayBill.TransportCostPayer == (int)GEConst.TransportCostPayer.Suplier ? Convert.ToString(1) : Convert.ToString(2);
            }
            // Same rule as ShippingType: zero means unset.
            if (wayBill.TransportType != 0)
            {
                TransportType = Convert.ToString(wayBill.TransportType);
            }
            TransportText = wayBill.TransportText;

            Comment = wayBill.Comment;

            SellerTIN = wayBill.SellerTIN;
            SellerName = wayBill.SellerName;


            #region Load Tabular Goods

            // A null goods list leaves Goods empty; any rows are appended to the list created in
            // the constructor.
            if (wayBill.Goods != null)
            {
                RSWayBillGoodsRow goodsRow = null;
                foreach (Good item in wayBill.Goods)
                {
                    goodsRow = new RSWayBillGoodsRow
                    {
                        Id = item.Id,
                        Code = item.Code
                    };
                    // Falls back to the barcode when the service code is null, empty or
                    // whitespace. BarCode is still copied separately below.
                    if (string.IsNullOrWhiteSpace(goodsRow.Code))
                    {
                        goodsRow.Code = item.BarCode;
                    }
                    goodsRow.Name = item.Name;
                    // Convert.ToInt16 throws OverflowException when UnitId lies outside the short
                    // range, which aborts the whole load.
                    goodsRow.UnitText = GetUnitBrief(Convert.ToInt16(item.UnitId), item.UnitText);
                    goodsRow.Quantity = item.Quantity;
                    goodsRow.Price = item.Price;
                    goodsRow.Amount = item.Amount;
                    goodsRow.BarCode = item.BarCode;
                    goodsRow.QuantityExt = item.QuantityExt;

                    // Maps the service VAT code to a caption: 0 gives CostWithInVAT, 1 gives
                    // CostZeroVAT, and every other value gives CostWithoutVAT.
                    if (item.VATType == 0)
                    {
                        goodsRow.VATType = QuataVik.Core.Resources.CostWithInVAT;
                    }
                    else
                        if (item.VATType == 1)
                    {
                        goodsRow.VATType = QuataVik.Core.Resources.CostZeroVAT;
                    }
                    else
                    {
                        goodsRow.VATType = QuataVik.Core.Resources.CostWithoutVAT;
                    }
                    Goods.Add(goodsRow);
                }
                
            }

            #endregion
        }
        /// <summary>
        /// Returns fBRIEF from the first QNTUNIT row whose fUNITID equals unitId, passing the id as
        /// a SmallInt parameter. It returns the service text unchanged when no row matches, or when
        /// unitId equals GEConst.gOtherUnitID, in which case no query runs. Because the method is
        /// virtual, a subclass can replace the lookup.
        /// </summary>
        public virtual string GetUnitBrief(Int16 unitId, string unitText)
        {
            if (unitId != GEConst.gOtherUnitID){
                using (var sql_brief = new SqlCommand())
                {
                    sql_brief.Connection = BOSBase.Connection();
                    sql_brief.CommandText = " SELECT fBRIEF " +
                                            " FROM QNTUNIT " +
                                            " WHERE fUNITID = @UnitID ";
                    sql_brief.Parameters.Add("@UnitID", System.Data.SqlDbType.SmallInt).Value = unitId;
                    using (var brief_r = sql_brief.ExecuteReader())
                    {
                        if (brief_r.Read())
                        {
                            return brief_r.GetString(brief_r.GetOrdinal("fBRIEF"));
                        }
                    }
                }
            }
            return unitText;
        }
        #endregion
    }
}
