/*
 * Maps tax-service document list entries into flat, COM-exposed row classes, and writes draft-list
 * rows to and reads them back from '$'-delimited text. AccDocListRow is built from a native
 * AccDocListElement: null strings are replaced with empty ones, and a display name for the
 * document type is resolved from the client's Language. Each draft row class pairs a ToString
 * writer with a static Parse reader that expects exactly the field order ToString produces, so the
 * two must change together. Nullable dates and amounts are hidden from COM and exposed instead as
 * a value property with a default plus a HasValue flag. Decimals are marshaled as COM currency.
 */
using QuataVik.TaxService.Native;
using System;
using System.Globalization;
using System.Runtime.InteropServices;

namespace QuataVik.TaxService
{
  [ComVisible(true)]
  [Guid("B01A7E6D-1F63-4D53-B9D9-CED85F9DDE0F")]
  [ClassInterface(ClassInterfaceType.AutoDual)]
  public class AccDocListRow
  {
    /// <summary>
    /// Specified flags are copied unchanged from the matching flags on the source element. They let
    /// a caller tell a real zero apart from a value the source marked as not specified.
    /// </summary>
    public int AccDocStatus { get; set; }
    public bool AccDocStatusSpecified { get; set; }

    public string AccDocStatusName { get; set; }
    public string AccDocNumber { get; set; }
    public string BuyerName { get; set; }
    public string BuyerTin { get; set; }
    public string SupplierName { get; set; }
    public string SupplierTin { get; set; }
    /// <summary>
    /// Marshaled to COM as CURRENCY, a 64-bit integer scaled by 10,000, so COM clients see at most
    /// four decimal places.
    /// </summary>
    public decimal Total
    {
      [return: MarshalAs(UnmanagedType.Currency)]
      get;
      [param: MarshalAs(UnmanagedType.Currency)]
      set;
    }
    public string EcrReceipt { get; set; }
    public int AdjustmentDiffFlag { get; set; }
    public bool AdjustmentDiffFlagSpecified { get; set; }

    public string BuyerEmail { get; set; }

    public DateTime SubmissionDate { get; set; }
    public DateTime SupplyDate { get; set; }

    /// <summary>
    /// Hidden from COM because Nullable&lt;DateTime&gt; cannot be marshaled there; COM clients read
    /// it through BuyerSignDateValue and BuyerSignDateHasValue instead.
    /// </summary>
    [ComVisible(false)]
    public DateTime? BuyerSignDate { get; set; }

    /// <summary>
    /// Yields DateTime.MinValue when no signing date is held, so COM clients should test
    /// BuyerSignDateHasValue rather than compare dates.
    /// </summary>
    public DateTime BuyerSignDateValue
    {
      get { return BuyerSignDate ?? DateTime.MinValue; }
    }

    public bool BuyerSignDateHasValue
    {
      get { return BuyerSignDate.HasValue; }
    }

    public DateTime InvalidationDate { get; set; }

    public int AccDocType { get; set; }

    public string AccDocTypeName { get; set; }

    public string AdditionalData { get; set; }

    public string BuyerPassport { get; set; }

    public string InvalidationReason { get; set; }

    public int InvalidationType { get; set; }

    public DateTime InvalidationAcceptOrRejectDate { get; set; }

    public bool SignedByBuyer { get; set; }

    public AccDocListRow() { }

    /// <summary>
    /// Builds a row from a native list element; client is used only to pick the language of
    /// AccDocTypeName. Every string property set here ends up non-null, because null source strings
    /// become empty ones. BuyerEmail is not set here and keeps its default.
    /// </summary>
    internal AccDocListRow(TaxServiceClient client, AccDocListElement row)
    {
      AccDocStatus = row.InvoiceStatus;
      AccDocStatusSpecified = row.InvoiceStatusSpecified;
      AccDocStatusName = row.InvoiceStatus.ToString();
      // Series and number are joined with no separator: series "AB" and number "123" give "AB123".
      // String concatenation treats a null part as empty.
      AccDocNumber = row.AccDocNumber.Series + row.AccDocNumber.Number;
      BuyerName = row.BuyerName == null ? "" : row.BuyerName;
      BuyerTin = row.BuyerTin == null ? "" : row.BuyerTin;
      SupplierName = row.SupplierName == null ? "" : row.SupplierName;
      SupplierTin = row.SupplierTin == null ? "" : row.SupplierTin;
      Total = Convert.ToDecimal(row.Total);
      EcrReceipt = row.EcrReceipt == null ? "" : row.EcrReceipt;
      AdjustmentDiffFlag = row.AdjustmentDiffFlag;
      AdjustmentDiffFlagSpecified = row.AdjustmentDiffFlagSpecified;
      SubmissionDate = row.SubmissionDate;
      SupplyDate = row.SupplyDate;
      // The signing date is copied only when SignedByBuyer is true, so BuyerSignDate stays null
      // for unsigned documents whatever the element carries.
      if (row.SignedByBuyer)
        BuyerSignDate = row.BuyerSignDate;
      InvalidationDate = row.InvalidationDate;
      AccDocType = row.AccDocType;
      // Resolved once at construction from the client's current Language; changing the language
      // later does not update rows already built.
      AccDocTypeName = DecodeAccDocType(client, row.AccDocType);
      AdditionalData = row.AdditionalData == null ? "" : row.AdditionalData;
      BuyerPassport = row.BuyerPassport == null ? "" : row.BuyerPassport;
      InvalidationReason = row.InvalidationReason == null ? "" : row.InvalidationReason;
      InvalidationType = row.InvalidationType;
      InvalidationAcceptOrRejectDate = row.InvalidationAcceptOrRejectDate;
      SignedByBuyer = row.SignedByBuyer;
    }

    /// <summary>
    /// Maps the numeric types 1, 2 and 3 to an Armenian label when the client language is hy, and
    /// to an empty string otherwise. Any other code comes back as its decimal text, so 7 gives "7".
    /// </summary>
    [ComVisible(false)]
    public static string DecodeAccDocType(TaxServiceClient client, int AccDocType)
    {
      if (AccDocType == 1)
      {
        if (client.Language == TaxServiceLanguage.hy)
          return "Հաշիվ վավերագիր";
        else
          return "";
      }
      else if (AccDocType == 2)
      {
        if (client.Language == TaxServiceLanguage.hy)
          return "Տեղափոխման փաստաթուղթ";
        else
          return "";
      }
      else if (AccDocType == 3)
      {
        if (client.Language == TaxServiceLanguage.hy)
          return "Ծառայությունների մատուցման հաշիվ վավերագիր";
        else
          return "";
      }
      else
        return AccDocType.ToString();
    }

    /// <summary>
    /// Maps invalidation types 1, 3 and 15 to an Armenian or English label according to the client
    /// language; any other value comes back as its decimal text. This class does not call it, and
    /// the stored InvalidationType stays numeric.
    /// </summary>
    [ComVisible(false)]
    public static string DecodeInvalidationType(TaxServiceClient client, int InvalidationType)
    {
      if (InvalidationType == 1)
      {
        if (client.Language == TaxServiceLanguage.hy)
          return "Անվավեր";
        else
          return "Invalid";
      }
      else if (InvalidationType == 3)
      {
        if (client.Language == TaxServiceLanguage.hy)
          return "Հաստատված";
        else
          return "Confirmed";
      }
      else if (InvalidationType == 15)
      {
        if (client.Language == TaxServiceLanguage.hy)
          return "Ենթակա է հաստատման";
        else
          return "Waiting invalidation acceptance";
      }
      else
        return InvalidationType.ToString();
    }
  }

  /// <summary>
  /// Holds a list of rows and a RowCountMismatch flag supplied by the creator. Both references are
  /// fixed at construction, but the list itself can still be changed through AccDocs.
  /// </summary>
  public class GetAccDocsResponse
  {
    private readonly System.Collections.Generic.List<AccDocListRow> accDocs;
    private readonly bool rowCountMismatch;

    public GetAccDocsResponse(System.Collections.Generic.List<AccDocListRow> accDocs, bool rowCountMismatch)
    {
      this.accDocs = accDocs;
      this.rowCountMismatch = rowCountMismatch;
    }

    public System.Collections.Generic.List<AccDocListRow> AccDocs
    {
      get { return accDocs; }
    }

    public bool RowCountMismatch
    {
      get { return rowCountMismatch; }
    }
  }

  /// <summary>
  /// Array-based counterpart of GetAccDocsResponse for COM clients, which cannot consume a generic
  /// List. The array passed in is stored as is, not copied.
  /// </summary>
  [ComVisible(true)]
  [Guid("2A1CA17B-05C2-4E0B-8E42-0A92158A9BB8")]
  [ClassInterface(ClassInterfaceType.AutoDual)]
  public class GetAccDocsResponseCOM
  {
    private readonly AccDocListRow[] accDocs;
    private readonly bool rowCountMismatch;

    public GetAccDocsResponseCOM(AccDocListRow[] accDocs, bool rowCountMismatch)
    {
      this.accDocs = accDocs;
      this.rowCountMismatch = rowCountMismatch;
    }

    public AccDocListRow[] AccDocs
    {
      get { return accDocs; }
    }

    public bool RowCountMismatch
    {
      get { return rowCountMismatch; }
    }
  }

  [Guid("411A5006-72C6-49EC-B27B-1B1007CC4557")]
  [ClassInterface(ClassInterfaceType.AutoDual)]
  [ComVisible(true)]
  public class AccDocDraftListRow
  {
    // $ is disallowed
    [ComVisible(false)]
    public string Id { get; set; }

    public DateTime CreationDate { get; set; }

    [ComVisible(false)]
    public DateTime? SupplyDate { get; set; }

    /// <summary>
    /// The setter always stores a value, so once a COM client assigns SupplyDateValue, even
    /// DateTime.MinValue, SupplyDate is no longer null. Only .NET code can set it back to null.
    /// </summary>
    public DateTime SupplyDateValue
    {
      get { return SupplyDate ?? DateTime.MinValue; }
      set { SupplyDate = value; }
    }

    public String BuyerTin { get; set; }

    public string BuyerName { get; set; }

    public decimal Total
    {
      [return: MarshalAs(UnmanagedType.Currency)]
      get;
      [param: MarshalAs(UnmanagedType.Currency)]
      set;
    }

    public string AccDocType { get; set; }

    [ComVisible(false)]
    public string AccDocTypeName { get; set; }

    /// <summary>
    /// Every string starts empty rather than null, so ToString and its TrimEnd calls work on a
    /// fresh row; CreationDate defaults to the local current time.
    /// </summary>
    public AccDocDraftListRow ()
    {
      Id = "";
      CreationDate = DateTime.Now;
      BuyerTin = "";
      BuyerName = "";
      Total = 0;
      AccDocType = "";
      AccDocTypeName = "";
    }

    /// <summary>
    /// Writes seven fields separated by six '$': Id, creation date, supply date, buyer TIN, buyer
    /// name, total and type code, in the order Parse reads them. For example, Id "d1", no supply
    /// date, TIN "123", name "X", total 15.5 and type ACC_SERVICES give "d1", the date text, an
    /// empty field, "123", "X", "15.5" and "ACC_SERVICES". A '$' inside any field but the last
    /// shifts every later field when parsed.
    /// </summary>
    public override string ToString()
    {
      System.Text.StringBuilder buf = new System.Text.StringBuilder();
      buf.Append(Id);
      buf.Append('$');
      // Keeps minutes only, so seconds and smaller parts of CreationDate are lost on a ToString
      // and Parse round trip. The invariant culture keeps the text independent of the machine
      // locale.
      buf.Append(CreationDate.ToString("dd.MM.yyyy, HH:mm", CultureInfo.InvariantCulture));
      buf.Append('$');
      if (SupplyDate.HasValue)
      {
        buf.Append(SupplyDate.Value.ToString("dd-MM-yyyy", CultureInfo.InvariantCulture));
      }
      buf.Append('$');
      // Trailing whitespace is trimmed on output only; Parse keeps whatever it reads, so a padded
      // TIN or name comes back shorter than it went in.
      buf.Append(BuyerTin.TrimEnd());
      buf.Append('$');
      buf.Append(BuyerName.TrimEnd());
      buf.Append('$');
      buf.Append(Total.ToString(CultureInfo.InvariantCulture));
      buf.Append('$');
      buf.Append(AccDocType);
      return buf.ToString();
    }

    /// <summary>
    /// Returns null when fewer than six '$' separators are found; malformed date or amount text
    /// instead throws a FormatException from ParseExact or decimal.Parse. Each search starts just
    /// past the previous '$', and the last field takes the rest of the line, so any extra '$' ends
    /// up inside AccDocType.
    /// </summary>
    [ComVisible(false)]
    public static AccDocDraftListRow Parse(TaxServiceClient client, String line)
    {
      var res = new AccDocDraftListRow();
      String s;
      int start = 0;
      int end = line.IndexOf('$', start);
      if (end == -1)
        return null;
      res.Id = line.Substring(start, end - start);
      start = (end + 1);
      end = line.IndexOf('$', start);
      if (end == -1)
        return null;
      s = line.Substring(start, end - start);
      res.CreationDate = DateTime.ParseExact(s, "dd.MM.yyyy, HH:mm", CultureInfo.InvariantCulture);
      start = (end + 1);
      end = line.IndexOf('$', start);
      if (end == -1)
        return null;
      s = line.Substring(start, end - start);
      // An empty field, which ToString writes for a missing supply date, maps back to null.
      if (string.IsNullOrEmpty(s))
        res.SupplyDate = null;
      else
        res.SupplyDate = DateTime.ParseExact(s, "dd-MM-yyyy", CultureInfo.InvariantCulture);
      start = (end + 1);
      end = line.IndexOf('$', start);
      if (end == -1)
        return null;
      res.BuyerTin = line.Substring(start, end - start);
      start = (end + 1);
      end = line.IndexOf('$', start);
      if (end == -1)
        return null;
      res.BuyerName = line.Substring(start, end - start);
      start = (end + 1);
      end = line.IndexOf('$', start);
      if (end == -1)
        return null;
      s = line.Substring(start, end - start);
      // Parsed with the invariant culture to match ToString, so "15.5" reads as 15.5 on any
      // machine locale.
      res.Total = decimal.Parse(s, CultureInfo.InvariantCulture);
      start = end + 1;
      res.AccDocType = line.Substring(start);
      res.AccDocTypeName = DecodeAccDocType(client, res.AccDocType);
      return res;
    }

    /// <summary>
    /// String-coded counterpart of AccDocListRow.DecodeAccDocType for drafts. The three known codes
    /// give an Armenian label under hy and an empty string otherwise, and an unknown code is
    /// returned as is.
    /// </summary>
    [ComVisible(false)]
    public static string DecodeAccDocType(TaxServiceClient client, string AccDocType)
    {
      if (AccDocType == "DELIVERY_INVOICE_GOOD")
      {
        if (client.Language == TaxServiceLanguage.hy)
          return "Հաշիվ վավերագիր";
        else
          return "";
      }
      else if (AccDocType == "ACC_SERVICES")
      {
        if (client.Language == TaxServiceLanguage.hy)
          return "Ծառայությունների մատուցման հաշիվ վավերագիր";
        else
          return "";
      }
      else if (AccDocType == "TRANSPORT_DOCUMENT_GOOD")
      {
        if (client.Language == TaxServiceLanguage.hy)
          return "Տեղափոխման փաստաթուղթ";
        else
          return "";
      }
      else
        return AccDocType;
    }
  }

  /// <summary>
  /// Draft invoice row that round-trips through an eleven-field '$'-delimited line. Unlike
  /// AccDocDraftListRow, its ToString does not trim strings.
  /// </summary>
  [Guid("491DD2A0-C183-4E1F-97D5-6DF5B0908EB7")]
  [ClassInterface(ClassInterfaceType.AutoDual)]
  [ComVisible(true)]
  public class InvoiceDraftListRow
  {
    public DateTime CreationDate { get; set; }

    // $ is disallowed
    public string Id { get; set; }

    [ComVisible(false)]
    public DateTime? SupplyDate { get; set; }

    public DateTime SupplyDateValue
    {
      get { return SupplyDate ?? DateTime.MinValue; }
      set { SupplyDate = value; }
    }

    public bool SupplyDateHasValue
    {
      get { return SupplyDate.HasValue; }
    }

    public string BuyerName { get; set; }

    public string BuyerTin { get; set; }

    [ComVisible(false)]
    public decimal? TotalWithoutVat { get; set; }

    /// <summary>
    /// COM sees 0 when TotalWithoutVat is null, so TotalWithoutVatHasValue is the only way to tell
    /// a missing amount from a zero one. Setting the value always makes it non-null, and
    /// TotalVatValue follows the same rules.
    /// </summary>
    public decimal TotalWithoutVatValue
    {
      [return: MarshalAs(UnmanagedType.Currency)]
      get { return TotalWithoutVat ?? 0; }
      [param: MarshalAs(UnmanagedType.Currency)]
      set { TotalWithoutVat = value; }
    }

    public bool TotalWithoutVatHasValue
    {
      get { return TotalWithoutVat.HasValue; }
    }

    [ComVisible(false)]
    public decimal? TotalVat { get; set; }

    public decimal TotalVatValue
    {
      [return: MarshalAs(UnmanagedType.Currency)]
      get { return TotalVat ?? 0; }
      [param: MarshalAs(UnmanagedType.Currency)]
      set { TotalVat = value; }
    }

    public bool TotalVatHasValue
    {
      get { return TotalVat.HasValue; }
    }

    public string InvoiceType { get; set; }

    public string InvoiceTypeName { get; set; }

    public int Procedure { get; set; }

    public string ProcedureName { get; set; }

    public string AdditionalData { get; set; }

    /// <summary>
    /// Strings start empty and the amounts and supply date start null, so ToString on a new row
    /// writes empty fields for them; CreationDate defaults to the local current time.
    /// </summary>
    public InvoiceDraftListRow()
    {
      Id = "";
      BuyerName = "";
      BuyerTin = "";
      CreationDate = DateTime.Now;
      SupplyDate = null;
      TotalWithoutVat = null;
      TotalVat = null;
      InvoiceType = "";
      InvoiceTypeName = "";
      Procedure = 0;
      ProcedureName = "";
      AdditionalData = "";
    }

    /// <summary>
    /// Writes Id, BuyerName, BuyerTin, an always-empty field, Procedure, InvoiceType,
    /// TotalWithoutVat, TotalVat, CreationDate, SupplyDate and AdditionalData, joined by ten '$'.
    /// Parse depends on this exact order.
    /// </summary>
    public override string ToString()
    {
      System.Text.StringBuilder buf = new System.Text.StringBuilder();
      buf.Append(Id);
      buf.Append('$');
      buf.Append(BuyerName);
      buf.Append('$');
      buf.Append(BuyerTin);
      buf.Append('$');
      // The second '$' in a row produces the empty fourth field that Parse skips; removing it
      // would make Parse read Procedure from the wrong position.
      buf.Append('$');
      buf.Append(Procedure);
      buf.Append('$');
      buf.Append(InvoiceType);
      buf.Append('$');
      if (TotalWithoutVat.HasValue)
        buf.Append(TotalWithoutVat.Value.ToString(CultureInfo.InvariantCulture));
      buf.Append('$');
      if (TotalVat.HasValue)
        buf.Append(TotalVat.Value.ToString(CultureInfo.InvariantCulture));
      buf.Append('$');
      buf.Append(CreationDate.ToString("dd.MM.yyyy, HH:mm", CultureInfo.InvariantCulture));
      buf.Append('$');
      if (SupplyDate.HasValue)
        buf.Append(SupplyDate.Value.ToString("dd-MM-yyyy", CultureInfo.InvariantCulture));
      buf.Append('$');
      buf.Append(AdditionalData);
      return buf.ToString();
    }

    /// <summary>
    /// Returns null when fewer than ten '$' separators exist; bad Procedure, amount or date text
    /// throws instead. ProcedureName and InvoiceTypeName are not stored in the text and are
    /// recomputed here from the client's language. Only AdditionalData, the last field, may contain
    /// '$'.
    /// </summary>
    [ComVisible(false)]
    public static InvoiceDraftListRow Parse(TaxServiceClient client, String line)
    {
      var res = new InvoiceDraftListRow();
      int start = 0;
      int end = line.IndexOf('$', start);
      if (end == -1)
        return null;
      res.Id = line.Substring(start, end - start);
      start = end + 1;
      end = line.IndexOf('$', start);
      if (end == -1)
        return null;
      res.BuyerName = line.Substring(start, end - start);
      start = end + 1;
      end = line.IndexOf('$', start);
      if (end == -1)
        return null;
      res.BuyerTin = line.Substring(start, end - start);
      start = end + 1;
      // Skips the empty fourth field written by ToString without reading its content.
      end = line.IndexOf('$', start);
      if (end == -1)
        return null;
      start = end + 1;
      end = line.IndexOf('$', start);
      if (end == -1)
        return null;
      // Non-numeric Procedure text throws a FormatException rather than making Parse return null.
      res.Procedure = int.Parse(line.Substring(start, end - start));
      res.ProcedureName = InvoiceListRow.DecodeProcedure(client, res.Procedure);
      start = end + 1;
      end = line.IndexOf('$', start);
      if (end == -1)
        return null;
      res.InvoiceType = line.Substring(start, end - start);
      res.InvoiceTypeName = DecodeInvoiceType(client, res.InvoiceType);
      start = end + 1;
      end = line.IndexOf('$', start);
      if (end == -1)
        return null;
      // Empty amount text, which ToString writes for a null amount, maps back to null, so
      // TotalWithoutVatHasValue survives the round trip; TotalVat below is handled the same way.
      String s = line.Substring(start, end - start);
      if (String.IsNullOrEmpty(s))
        res.TotalWithoutVat = null;
      else
        res.TotalWithoutVat = decimal.Parse(s, CultureInfo.InvariantCulture);
      start = end + 1;
      end = line.IndexOf('$', start);
      if (end == -1)
        return null;
      s = line.Substring(start, end - start);
      if (String.IsNullOrEmpty(s))
        res.TotalVat = null;
      else
        res.TotalVat = decimal.Parse(s, CultureInfo.InvariantCulture);
      start = end + 1;
      end = line.IndexOf('$', start);
      if (end == -1)
        return null;
      s = line.Substring(start, end - start);
      res.CreationDate = DateTime.ParseExact(s, "dd.MM.yyyy, HH:mm", CultureInfo.InvariantCulture);
      start = end + 1;
      end = line.IndexOf('$', start);
      if (end == -1)
        return null;
      s = line.Substring(start, end - start);
      if (string.IsNullOrEmpty(s))
        res.SupplyDate = null;
      else
        res.SupplyDate = DateTime.ParseExact(s, "dd-MM-yyyy", CultureInfo.InvariantCulture);
      start = end + 1;
      res.AdditionalData = line.Substring(start);
      return res;
    }

    /// <summary>
    /// Maps GOODS, SERVICES and GOODS_EXCISE to an Armenian or English label according to the
    /// client language; any other code is returned unchanged.
    /// </summary>
    [ComVisible(false)]
    public static string DecodeInvoiceType(TaxServiceClient client, string InvoiceType)
    {
      if (InvoiceType == "GOODS")
      {
        if (client.Language == TaxServiceLanguage.hy)
          return "Ապրանքներ";
        else
          return "Goods";
      }
      else if (InvoiceType == "SERVICES")
      {
        if (client.Language == TaxServiceLanguage.hy)
          return "Ծառայություններ";
        else
          return "Services";
      }
      else if (InvoiceType == "GOODS_EXCISE")
      {
        if (client.Language == TaxServiceLanguage.hy)
          return "Ակցիզային ապրանքներ";
        else
          return "Excisable goods";
      }
      else
        return InvoiceType.ToString();
    }
  }
}
