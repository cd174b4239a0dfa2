/*
 * Reads a b2b purchase order from the service for display. The default constructor gives a fresh
 * Guid, the current creation time and empty parties. The Guid constructor fetches the order and
 * its state, names the state according to whether this actor sent the order, and then copies the
 * fields and lines through InnerLoad. b2bLine rows require a name when validated.
 */
using QuataVik.b2b;
using DevExpress.XtraEditors.DXErrorProvider;
using System;
using System.Collections.Generic;

namespace QuataVik.Core
{
  public class b2bPurchaseOrder : PersistableObject
  {
    public String Number { get; set; }
    public String Comment { get; set; }
    public Guid IdAsGuid { get; set; }
    public DateTime CreationDate { get; set; }
    public DateTime DeliveryDate { get; set; }
    public DateTime ModifiedDate { get; set; }
    public b2bActorInfo Supplier { get; set; }
    public b2bActorInfo Buyer { get; set; }
    public b2bDeliveryInfo Delivery { get; set; }
    public decimal TotalAmount { get; set; }
    public PurchaseOrderState State { get; set; }
    public String StateName { get; set; }
    public List<b2bLine> Lines { get; set; }

    public b2bPurchaseOrder(BusinessObjectsServerBase BOS):
      base(BOS)
    {
      IdAsGuid = System.Guid.NewGuid();
      Number = "";
      Comment = "";
      CreationDate = DateTime.Now;
      // A fixed placeholder delivery date until an order is loaded over it.
      DeliveryDate = new DateTime(1900, 1, 1);
      Supplier = new b2bActorInfo();
      Buyer = new b2bActorInfo();
      Delivery = new b2bDeliveryInfo();
      Lines = new List<b2bLine>();
    }

    public b2bPurchaseOrder(BusinessObjectsServerBase BOS, Guid IdAsGuid) :
      this(BOS)
    {
      PurchaseOrder PO = null;

      // Read before the client opens. Compared with the order's sender, it picks the sender or
      // receiver wording of the state name.
      Int32 actorId = BOS.CoreParams().B2BActorId;
      using (QuataVik.b2b.b2bClient b2b = BOS.CreateB2BClient())
      {
        b2b.AuthenticationProvider = BOS;
        PO = b2b.GetPurchaseOrder(IdAsGuid);
        if (PO == null)
        {
          throw new ASException(String.Format(Resources.ElemWithGUIDNotExists, IdAsGuid.ToString(), Resources.PurchaseOrder));
        }
        // The state comes from a separate call, not from the fetched order.
        State = b2b.GetPurchaseOrderState(IdAsGuid);
        // The state is passed as Int16, with a flag that is true when this actor sent the order.
        StateName = QuataVik.Core.b2bClient.b2bDocumentsDataProviderBase.GetDocStateName((Int16)State, PO.SenderId() == actorId);
      }

      InnerLoad(BOS, PO);
      StoredInDb = true;
    }

    public override bool AllowStoreAsDraft
    {
      get
      {
        return false;
      }
    }
    public override byte DirectoryLogID
    {
      get
      {
        return 0;
      }
    }
    public override bool DocBased
    {
      get
      {
        return false;
      }
    }

    private void InnerLoad(BusinessObjectsServerBase BOS, PurchaseOrder PO)
    {
      Number = PO.Number;
      Comment = PO.Comment();
      IdAsGuid = PO.IdAsGuid;
      CreationDate = PO.CreationDate;
      DeliveryDate = PO.DeliveryDate;
      ModifiedDate = PO.ModifiedDate;
      // Supplier and Buyer must be non-null on the fetched order. Delivery always gets a non-null
      // Mediator.
      Supplier = new b2bActorInfo(PO.Supplier);
      Buyer = new b2bActorInfo(PO.Buyer);
      Delivery = new b2bDeliveryInfo(PO.Delivery);
      TotalAmount = PO.TotalAmount;
      // Lines are appended to the list the chained constructor created empty. Line Id is not set.
      if (PO.Lines != null)
      {
        b2bLine lineRow = null;
        foreach (POLine line in PO.Lines)
        {
          lineRow = new b2bLine()
          {
            Code = line.Code,
            Name = line.Name,
            IsService = line.IsService,
            Unit = line.Unit,
            Quantity = line.QTY,
            Price = line.Price,
            Discount = line.Discount,
            DiscountPrice = line.DiscountPrice,
            AmountWithoutDiscount = line.AmountWithoutDiscount,
            DiscountAmount = line.DiscountAmount,
            Amount = line.Amount,
            VAT = line.VAT
          };
          this.Lines.Add(lineRow);
        }
      }
    }

    public class b2bLine : DocumentGridRow
    {
      public Int16 Id { get; set; }
      public String Name { get; set; }
      public String Code { get; set; }
      public Boolean IsService { get; set; }
      public String Unit { get; set; }
      public Decimal Quantity { get; set; }
      public Decimal Price { get; set; }
      public Decimal Discount { get; set; }
      public Decimal DiscountPrice { get; set; }
      public Decimal AmountWithoutDiscount { get; set; }
      public Decimal DiscountAmount { get; set; }
      public Decimal Amount { get; set; }
      public Decimal VAT { get; set; }

      public b2bLine()
      {
        Name = "";
        Code = "";
        IsService = false;
      }

      /// <summary>
      /// Runs after base validation. An empty or whitespace Name replaces any error text the base
      /// set with a critical error.
      /// </summary>
      protected override void OnValidate(ErrorInfo info)
      {
        base.OnValidate(info);

        if (String.IsNullOrWhiteSpace(Name))
        {
          info.ErrorType = ErrorType.Critical;
          info.ErrorText = String.Format(Resources.FieldIsEmpty, Resources.Name);
        }
      }
    }
  }
}
