/*
 * Turns invoice list rows from the tax service's native InvoiceListElement type into COM-friendly
 * InvoiceListRow objects and wraps a set of them with a row-count-mismatch flag. The internal
 * InvoiceListRow constructor copies each field, turns most null strings into empty strings,
 * converts the totals to decimal, and calls the static Decode methods to fill the name fields.
 * Those methods pick English labels when client.Language is en and Armenian ones otherwise.
 * GetInvoicesResponse holds the rows as a List for .NET callers, and GetInvoicesResponseCOM holds
 * them as an array.
 */
using System;
using QuataVik.TaxService.Native;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace QuataVik.TaxService
{
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[ComVisible(true)]
	[Guid("330765B3-C0F8-4423-ADD5-7A7B9ACBC91B")]
	public class InvoiceListRow
	{
		/// <summary>
		/// Each Specified flag travels with its value and says whether the source row carried it,
		/// so a zero value alone is not proof of absence.
		/// </summary>
		public Int32 InvoiceStatus { get; set; }
		public Boolean InvoiceStatusSpecified { get; set; }
		public string InvoiceStatusName { get; set; }
		
		public string InvoiceNumber { get; set; } 
		public string BuyerName { get; set; } 
		public string BuyerTin { get; set; } 
		public string SupplierName { get; set; } 
		public string SupplierTin { get; set; } 

		/// <summary>
		/// Each total is marshaled to COM callers as the OLE Currency type, a 64-bit integer scaled
		/// by 10,000. Digits past the fourth decimal place don't survive the crossing, and values
		/// outside that range can't be marshaled.
		/// </summary>
		public Decimal TotalWithoutVat
		{
			[return: MarshalAs(UnmanagedType.Currency)]
			get;
			[param: MarshalAs(UnmanagedType.Currency)]
			set;
		}

		public Decimal TotalVat
		{
			[return: MarshalAs(UnmanagedType.Currency)]
			get;
			[param: MarshalAs(UnmanagedType.Currency)]
			set;
		}

		public Decimal TotalEnvironmentalFee
		{
			[return: MarshalAs(UnmanagedType.Currency)]
			get;
			[param: MarshalAs(UnmanagedType.Currency)]
			set;
		}

		public Decimal TotalExcise
		{
			[return: MarshalAs(UnmanagedType.Currency)]
			get;
			[param: MarshalAs(UnmanagedType.Currency)]
			set;
		}
		
		public string EcrReceipt { get; set; }
		public Int32 AdjustmentDiffFlag { get; set; }
		public Boolean AdjustmentDiffFlagSpecified { get; set; }
		public string BuyerEmail { get; set; }
		public Int32 Procedure { get; set; }
		public Boolean ProcedureSpecified { get; set; }
		public string ProcedureName { get; set; }
		public DateTime SubmissionDate { get; set; }
		public DateTime SupplyDate { get; set; }

		/// <summary>
		/// COM clients can't read this nullable date directly, so they use BuyerSignDateValue and
		/// BuyerSignDateHasValue below instead.
		/// </summary>
		[ComVisible(false)]
		public DateTime? BuyerSignDate { get; set; }
		public DateTime BuyerSignDateValue
		{
			get
			{
				// An unset date comes back as DateTime.MinValue, so callers must check
				// BuyerSignDateHasValue to tell it apart from a real date.
				return this.BuyerSignDate == null ? DateTime.MinValue : this.BuyerSignDate.Value;
			}
		}
		public Boolean BuyerSignDateHasValue
		{
			get
			{
				return this.BuyerSignDate.HasValue;
			}
		}
		public DateTime InvalidationDate { get; set; }
		public Int32 InvoiceType { get; set; }
		public string InvoiceTypeName { get; set; }
		public string AdditionalData { get; set; }
		public string BuyerPassport { get; set; }
		public string InvalidationReason { get; set; }
		public Int32 InvalidationType { get; set; }
		public string InvalidationTypeName { get; set; }
		public DateTime InvalidationAcceptOrRejectDate { get; set; }
		public Boolean SignedByBuyer { get; set; }

		public InvoiceListRow()
		{
		}

		/// <summary>
		/// Fills every property from one service row, using client only to choose the language of
		/// the decoded names.
		/// </summary>
		internal InvoiceListRow(TaxServiceClient client, InvoiceListElement row)
		{
			InvoiceStatus = row.InvoiceStatus;
			InvoiceStatusSpecified = row.InvoiceStatusSpecified;
			this.InvoiceStatusName = row.InvoiceStatus.ToString();
			
			// Series and number are joined with no separator, so series "AB" and number "12"
			// become "AB12".
			this.InvoiceNumber = row.InvoiceNumber.Series + row.InvoiceNumber.Number;
			this.BuyerName = row.BuyerName == null ? "" : row.BuyerName;
			this.BuyerTin = row.BuyerTin == null ? "" : row.BuyerTin;
			this.SupplierName = row.SupplierName == null ? "" : row.SupplierName;
			this.SupplierTin = row.SupplierTin == null ? "" : row.SupplierTin;
			
			// The source totals are converted to decimal so they fit the Currency-marshaled
			// properties above.
			this.TotalWithoutVat = Convert.ToDecimal(row.TotalWithoutVat);
			this.TotalVat = Convert.ToDecimal(row.TotalVat);
			this.TotalEnvironmentalFee = Convert.ToDecimal(row.TotalEnvironmentalFee);
			this.TotalExcise = Convert.ToDecimal(row.TotalExcise);

			this.EcrReceipt = row.EcrReceipt == null ? "" : row.EcrReceipt;
			this.AdjustmentDiffFlag = row.AdjustmentDiffFlag;
			this.AdjustmentDiffFlagSpecified = row.AdjustmentDiffFlagSpecified;
			this.BuyerEmail = row.BuyerEmail == null ? "" : row.BuyerEmail;

			// With no procedure in the source row, Procedure keeps its default of 0, so
			// ProcedureSpecified false is the only sign that it was absent.
			if (row.Procedure != null)
			{
				this.Procedure = row.Procedure.Value;
				this.ProcedureSpecified = true;
				this.ProcedureName = DecodeProcedure(client, this.Procedure);
			}
			else
			{
				this.ProcedureSpecified = false;
				this.ProcedureName = "";
			}

			this.SubmissionDate = row.SubmissionDate;
			this.SupplyDate = row.SupplyDate;
			// The sign date is copied only when the buyer signed. Otherwise BuyerSignDate stays
			// null and BuyerSignDateHasValue reports false.
			if (row.SignedByBuyer)
			{
				this.BuyerSignDate = row.BuyerSignDate;
			}
			this.InvalidationDate = row.InvalidationDate;
			this.InvoiceType = row.InvoiceType;
			this.InvoiceTypeName = DecodeInvoiceType(client, row.InvoiceType);
			this.AdditionalData = row.AdditionalData == null ? "" : row.AdditionalData;
			this.BuyerPassport = row.BuyerPassport == null ? "" : row.BuyerPassport;
			this.InvalidationReason = row.InvalidationReason == null ? "" : row.InvalidationReason;
			this.InvalidationType = row.InvalidationType;
			this.InvalidationTypeName = DecodeInvalidationType(client, row.InvalidationType);
			this.InvalidationAcceptOrRejectDate = row.InvalidationAcceptOrRejectDate;
			this.SignedByBuyer = row.SignedByBuyer;
		}

		[ComVisible(false)]
		public static string DecodeInvoiceType(TaxServiceClient client, int InvoiceType)
		{
			if (InvoiceType == 1)
			{
				return client.Language == TaxServiceClient.tkLanguage.en ? "Goods" : "Ապրանքներ";
			}
			else if (InvoiceType == 3)
			{
				return client.Language == TaxServiceClient.tkLanguage.en ? "Services" : "Ծառայություններ";
			}
			else if (InvoiceType == 2)
			{
				return client.Language == TaxServiceClient.tkLanguage.en ? "Excisable goods" : "Ակցիզային ապրանքներ";
			}
			else
			{
				return InvoiceType.ToString();
			}
		}

		[ComVisible(false)]
		public static string DecodeProcedure(TaxServiceClient client, int Procedure)
		{
			if (Procedure == 1)
			{
				return client.Language == TaxServiceClient.tkLanguage.en ? "Special" : "Հատուկ";
			}
			else if (Procedure == 2)
			{
				return client.Language == TaxServiceClient.tkLanguage.en ? "On behalf of the taxpayer" : "Հարկ վճարողի անունից";
			}
			else if (Procedure == 3)
			{
				return client.Language == TaxServiceClient.tkLanguage.en ? "On behalf of the Supplier" : "Մատակարարի անունից";
			}
			else if (Procedure == 4)
			{
				return client.Language == TaxServiceClient.tkLanguage.en ? "On behalf of the principal" : "Հանձնարարողի (պրինցիպալի) անունից";
			}
			else if (Procedure == 5)
			{
				return client.Language == TaxServiceClient.tkLanguage.en ? "On special behalf of the principal" : "Հանձնարարողի (պրինցիպալի) հատուկ անունից";
			}
			else if (Procedure == 6)
			{
				return client.Language == TaxServiceClient.tkLanguage.en ? "On behalf of the joint business" : "Համատեղ գործերը վարողի անունից";
			}
			else if (Procedure == 7)
			{
				return client.Language == TaxServiceClient.tkLanguage.en ? "On special behalf of the joint business" : "Համատեղ գործերը վարողի հատուկ անունից";
			}
			else if (Procedure == 8)
			{
				return client.Language == TaxServiceClient.tkLanguage.en ? "From VAT refund" : "ԱՀՀ-ի վերադարձի";
			}
			else
			{
				return Procedure.ToString();
			}
		}

		[ComVisible(false)]
		public static string DecodeInvalidationType(TaxServiceClient client, int InvalidationType)
		{
			if (InvalidationType == 1)
			{
				return client.Language == TaxServiceClient.tkLanguage.en ? "Invalid" : "Անվավեր";
			}
			else if (InvalidationType == 3)
			{
				return client.Language == TaxServiceClient.tkLanguage.en ? "Confirmed" : "Հաստատված";
			}
			else if (InvalidationType == 15)
			{
				return client.Language == TaxServiceClient.tkLanguage.en ? "Waiting invalidation acceptance" : "Ենթակա է հաստատման";
			}
			else
			{
				return InvalidationType.ToString();
			}
		}
	}

	/// <summary>
	/// Read-only holder for .NET callers. The list reference is stored exactly as passed, so later
	/// changes the caller makes to that list show through Invoices.
	/// </summary>
	public class GetInvoicesResponse
	{
		private readonly List<InvoiceListRow> invoices;
		private readonly Boolean rowCountMismatch;

		public GetInvoicesResponse(List<InvoiceListRow> invoices, Boolean rowCountMismatch)
		{
			this.invoices = invoices;
			this.rowCountMismatch = rowCountMismatch;
		}

		public List<InvoiceListRow> Invoices
		{
			get
			{
				return this.invoices;
			}
		}

		public Boolean RowCountMismatch
		{
			get
			{
				return this.rowCountMismatch;
			}
		}
	}

	/// <summary>
	/// Same content as GetInvoicesResponse, but it holds an array, because COM doesn't expose
	/// generic types such as List&lt;T&gt;.
	/// </summary>
	[ComVisible(true)]
	[Guid("ACAF0B3A-78D0-4C1E-92B5-174B48CE682E")]
	[ClassInterface(ClassInterfaceType.AutoDual)]

	public class GetInvoicesResponseCOM
	{
		private readonly InvoiceListRow[] invoices;
		private readonly Boolean rowCountMismatch;

		/// <summary>
		/// The array reference is stored as given, without a copy, and neither argument is checked
		/// for null.
		/// </summary>
		public GetInvoicesResponseCOM(InvoiceListRow[] invoices, Boolean rowCountMismatch)
		{
			this.invoices = invoices;
			this.rowCountMismatch = rowCountMismatch;
		}

		public InvoiceListRow[] Invoices
		{
			get
			{
				return this.invoices;
			}
		}

		public Boolean RowCountMismatch
		{
			get
			{
				return this.rowCountMismatch;
			}
		}
	}
}
