/*
 * Holds the delivery details of a b2b document, either empty defaults or copied from a
 * WayBillDeliveryInfo, together with an optional mediator party.
 */
using DevExpress.XtraEditors.DXErrorProvider;
using QuataVik.b2b;
using System;

namespace QuataVik.Core
{
  public class b2bDeliveryInfo
  {
    public String Method { get; set; }
    public String SupplyLocation { get; set; }
    public String DeliveryLocation { get; set; }
    public String CarrierName { get; set; }
    public String CarrierPassport { get; set; }
    public String CarNumber { get; set; }
    public Decimal Amount { get; set; }
    public b2bActorInfo Mediator { get; set; }

    public b2bDeliveryInfo()
    {
      Method = "";
      SupplyLocation = "";
      DeliveryLocation = "";
      CarrierName = "";
      CarrierPassport = "";
      CarNumber = "";
      Amount = 0.0M;
      // Only this constructor leaves Mediator null.
      Mediator = null;
    }

    public b2bDeliveryInfo(WayBillDeliveryInfo deliveryInfo)
    {
      Method = deliveryInfo.Method;
      SupplyLocation = deliveryInfo.SupplyLocation;
      DeliveryLocation = deliveryInfo.DeliveryLocation;
      CarrierName = deliveryInfo.CarrierName;
      CarrierPassport = deliveryInfo.CarrierPassport;
      CarNumber = deliveryInfo.CarNumber;
      Amount = deliveryInfo.Amount;
      // When the source has no mediator, an empty b2bActorInfo is used, so a copied delivery never
      // has a null Mediator.
      Mediator = deliveryInfo.Mediator != null ? new b2bActorInfo(deliveryInfo.Mediator) : new b2bActorInfo();
    }
  }
}
