/*
 * Lists the purchase orders received by the current actor, newest first, with the buyer's name and
 * tax code taken from one actor request per order. Loading marks every Pending order as Sent on
 * the server. FillUpdatedRows rebuilds one order by Guid, with its state queried separately.
 */
using System;
using System.Linq;
using QuataVik.b2b;

namespace QuataVik.Core.b2bClient
{
	public class b2bPurchaseOrdersDataProviderBase : UpdatableDataProviderBase<b2bPurchaseOrdersRowBase, BusinessObjectsServerBase>
	{
	    public DateTime? StartDate { set; get; }
	    public DateTime? EndDate { set; get; }

	    public b2bPurchaseOrdersDataProviderBase(BusinessObjectsServerBase bos) : base(bos)
		{
		
		}

		public override bool IsSSQLBased
		{
			get { return false; }
		}

		protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
		{						
			int actorId = BOS.CoreParams().B2BActorId;

			using (QuataVik.b2b.b2bClient client = BOS.CreateB2BClient())
			{
				client.AuthenticationProvider = BOS;

				foreach (var item in client.GetIncomingOrders(actorId, StartDate, EndDate).OrderByDescending(row => row.CreationDate))				
				{
					// DeliveryDate keeps only the day. Customer is empty and CustomerId is -1 when
					// the row is created here.
					b2bPurchaseOrdersRowBase order = new b2bPurchaseOrdersRowBase
					{
						Id = item.Id,
						CustomerActorId = item.BuyerId,
						Customer = "",
						CustomerId = -1,
						Comment = item.Comment,
						CreationDate = item.CreationDate,
						ModifiedDate = item.ModifiedDate,
						DeliveryDate = item.DeliveryDate.Date,
						Amount = item.TotalAmount,
					};
					var actorIM = client.GetActor(order.CustomerActorId);
					order.CustomerName = actorIM.Name;
					order.TaxCode = actorIM.TaxCode;

					// A Pending order is switched to Sent on the server before its row is added,
					// so the row shows Sent.
					if (item.State == PurchaseOrderState.Pending)
					{
						client.ChangePurchaseOrderState(actorId, order.Id, PurchaseOrderState.Sent);						
						order.State = PurchaseOrderState.Sent;
					}
					else
					{
						order.State = item.State;
					}
					// Labels are taken as for incoming items, so the Sent state shows the
					// not-processed label.
					order.StateName = b2bDocumentsDataProviderBase.GetDocStateName((short)order.State, false);

					Rows.Add(order);
				}
			}
			
		}

		/// <summary>
		/// The key must be a boxed Guid. The state comes from a separate request and is shown as
		/// returned. Nothing is changed from Pending to Sent, and no date filter is applied.
		/// </summary>
		protected override void FillUpdatedRows(object key)
		{
			Guid docId = (Guid)key;

			using (QuataVik.b2b.b2bClient client = BOS.CreateB2BClient())
			{
				client.AuthenticationProvider = BOS;
				PurchaseOrder order = client.GetPurchaseOrder(docId);			
				if (order != null)
				{
					// Here the comment is taken from the buyer's additional data.
					b2bPurchaseOrdersRowBase row = new b2bPurchaseOrdersRowBase
					{
						Id = docId,
						CustomerActorId = order.Buyer.ActorId,
						Customer = "",
						CustomerId = -1,
						Comment = order.Buyer.AdditionalData,
						CreationDate = order.CreationDate,
						DeliveryDate = order.DeliveryDate.Date,
						Amount = ((b2bDocument)order).TotalAmount,
						State = client.GetPurchaseOrderState(docId)						
					};
					row.StateName = b2bDocumentsDataProviderBase.GetDocStateName((short)row.State, false);
					row.ModifiedDate = ((b2bDocument)order).ModifiedDate;
					var actor = client.GetActor(row.CustomerActorId);
					row.CustomerName = actor.Name;
					row.TaxCode = actor.TaxCode;

					Rows.Add(row);
				}
			}
		}
	}

    public class b2bPurchaseOrdersRowBase : IMatchedUpdateKey
    {
        public Guid Id { set; get; }
        public int CustomerActorId { set; get; }
        public string CustomerName { set; get; }
        public string Customer { set; get; }
        public int CustomerId { set; get; }
        public string Comment { set; get; }

        public DateTime CreationDate { set; get; }
        public DateTime DeliveryDate { set; get; }
        public decimal Amount { set; get; }
        public string TaxCode { set; get; }
        public PurchaseOrderState State { set; get; }
        public string StateName { set; get; }
        public DateTime ModifiedDate { set; get; }

        /// <summary>
        /// True once a sales order id has been assigned.
        /// </summary>
        public bool ExistsOrder
        {
            get { return SalesOrderISN.HasValue; }
        }

        public Nullable<Guid> SalesOrderISN { get; set; }

        public bool Matched(object key)
        {
            return ((Guid)key) == Id;
        }
    }
}
