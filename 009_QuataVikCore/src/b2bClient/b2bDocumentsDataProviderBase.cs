/*
 * Builds a list of B2B documents and purchase orders for the current actor, either the ones it
 * sent or the ones it received, filtered by date range, type and state. FillData queries the B2B
 * client and turns each document and order into one row. AfterFillRows then fills the partner name
 * and tax code with one actor lookup per distinct partner. FillUpdatedRows reloads a single row by
 * Guid and applies the same filters in memory. Loading received items has a side effect: each
 * Pending document or order that gets listed is switched to Sent on the server.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlTypes;
using System.Linq;
using QuataVik.b2b;

namespace QuataVik.Core.b2bClient
{
	#region b2bDocDataProvider
	public class b2bDocumentsDataProviderBase : UpdatableDataProviderBase<b2bDocumentRowBase, BusinessObjectsServerBase>
	{
		/// <summary>
		/// Chooses incoming or outgoing queries, which party of a row counts as the partner, and
		/// the label used for state 2.
		/// </summary>
		protected bool mIsOutgoing;

		public DateTime? StartDate { set; get; }
		public DateTime? EndDate { set; get; }
		public DocumentType DocType { set; get; }
		public short DocTypeFlag { set; get; }
		public DocumentState DocState { set; get; }

		public b2bDocumentsDataProviderBase(BusinessObjectsServerBase bos, bool IsOutgoing)
			: base(bos)
		{
			mIsOutgoing = IsOutgoing;

			DataColumnsCollection mDataColumns = this.Columns;

			mDataColumns.Add("CreationDate", Resources.CreationDate).Format = "dd/MM/yy H:mm:ss";
			mDataColumns.Add("ModifiedDate", Resources.LastModifyDate).Format = "dd/MM/yy H:mm:ss";
			mDataColumns.Add("Number", Resources.DocNumber);
			mDataColumns.Add("Partner", Resources.Partner);
			mDataColumns.Add("TaxCode", Resources.OptionsTaxCode);

			if (SettingsHelper.SystemType == SystemTypes.SalesManagement)
			{
				mDataColumns.Add("PartnerInnerCode", Resources.PartnerInnerCode);
				mDataColumns.Add("PartnerInnerName", Resources.PartnerInnerName);
			}
			
			mDataColumns.Add("Amount", Resources.TotalSum);
			mDataColumns.Add("Comment", Resources.Comment);
			mDataColumns.Add("ExistAttachment", Resources.ExistAttachment);
			mDataColumns.Add("DocTypeName", Resources.DocumentType);
			mDataColumns.Add("StateName", Resources.DocumentState);
			mDataColumns.Add("StateChangeComment", Resources.StateChangeComment);
			mDataColumns.Add("Signatories", Resources.Signatories);

			if ((SettingsHelper.SystemType == SystemTypes.SalesManagement) && (!IsOutgoing))
			{
				mDataColumns.Add("IsCreatedDoc", Resources.DocHasBeenCreated);
			}
		}

		public override bool IsSSQLBased
		{
			get { return false; }
		}

		/// <summary>
		/// Documents are queried unless DocType is PurchaseOrder, and orders only when DocType is
		/// PurchaseOrder or Undefined. So Undefined loads both, and any other type loads documents
		/// only.
		/// </summary>
		protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
		{
			int actorId = BOS.CoreParams().B2BActorId;

			List<DocumentInfo> docs = null;
			List<PurchaseOrderInfo> orders = null;
			using (QuataVik.b2b.b2bClient client = BOS.CreateB2BClient())
			{
				client.AuthenticationProvider = BOS;
				if (mIsOutgoing)
				{
					if (DocType != DocumentType.PurchaseOrder)
					{
						// The server filters documents by the state passed as a short. The order
						// query has no state parameter, so orders are filtered here instead.
						docs = client.GetOutgoingDocuments(actorId, StartDate, EndDate, GetDocTypeFlag(), (short)DocState);
					}
					if ((DocType == DocumentType.PurchaseOrder) || (DocType == DocumentType.Undefined))
					{
						orders = client.GetOutgoingOrders(actorId, StartDate, EndDate);
					}

					if (docs != null)
					{
						foreach (var item in docs)
						{
							Rows.Add(CreateRow(item));
						}
					}

					if (orders != null)
					{
						foreach (var item in orders)
						{
							// An Undefined DocState keeps every order. Otherwise the order state
							// is cast to DocumentState, so the numeric values of the two enums are
							// compared.
							if (((DocState == DocumentState.Undefined) || (DocState == (DocumentState)item.State)))
							{
								Rows.Add(CreateRow(item));
							}
						}
					}
				}
				else
				{
					if (DocType != DocumentType.PurchaseOrder)
					{						
						docs = client.GetIncomingDocuments(actorId, StartDate, EndDate, GetDocTypeFlag(), (short)DocState);

						if (docs != null)
						{
							foreach (var item in docs)
							{
								// Received documents that are still Pending are marked Sent on the
								// server as soon as they are listed. The local copy is updated
								// too, so the row shows the new state.
								if (item.State == DocumentState.Pending)
								{
									client.ChangeDocumentState(actorId, item.Id, DocumentState.Sent);
									item.State = DocumentState.Sent;
								}
								Rows.Add(CreateRow(item));
							}
						}

						// With the Sent filter, the first query misses documents that are still
						// Pending. A second query fetches them, switches each one to Sent and adds
						// it, so they appear under Sent like the rest.
						if (DocState == DocumentState.Sent)
						{
							docs = client.GetIncomingDocuments(actorId, StartDate, EndDate, GetDocTypeFlag(), (short)DocumentState.Pending);
							if (docs != null)
							{
								foreach (var item in docs)
								{
									client.ChangeDocumentState(actorId, item.Id, DocumentState.Sent);
									item.State = DocumentState.Sent;
									Rows.Add(CreateRow(item));
								}
							}								
						}
					}
					if ((DocType == DocumentType.PurchaseOrder) || (DocType == DocumentType.Undefined))
					{
						orders = client.GetIncomingOrders(actorId, StartDate, EndDate);

						if (orders != null)
						{
							foreach (var item in orders)
							{
								// Uses the same state test as for outgoing orders. In addition,
								// Pending orders pass the Sent filter, since they are switched to
								// Sent just below.
								if (((DocState == DocumentState.Undefined) || (DocState == (DocumentState)item.State) || ((DocState == DocumentState.Sent) && (item.State == PurchaseOrderState.Pending))))
								{
									if (item.State == PurchaseOrderState.Pending)
									{
										client.ChangePurchaseOrderState(actorId, item.Id, PurchaseOrderState.Sent);
										item.State = PurchaseOrderState.Sent;
									}
									Rows.Add(CreateRow(item));
								}
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// With DocType Undefined, the separately set DocTypeFlag goes to the server unchanged. Any
		/// specific DocType is sent as its own numeric value, and DocTypeFlag is then ignored.
		/// </summary>
		private short GetDocTypeFlag()
		{
			return (DocType == DocumentType.Undefined) ? DocTypeFlag : (short)DocType;
		}

		/// <summary>
		/// Rebuilds the row for one changed item; the key must be a boxed Guid. The id is looked up
		/// as a document first, and as a purchase order only when no document comes back. The row
		/// is added only if it passes the filters of the current list.
		/// </summary>
		protected override void FillUpdatedRows(object key)
		{
			Guid docId = (Guid)key;

			DocumentInfo item = null;
			PurchaseOrderInfo order = null;

			using (QuataVik.b2b.b2bClient client = BOS.CreateB2BClient())
			{
				client.AuthenticationProvider = BOS;
				item = client.GetDocumentInfo(docId);
				if (item == null)
				{
					order = client.GetPurchaseOrderInfo(docId);
				}
			}

			if ((item != null) && (item.Id == docId))
			{				
				// Dates are compared on the creation day without its time, so an item created late
				// on EndDate's day passes when EndDate holds midnight. A Pending incoming item
				// passes the Sent filter, as in FillData, but its state is not changed here.
				if (((DocType == DocumentType.Undefined) || (DocType == item.Type)) &&
					(!StartDate.HasValue || (item.CreationDate.Date >= StartDate.Value)) &&
					(!EndDate.HasValue || (item.CreationDate.Date <= EndDate.Value)) &&
					((DocState == DocumentState.Undefined) || (DocState == item.State) || (!mIsOutgoing && (DocState == DocumentState.Sent) && (item.State == DocumentState.Pending))))
				{
					Rows.Add(CreateRow(item));
				}				
			}
			else if ((order != null) && (order.Id == docId))
			{
				if (((DocType == DocumentType.Undefined) || (DocType == DocumentType.PurchaseOrder)) &&
					(!StartDate.HasValue || (order.CreationDate.Date >= StartDate.Value)) &&
					(!EndDate.HasValue || (order.CreationDate.Date <= EndDate.Value)) &&
					((DocState == DocumentState.Undefined) || (DocState == (DocumentState)order.State) || (!mIsOutgoing && (DocState == DocumentState.Sent) && (order.State == PurchaseOrderState.Pending))))
				{
					Rows.Add(CreateRow(order));
				}
			}
		}

		private b2bDocumentRowBase CreateRow(DocumentInfo b2bDocumentInfo)
		{
			b2bDocumentRowBase res = new b2bDocumentRowBase()
			{
				Id = b2bDocumentInfo.Id,
				CreationDate = b2bDocumentInfo.CreationDate,
				ModifiedDate = b2bDocumentInfo.ModifiedDate,
				Number = b2bDocumentInfo.Number,
				Comment = b2bDocumentInfo.Comment,
				Amount = b2bDocumentInfo.TotalAmount,
				ReceiverId = b2bDocumentInfo.ReceiverId,
				SenderId = b2bDocumentInfo.SenderId,
				ExistAttachment = b2bDocumentInfo.ExistAttachment,
				DocType = b2bDocumentInfo.Type,
				StateChangeComment = b2bDocumentInfo.StateChangeComment,
			};

			if (b2bDocumentInfo.Signatures != null)
			{
				// Signer names are joined with a space and a line break between them, with none
				// after the last: signers A and B give "A \r\nB". The last signer is found by
				// comparing each item with the final list element.
				foreach (var item in b2bDocumentInfo.Signatures)
				{
					res.Signatories += item.SignerCN;
					if (item != b2bDocumentInfo.Signatures[b2bDocumentInfo.Signatures.Count - 1])
					{
						res.Signatories += " \r\n";
					}
				}
			}

			res.DocTypeName = GetDocTypeName(res.DocType);

			res.State = b2bDocumentInfo.State;
			res.StateName = GetDocStateName((short)res.State, mIsOutgoing);

			return res;
		}

		/// <summary>
		/// A purchase order row has no Number, takes the supplier as receiver and the buyer as
		/// sender, and keeps its state in POState. State keeps its default value.
		/// </summary>
		private b2bDocumentRowBase CreateRow(PurchaseOrderInfo b2bPOInfo)
		{
			b2bDocumentRowBase res = new b2bDocumentRowBase()
			{
				Id = b2bPOInfo.Id,
				CreationDate = b2bPOInfo.CreationDate,
				ModifiedDate = b2bPOInfo.ModifiedDate,
				Comment = b2bPOInfo.Comment,
				Amount = b2bPOInfo.TotalAmount,
				ReceiverId = b2bPOInfo.SupplierId,
				SenderId = b2bPOInfo.BuyerId,
				ExistAttachment = b2bPOInfo.ExistAttachment,
				DocType = DocumentType.PurchaseOrder,
				StateChangeComment = b2bPOInfo.StateChangeComment
			};

			res.DocTypeName = GetDocTypeName(res.DocType);

			res.POState = b2bPOInfo.State;
			res.StateName = GetDocStateName((short)res.POState, mIsOutgoing);

			return res;
		}

		/// <summary>
		/// Runs after the rows are loaded. It fills Partner and TaxCode for each row and reports
		/// progress through the callback after every row.
		/// </summary>
		protected override void AfterFillRows(RowProcessedCallback callback)
		{
			base.AfterFillRows(callback);

			if (Rows.Count > 0)
			{
				int partnerId = 0;
				// Actors are cached by id, including null results, so each distinct partner is
				// requested at most once per fill.
				Dictionary<int, Actor> partners = new Dictionary<int, Actor>();
				Actor partner = null;
                RowProcessedCallbackArgs e = new RowProcessedCallbackArgs()
                {
                    TotalCount = Rows.Count,
                    Count = 0,
                    Rows = Rows
                };
                using (QuataVik.b2b.b2bClient client = BOS.CreateB2BClient())
				{
					client.AuthenticationProvider = BOS;
					foreach (var item in Rows)
					{
						// Outgoing rows show the receiver as partner, and incoming rows show the
						// sender.
						partnerId = mIsOutgoing ? item.ReceiverId : item.SenderId;
						if (!partners.TryGetValue(partnerId, out partner))
						{
							partner = client.GetActor(partnerId);
							partners.Add(partnerId, partner);
						}
						if (partner != null)
						{
							item.Partner = partner.Name;
							item.TaxCode = partner.TaxCode;
						}
                        if (callback != null)
                        {
                            e.Count++;
                            callback(e);
                            // Cancelling stops the loop at once, and rows not yet reached keep no
                            // partner data.
                            if (e.Cancel)
							{
								return;
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Maps a document type to its display label. Any type not listed, Undefined included, gets
		/// the Undefined label.
		/// </summary>
		public static string GetDocTypeName(DocumentType docType)
		{
			switch (docType)
			{
				case DocumentType.WayBill:
					return Resources.InvoiceForPay;
				case DocumentType.InvoiceForPayment:
					return Resources.Invoice;
				case DocumentType.PurchaseOrder:
					return Resources.PurchaseOrder;
				case DocumentType.ReconciliationStatement:
					return Resources.ReconciliationStatement;
				default:
					return Resources.Undefined;
			}
		}

		/// <summary>
		/// Turns a numeric state into a label. State 2 shows the sent label for outgoing items and
		/// the not-processed label for incoming ones. Any value not listed gets the Undefined
		/// label.
		/// </summary>
		public static string GetDocStateName(short state, bool IsOutgoing)
		{
			switch (state)
			{
					case 4: return Resources.Confirmed;
					case 16: return Resources.b2bPending;
					case 8: return Resources.Rejected;
					case 2: return IsOutgoing ? Resources.b2bSent : Resources.NotProcessed;
					case 1: return Resources.Draft;
					default: return Resources.Undefined;
			}
		}
	}
	#endregion

	/// <summary>
	/// One document or purchase order of the list. A purchase order keeps its state in POState,
	/// a document in State; StateName shows whichever applies.
	/// </summary>
	public class b2bDocumentRowBase : IMatchedUpdateKey
	{
		public Guid Id { set; get; }
		public DateTime CreationDate { set; get; }
		public DateTime ModifiedDate { set; get; }
		public string Number { set; get; }
		public string Comment { set; get; }
		public decimal Amount { set; get; }
		public int ReceiverId { set; get; }
		public int SenderId { set; get; }
		public string Partner { set; get; }
		public string TaxCode { set; get; }
		public string PartnerInnerCode { set; get; }
		public string PartnerInnerName { set; get; }
		public bool ExistAttachment { set; get; }
		public DocumentType DocType { set; get; }
		public string DocTypeName { set; get; }
		public DocumentState State { set; get; }
		public PurchaseOrderState POState { set; get; }
		public string StateName { set; get; }
		public string StateChangeComment { set; get; }
		public string Signatories { set; get; }
		public bool IsCreatedDoc { set; get; }

		/// <summary>
		/// The key must be a boxed Guid; any other boxed type throws InvalidCastException.
		/// </summary>
		public bool Matched(object key)
		{
			return ((Guid)key) == Id;
		}
	}

	public class b2bCPACodesRowBase
	{
		public string Code { set; get; }
		public string Caption { set; get; }
		public bool IsService { set; get; }
	}
}
