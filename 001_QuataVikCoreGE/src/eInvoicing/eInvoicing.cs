/*
 * Wraps the SOAP client NtosServiceSoapClient and turns its DataTable and out-parameter results
 * into plain objects: Invoce with its Good lines, InvoicesResponseRow list rows and ServiceUser
 * rows. The eInvoicingClient constructor builds an HTTPS binding sized by
 * eWayBillsClientBufferSize and opens the inner client. Before most service calls, GetUserIdentity
 * may fill blank credentials from IdentityCallback and verifies them once through chek; UserId,
 * User and Password are then passed along. TIN and UnId lookups share three per-instance
 * dictionaries, and every caught exception is rethrown as ASException by
 * eInvoicingClientErrorHandler.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Collections.Generic;

using QuataVik.Core;
using QuataVik.Core.GE.eInvoicingGE;
using System.ServiceModel;
using System.ServiceModel.Channels;
using eInvoicing;
namespace eInvoicing
{
    /// <summary>
    /// One row from get_ser_users. user_name, ip and notes are null when the column is DBNull,
    /// unlike the other mappers here, which use empty strings.
    /// </summary>
    public class ServiceUser
    {
        public Int32 Id { get; set; }
        public String user_name { get; set; }
        public Int32 user_id { get; set; }
        public String ip { get; set; }
        public String notes { get; set; }

        public ServiceUser()
        {
        }
    }
    /// <summary>
    /// Invoice header with optional goods lines. GetInvoice fills it. StoreInvoice sends only
    /// OperationDate, SellerUnId, BuyerUnId and BSUserId from the header, plus each Good, and
    /// CorrectInvoice reads only CorrectionType.
    /// </summary>
    public class Invoce
    {
        public Int32 Id { get; set; }
        public String Series { get; set; }
        public Int32 Number { get; set; }
        public DateTime OperationDate { get; set; }
        public DateTime RegistrationDate { get; set; }
        public String OverheadNumber { get; set; }
        public DateTime OverheadDate { get; set; }
        public Int32 SellerUnId { get; set; }
        public String SellerTIN { get; set; }
        public String SellerName { get; set; }
        public Int32 BuyerUnId { get; set; }
        public String BuyerTIN { get; set; }
        public String BuyerName { get; set; }
        public Int32 Status { get; set; }
        public String SellerSeqNumber { get; set; }
        public String BuyerSeqNumber { get; set; }
        public Int32 CorrectionID { get; set; }
        public Int32 ReceiverUnId { get; set; }
        public String ReceiverTIN { get; set; }
        public String ReceiverName { get; set; }
        public Int32 CorrectionType { get; set; }
        public Int32 BSUserId { get; set; }
        public Int32 DeclarationStatus { get; set; }
        public List<Good> Goods { get; set; }
        /// <summary>Errors reported for the invoice; null when there are none.</summary>
        public List<string> Errors { get; set; }

        public Invoce()
        {
            // -1 is the default CorrectionID, the same default InvoicesResponseRow uses;
            // CorrectInvoice overwrites it with 0 before its call.
            this.CorrectionID = -1;
        }

        /// <summary>
        /// Builds a list row from the header. InvoiceID and InvoiceNumber keep the row's
        /// empty-string defaults when Id or Number is 0: Id 15 gives InvoiceID "15", while Id 0
        /// leaves "". Only the seller's name is copied, as OrgName.
        /// </summary>
        internal InvoicesResponseRow ConvertToResponseRow()
        {
            InvoicesResponseRow Result = new InvoicesResponseRow();
            Result.Id = this.Id;
            if (Result.Id != 0)
                Result.InvoiceID = Result.Id.ToString();

            Result.Series = this.Series;
            Result.Number = this.Number;
            if (Result.Number != 0)
                Result.InvoiceNumber = Result.Number.ToString();

            Result.OperationDate = this.OperationDate;
            Result.RegistrationDate = this.RegistrationDate;
            Result.Status = this.Status;
            Result.SellerSeqNumber = this.SellerSeqNumber;
            Result.SUserId = this.BSUserId;
            Result.CorrectionID = this.CorrectionID;
            Result.OrgName = this.SellerName;

            return Result;
        }
    }
    /// <summary>
    /// One goods line. The constructor's WayBillId -1 and ExciseId 0 match what GetInvoice assigns
    /// when those columns are DBNull. StoreInvoice does not send WayBillId or sVATAmount.
    /// </summary>
    public class Good
    {
        public Int64 Id { get; set; }
        public String Name { get; set; }
        public String Unit { get; set; }
        public decimal Quantity { get; set; }
        public decimal Amount { get; set; }
        public decimal VATAmount { get; set; }
        public decimal ExciseAmount { get; set; }
        public Int32 ExciseId { get; set; }
        public decimal sVATAmount { get; set; }
        public Int32 WayBillId { get; set; }

        public Good()
        {
            Name = "";
            Unit = "";
            VATAmount = 0M;
            ExciseId = 0;
            WayBillId = -1;
        }
    }

    /// <summary>
    /// Filter passed field by field to get_seller_invoices and get_buyer_invoices. String filters
    /// default to empty rather than null; the four dates stay at default(DateTime) unless set.
    /// </summary>
    public class InvoicesRequest
    {
        public DateTime DateStart { get; set; }
        public DateTime DateEnd { get; set; }
        public DateTime OperationDateStart { get; set; }
        public DateTime OperationDateEnd { get; set; }
        public String InvoiceNumber { get; set; }
        public String SaIdentNumber { get; set; }
        public String BuyerName { get; set; }
        public String DeclarationNumber { get; set; }

        public InvoicesRequest()
        {
            InvoiceNumber = string.Empty;
            SaIdentNumber = string.Empty;
            BuyerName = string.Empty;
            DeclarationNumber = string.Empty;
        }
    }

    /// <summary>
    /// List row for invoice queries, filled by GetSellerInvoices, GetBuyerInvoices or
    /// Invoce.ConvertToResponseRow. The constructor makes the string fields empty and CorrectionID
    /// -1, so fields not assigned later keep those values instead of null.
    /// </summary>
    public class InvoicesResponseRow : QuataVik.Core.IMatchedUpdateKey
    {
        public Boolean IsImportedToOurSystemFromRS { get; set; }
        public Int32 Id { get; set; }
        public String InvoiceID { get; set; }
        public String Series { get; set; }
        public Int32 Number { get; set; }
        public String InvoiceNumber { get; set; }
        public DateTime OperationDate { get; set; }
        public DateTime RegistrationDate { get; set; }
        public Int32 Status { get; set; }
        public String StatusCaption { get; set; }
        public String SellerSeqNumber { get; set; }
        public Int32 SUserId { get; set; }
        public Int32 CorrectionID { get; set; }
        public bool WasRefused { get; set; }
        public String OrgName { get; set; }
        public String Notes { get; set; }
        public String DocMosNosS { get; set; }
        public String saIdentNo { get; set; }
        public decimal FullAmount { get; set; }
        /// <summary>
        /// Stays null when AGREE_DATE is DBNull in the query results.
        /// </summary>
        public DateTime? AgreemDate { get; set; }

        public InvoicesResponseRow()
        {
            IsImportedToOurSystemFromRS = false;
            InvoiceID = "";
            Series = "";
            InvoiceNumber = "";
            StatusCaption = "";
            SellerSeqNumber = "";
            CorrectionID = -1;
            OrgName = "";
            Notes = "";
            DocMosNosS = "";
            saIdentNo = "";
            FullAmount = 0;
        }

        /// <summary>
        /// Matches by Id only. The key must be a boxed Int32: any other type throws
        /// InvalidCastException, and a null key throws NullReferenceException.
        /// </summary>
        public bool Matched(object key)
        {
            return (Int32)key == Id;
        }
    }
}

namespace QuataVik.Core.GE
{
    /// <summary>
    /// Per-instance session holding the opened inner client, the credentials with their check
    /// state, and the TIN and UnId caches. Dispose it through IDisposable to close the inner
    /// client.
    /// </summary>
    public class eInvoicingClient : IDisposable
    {

        /// <summary>
        /// Created and opened by InitInnerClient, which every constructor calls.
        /// </summary>
        private NtosServiceSoapClient InnerClient = null;
        private bool disposed = false;

        private string mUser = "";
        private string mPassword = "";
        /// <summary>
        /// mUserChecked, user_id and sua are reset together by InitInnerClient and by the User and
        /// Password setters; only chek in CheckServiceUser fills user_id and sua.
        /// </summary>
        private bool mUserChecked = false;
        private int user_id = -1;
        private int sua = -1;
        /// <summary>
        /// Optional. GetUserIdentity asks it for credentials only while User is blank.
        /// </summary>
        RSIdentityCallback IdentityCallback;
        /// <summary>
        /// The three caches are created together on the first lookup by GetUnIdFromTIN or
        /// GetTINFromUnId, so a null Tin2UnIid means none exist yet. They last for the client's
        /// lifetime and are not cleared when User changes.
        /// </summary>
        private Dictionary<string, int> Tin2UnIid;
        private Dictionary<int, string> UnId2tin;
        private Dictionary<int, string> UnId2Name;

        /// <summary>
        /// Uses the Small buffer of 65536 bytes and no identity callback.
        /// </summary>
        public eInvoicingClient()
        {
            InitInnerClient(eWayBillsClientBufferSize.Small);
            IdentityCallback = null;
        }

        public eInvoicingClient(eWayBillsClientBufferSize BufferSize)
        {
            InitInnerClient(BufferSize);
            IdentityCallback = null;
        }

        /// <summary>
        /// The callback is stored before InitInnerClient runs, and InitInnerClient does not touch
        /// it.
        /// </summary>
        public eInvoicingClient(eWayBillsClientBufferSize BufferSize, RSIdentityCallback IdentityCallback)
        {
            this.IdentityCallback = IdentityCallback;
            InitInnerClient(BufferSize);
        }

        /// <summary>
        /// Sets one-minute open, close and send timeouts and a ten-minute receive timeout, then
        /// opens the client. Credentials are cleared here, so User and Password must be set after
        /// construction or come from the callback.
        /// </summary>
        private void InitInnerClient(eWayBillsClientBufferSize BufferSize)
        {
            BasicHttpBinding Binding = new BasicHttpBinding { Name = "GateSoap", CloseTimeout = new TimeSpan(0, 1, 0), OpenTimeout = new TimeSpan(0, 1, 0), ReceiveTimeout = new TimeSpan(0, 10, 0), SendTimeout = new TimeSpan(0, 1, 0), AllowCookies = false, BypassProxyOnLocal = false, HostNameComparisonMode = HostNameComparisonMode.StrongWildcard, MessageEncoding = WSMessageEncoding.Text, TextEncoding = new System.Text.UTF8Encoding(), TransferMode = TransferMode.Buffered, UseDefaultWebProxy = true };

            // Sets the largest reply accepted; a value outside these three cases keeps the
            // binding's default.
            switch (BufferSize)
            {
                case eWayBillsClientBufferSize.Small:
                    Binding.MaxReceivedMessageSize = 65536;
                    break;
                case eWayBillsClientBufferSize.Medium:
                    Binding.MaxReceivedMessageSize = 500000;
                    break;
                case eWayBillsClientBufferSize.Big:
                    Binding.MaxReceivedMessageSize = 5000000;
                    break;
            }
            // In buffered transfer mode WCF requires MaxBufferSize to equal
            // MaxReceivedMessageSize. For Medium, both are 500000 and the pool is 500000 * 8 =
            // 4000000 bytes.
            Binding.MaxBufferSize = Convert.ToInt32(Binding.MaxReceivedMessageSize);
            Binding.MaxBufferPoolSize = Binding.MaxReceivedMessageSize * 8;
            // These reader quotas apply whatever the buffer size, so a reply with a string over
            // 8192 characters or nesting deeper than 32 fails to deserialize even with Big.
            Binding.ReaderQuotas.MaxDepth = 32;
            Binding.ReaderQuotas.MaxStringContentLength = 8192;
            Binding.ReaderQuotas.MaxArrayLength = 16384;
            Binding.ReaderQuotas.MaxBytesPerRead = 4096;
            Binding.ReaderQuotas.MaxNameTableCharCount = 16384;
            Binding.Security = new BasicHttpSecurity();
            // Transport mode sends over HTTPS, so the endpoint address must use the https scheme.
            Binding.Security.Mode = BasicHttpSecurityMode.Transport;

            System.ServiceModel.EndpointAddress EndPoint = new System.ServiceModel.EndpointAddress("https://www.revenue.mof.ge/ntosservice/ntosservice.asmx");

            InnerClient = new NtosServiceSoapClient(Binding, EndPoint);

            mUserChecked = false;
            mUser = "";
            mPassword = "";
            user_id = -1;
            sua = -1;
            // The client is opened here, so Dispose only has to close one that is in the Opened
            // state.
            InnerClient.Open();
        }

        /// <summary>
        /// Explicit implementation: reachable only through an IDisposable reference or a using
        /// statement.
        /// </summary>
        void IDisposable.Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The finalizer path passes false, so the inner client, itself a managed object, is left
        /// alone.
        /// </summary>
        ~eInvoicingClient()
        {
            Dispose(false);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                if (disposing)
                {
                    // Close runs only on an Opened client; one in any other state, such as
                    // Faulted, is left as is. The disposed flag makes repeat calls do nothing.
                    if (InnerClient.State == CommunicationState.Opened)
                        InnerClient.Close();
                }
                disposed = true;
            }
        }

        public string User
        {
            get
            {
                return mUser;
            }
            // Changing the user or the password drops the earlier check, so the next
            // GetUserIdentity calls chek again.
            set
            {
                mUserChecked = false;
                user_id = -1;
                sua = -1;
                mUser = value;
            }
        }

        public string Password
        {
            get
            {
                return mPassword;
            }
            set
            {
                mUserChecked = false;
                user_id = -1;
                sua = -1;
                mPassword = value;
            }
        }

        /// <summary>
        /// Stays -1 until a chek call has filled it.
        /// </summary>
        public int UserId
        {
            get
            {
                return user_id;
            }
        }


        /// <summary>
        /// Runs before most service calls. If User is blank and a callback exists, the callback
        /// fills User and Password by ref. Then, with a non-blank User, chek runs only if these
        /// credentials have not yet passed it. A failed check leaves mUserChecked false, so the
        /// next call tries again.
        /// </summary>
        public void GetUserIdentity()
        {
            if (string.IsNullOrWhiteSpace(mUser) && IdentityCallback != null)
                IdentityCallback(ref mUser, ref mPassword);
            if (!string.IsNullOrWhiteSpace(mUser))
                if (!mUserChecked)
                    CheckServiceUser();
        }

        /// <summary>
        /// Can also be called directly. A true result is kept in mUserChecked and skips later
        /// checks until the credentials change.
        /// </summary>
        public bool CheckServiceUser()
        {
            try
            {
                // chek writes user_id by ref and sua as an out value, straight into the fields.
                mUserChecked = InnerClient.chek(User, Password, ref this.user_id, out this.sua);
                return mUserChecked;
            }
            catch (Exception ex)
            {
                eInvoicingClientErrorHandler(ex);
                return false;
            }
        }

        public Int32 GetUnIdFromTIN(string TIN)
        {
            string Name = "";
            return GetUnIdFromTIN(TIN, ref Name);
        }

        /// <summary>
        /// Resolves a TIN to its UnId and sets Name, either from the cache or from
        /// get_un_id_from_tin.
        /// </summary>
        public Int32 GetUnIdFromTIN(string TIN, ref string Name)
        {
            if (Tin2UnIid == null)
            {
                Tin2UnIid = new Dictionary<string, int>();
                UnId2tin = new Dictionary<int, string>();
                UnId2Name = new Dictionary<int, string>();
            }
            // Keys are compared exactly, so the same TIN with extra spaces or a different case is
            // a separate cache entry and another service call.
            if (Tin2UnIid.ContainsKey(TIN))
            {
                int res = Tin2UnIid[TIN];
                Name = UnId2Name[res];
                return res;
            }
            else
                try
                {
                    GetUserIdentity();
                    // The result is cached even if it is not a valid id, and an id that is
                    // already cached under another TIN is mapped to this TIN instead.
                    int resId = InnerClient.get_un_id_from_tin(out Name, this.UserId, TIN, this.User, this.Password);
                    UnId2Name[resId] = Name;
                    UnId2tin[resId] = TIN;
                    Tin2UnIid.Add(TIN, resId);
                    return resId;
                }
                catch (Exception ex)
                {
                    eInvoicingClientErrorHandler(ex);
                    return -1;
                }
        }

        public string GetTINFromUnId(Int32 UnID)
        {
            string Name = "";
            return GetTINFromUnId(UnID, ref Name);
        }

        /// <summary>
        /// A cache hit needs no service call. A miss calls get_tin_from_un_id and caches the answer
        /// in all three dictionaries only when the TIN is not blank, so a blank reply is asked for
        /// again next time.
        /// </summary>
        public string GetTINFromUnId(Int32 UnID, ref string Name)
        {
            if (Tin2UnIid == null)
            {
                Tin2UnIid = new Dictionary<string, int>();
                UnId2tin = new Dictionary<int, string>();
                UnId2Name = new Dictionary<int, string>();
            }
            if (UnId2tin.ContainsKey(UnID))
            {
                Name = UnId2Name[UnID];
                return UnId2tin[UnID];
            }
            else
                try
                {
                    GetUserIdentity();
                    string res = InnerClient.get_tin_from_un_id(out Name, this.UserId, UnID, this.User, this.Password);
                    if (!string.IsNullOrWhiteSpace(res))
                    {
                        UnId2Name.Add(UnID, Name);
                        UnId2tin.Add(UnID, res);
                        // If this TIN is already cached under a different UnId, Add throws
                        // ArgumentException, which reaches the caller as ASException.
                        Tin2UnIid.Add(res, UnID);
                    }
                    return res;
                }
                catch (Exception ex)
                {
                    eInvoicingClientErrorHandler(ex);
                    return null;
                }
        }

        /// <summary>
        /// Returns the checked user's UnId from get_un_id_from_user_id. It is not cached, so each
        /// call, including each invoice list query, reaches the service.
        /// </summary>
        public Int32 GetUnId()
        {
            try
            {
                GetUserIdentity();
                return InnerClient.get_un_id_from_user_id(this.UserId, this.User, this.Password);
            }
            catch (Exception ex)
            {
                eInvoicingClientErrorHandler(ex);
                return -1;
            }
        }

        /// <summary>
        /// Uses the master credentials passed in rather than User and Password, and does not run
        /// GetUserIdentity; the service call writes UserID as an out value.
        /// </summary>
        public List<ServiceUser> GetServiceUsers(string MasterUser, string MasterPassword, ref Int32 UserID)
        {
            try
            {
                DataTable dt = InnerClient.get_ser_users(out UserID, MasterUser, MasterPassword);
                List<ServiceUser> Ret = new List<ServiceUser>();
                foreach (DataRow row in dt.Rows)
                {
                    ServiceUser u = new ServiceUser();
                    u.Id = Convert.ToInt32(row["Id"]);
                    u.user_name = Convert.IsDBNull(row["user_name"]) ? null : Convert.ToString(row["user_name"]);
                    u.user_id = Convert.ToInt32(row["user_id"]);
                    u.ip = Convert.IsDBNull(row["ip"]) ? null : Convert.ToString(row["ip"]);
                    u.notes = Convert.IsDBNull(row["notes"]) ? null : Convert.ToString(row["notes"]);
                    Ret.Add(u);
                }
                return Ret;
            }
            catch (Exception ex)
            {
                eInvoicingClientErrorHandler(ex);
                return null;
            }
        }

        /// <summary>
        /// Loads one invoice header and returns null when get_invoice returns false. With
        /// LoadGoods, a second call fetches the goods lines; otherwise Goods stays null. With
        /// DecodeTINs, each non-zero party UnId becomes a TIN and name through the cache, costing
        /// at most one service call each.
        /// </summary>
        public Invoce GetInvoice(Int32 InvoiceId, bool LoadGoods = false, bool DecodeTINs = false)
        {
            try
            {
                GetUserIdentity();

                string f_series;
                Int32 f_number, SellerUnId, BuyerUnId, BSUserId, Status, ReceiverUnId, CorrectionType, sDeclStatus, CorrectionID;
                DateTime dfBegin, RegDate, OverheadDate;
                String OverheadNo, seq_num_s, seq_num_b;

                if (InnerClient.get_invoice(out f_series, out f_number, out dfBegin, out RegDate, out SellerUnId, out BuyerUnId, out OverheadNo, out OverheadDate, out Status, out seq_num_s, out seq_num_b, out CorrectionID, out ReceiverUnId, out CorrectionType, out BSUserId, out sDeclStatus, this.UserId, InvoiceId, User, Password))
                {
                    Invoce Result = new Invoce();
                    Result.Series = f_series;
                    Result.Number = f_number;
                    Result.OperationDate = dfBegin;
                    Result.RegistrationDate = RegDate;
                    Result.SellerUnId = SellerUnId;
                    Result.BuyerUnId = BuyerUnId;
                    Result.OverheadNumber = OverheadNo;
                    Result.OverheadDate = OverheadDate;
                    Result.Status = Status;
                    Result.SellerSeqNumber = seq_num_s;
                    Result.BuyerSeqNumber = seq_num_b;
                    Result.BSUserId = BSUserId;
                    Result.CorrectionID = CorrectionID;
                    Result.ReceiverUnId = ReceiverUnId;
                    Result.CorrectionType = CorrectionType;
                    Result.DeclarationStatus = sDeclStatus;
                    if (LoadGoods)
                    {
                        DataTable dt = InnerClient.get_invoice_desc(this.UserId, InvoiceId, User, Password);
                        Result.Goods = new List<Good>();
                        foreach (DataRow row in dt.Rows)
                        {
                            Good g = new Good();
                            g.Id = Convert.ToInt64(row["Id"]);
                            g.Name = Convert.IsDBNull(row["goods"]) ? "" : Convert.ToString(row["goods"]);
                            g.Unit = Convert.IsDBNull(row["g_unit"]) ? "" : Convert.ToString(row["g_unit"]);
                            g.Quantity = Convert.IsDBNull(row["g_number"]) ? 0 : Convert.ToDecimal(row["g_number"]);
                            g.Amount = Convert.IsDBNull(row["full_amount"]) ? 0 : Convert.ToDecimal(row["full_amount"]);
                            g.VATAmount = Convert.IsDBNull(row["drg_amount"]) ? 0 : Convert.ToDecimal(row["drg_amount"]);
                            g.ExciseAmount = Convert.IsDBNull(row["aqcizi_amount"]) ? 0 : Convert.ToDecimal(row["aqcizi_amount"]);
                            g.ExciseId = Convert.IsDBNull(row["akcis_id"]) ? 0 : Convert.ToInt32(row["akcis_id"]);
                            // A DBNull waybill_id becomes -1, the same default as Good's
                            // constructor.
                            g.WayBillId = Convert.IsDBNull(row["waybill_id"]) ? -1 : Convert.ToInt32(row["waybill_id"]);
                            Result.Goods.Add(g);
                        }
                    }
                    if (DecodeTINs)
                    {
                        // A zero UnId is skipped, leaving that party's TIN and name null.
                        if (Result.SellerUnId != 0)
                        {
                            // Name starts as null, since nothing has set it yet, and the lookup
                            // overwrites it.
                            string Name = Result.SellerName;
                            Result.SellerTIN = GetTINFromUnId(Result.SellerUnId, ref Name);
                            Result.SellerName = Name;
                        }
                        if (Result.BuyerUnId != 0)
                        {
                            string Name = Result.BuyerName;
                            Result.BuyerTIN = GetTINFromUnId(Result.BuyerUnId, ref Name);
                            Result.BuyerName = Name;
                        }
                        if (Result.ReceiverUnId != 0)
                        {
                            string Name = Result.ReceiverName;
                            Result.ReceiverTIN = GetTINFromUnId(Result.ReceiverUnId, ref Name);
                            Result.ReceiverName = Name;
                        }
                    }

                    // get_invoice does not return the id, so the requested id is stored last.
                    Result.Id = InvoiceId;

                    return Result;
                }

                return null;
            }
            catch (Exception ex)
            {
                eInvoicingClientErrorHandler(ex);
                return null;
            }
        }

        /// <summary>
        /// Saves the header with save_invoice, then each Good with save_invoice_desc, writing the
        /// new ids back into the invoice and its goods. Returns Successed on success, Failed when
        /// the header save returns false, or GoodsFailed at the first goods line that fails.
        /// </summary>
        public InvoiceStoreStatus StoreInvoice(Invoce invoice, bool DecodeTINs)
        {
            try
            {
                GetUserIdentity();

                // The header is always sent with id 0, and the id the service returns replaces it.
                invoice.Id = 0;

                // Blank TINs are skipped, so any UnIds already set on the invoice are kept.
                if (DecodeTINs)
                {
                    if (!string.IsNullOrWhiteSpace(invoice.SellerTIN))
                        invoice.SellerUnId = this.GetUnIdFromTIN(invoice.SellerTIN);
                    if (!string.IsNullOrWhiteSpace(invoice.BuyerTIN))
                        invoice.BuyerUnId = this.GetUnIdFromTIN(invoice.BuyerTIN);
                }

                Int32 InvId = invoice.Id;

                // The overhead number is always sent empty and the overhead date as today,
                // whatever the invoice holds.
                if (InnerClient.save_invoice(UserId, ref InvId, invoice.OperationDate, invoice.SellerUnId, invoice.BuyerUnId, "", DateTime.Today, invoice.BSUserId, User, Password))
                {
                    invoice.Id = InvId;

                    // With a null Goods list, only the header is saved.
                    if (invoice.Goods != null)
                    {
                        Int64 GoodsId;
                        foreach (Good g in invoice.Goods)
                        {
                            GoodsId = g.Id;
                            // On a failure, the earlier lines have been saved and keep their new
                            // ids, while this line and the later ones keep their old ids.
                            if (!InnerClient.save_invoice_desc(UserId, ref GoodsId, User, Password, invoice.Id, g.Name, g.Unit, g.Quantity, g.Amount, g.VATAmount, g.ExciseAmount, g.ExciseId))
                                return InvoiceStoreStatus.GoodsFailed;
                            g.Id = GoodsId;
                        }
                    }

                    return InvoiceStoreStatus.Successed;
                }
                return InvoiceStoreStatus.Failed;
            }
            catch (Exception ex)
            {
                eInvoicingClientErrorHandler(ex);
                return InvoiceStoreStatus.Failed;
            }
        }

        /// <summary>
        /// Calls k_invoice for InvoiceId with Invoice.CorrectionType; no other field of Invoice is
        /// sent.
        /// </summary>
        public InvoiceStoreStatus CorrectInvoice(Int32 InvoiceId, Invoce Invoice)
        {
            try
            {
                GetUserIdentity();

                // Reset to 0, so after a failed call CorrectionID reads 0 rather than the -1
                // default.
                Invoice.CorrectionID = 0;
                Int32 NewId;
                if (InnerClient.k_invoice(out NewId, this.UserId, InvoiceId, Invoice.CorrectionType, User, Password))
                {
                    Invoice.CorrectionID = NewId;
                    return InvoiceStoreStatus.Successed;
                }
                else
                    return InvoiceStoreStatus.Failed;
            }
            catch (Exception ex)
            {
                eInvoicingClientErrorHandler(ex);
                return InvoiceStoreStatus.Failed;
            }
        }

        public bool ChangeInvoiceStatus(Int32 InvoiceId, InvoiceStatus status)
        {
            try
            {
                GetUserIdentity();
                // The enum is sent as its int value.
                return InnerClient.change_invoice_status(UserId, InvoiceId, (int)status, User, Password);
            }
            catch (Exception ex)
            {
                eInvoicingClientErrorHandler(ex);
                return false;
            }
        }

        /// <summary>
        /// Lists invoices through get_seller_invoices for the caller's own UnId from GetUnId,
        /// passing every request filter unchanged.
        /// </summary>
        public List<InvoicesResponseRow> GetSellerInvoices(InvoicesRequest request)
        {
            try
            {
                GetUserIdentity();
                Int32 SellerUnId = GetUnId();
                DataTable dt = InnerClient.get_seller_invoices(UserId, SellerUnId, request.DateStart, request.DateEnd, request.OperationDateStart, request.OperationDateEnd, request.InvoiceNumber, request.SaIdentNumber, request.BuyerName, request.DeclarationNumber, User, Password);
                List<InvoicesResponseRow> Res = new List<InvoicesResponseRow>();
                foreach (DataRow row in dt.Rows)
                {
                    InvoicesResponseRow i = new InvoicesResponseRow();
                    i.Id = Convert.ToInt32(row["Id"]);
                    i.InvoiceID = i.Id.ToString();
                    i.Series = Convert.IsDBNull(row["f_series"]) ? "" : Convert.ToString(row["f_series"]);
                    i.Number = Convert.IsDBNull(row["f_number"]) ? 0 : Convert.ToInt32(row["f_number"]);
                    i.InvoiceNumber = i.Number == 0 ? "" : i.Number.ToString();
                    // Id, operation_dt, reg_dt, status, s_user_id, k_id and was_ref are read
                    // without a DBNull test, so a DBNull in any of them fails the whole call with
                    // ASException.
                    i.OperationDate = Convert.ToDateTime(row["operation_dt"]);
                    i.RegistrationDate = Convert.ToDateTime(row["reg_dt"]);
                    i.Status = Convert.ToInt32(row["status"]);
                    i.SellerSeqNumber = Convert.IsDBNull(row["seq_num_s"]) ? "" : Convert.ToString(row["seq_num_s"]);
                    i.SUserId = Convert.ToInt32(row["s_user_id"]);
                    i.CorrectionID = Convert.ToInt32(row["k_id"]);
                    // Only a value of 1 counts as refused; 0 or any other number gives false.
                    i.WasRefused = (Convert.ToInt32(row["was_ref"]) == 1);
                    i.OrgName = Convert.IsDBNull(row["org_name"]) ? "" : Convert.ToString(row["org_name"]);
                    i.Notes = Convert.IsDBNull(row["notes"]) ? "" : Convert.ToString(row["notes"]);
                    i.DocMosNosS = Convert.IsDBNull(row["DOC_MOS_NOM_S"]) ? "" : Convert.ToString(row["DOC_MOS_NOM_S"]);
                    i.saIdentNo = Convert.IsDBNull(row["SA_IDENT_NO"]) ? "" : Convert.ToString(row["SA_IDENT_NO"]);
                    // TANXA is turned into a string and parsed back with the current culture, so
                    // 125.50 gives 125.50M. A value that does not parse fails the call.
                    i.FullAmount = Convert.IsDBNull(row["TANXA"]) ? 0 : decimal.Parse(Convert.ToString(row["TANXA"]));
                    if (!Convert.IsDBNull(row["AGREE_DATE"]))
                        i.AgreemDate = Convert.ToDateTime(row["AGREE_DATE"]);

                    Res.Add(i);
                }
                return Res;
            }
            catch (Exception ex)
            {
                eInvoicingClientErrorHandler(ex);
                return null;
            }
        }

        /// <summary>
        /// Same mapping as GetSellerInvoices, but over get_buyer_invoices, and without seq_num_s
        /// and DOC_MOS_NOM_S, so SellerSeqNumber and DocMosNosS keep their empty defaults. The
        /// caller's own UnId from GetUnId is passed in the same position.
        /// </summary>
        public List<InvoicesResponseRow> GetBuyerInvoices(InvoicesRequest request)
        {
            try
            {
                GetUserIdentity();
                Int32 SellerUnId = GetUnId();
                DataTable dt = InnerClient.get_buyer_invoices(UserId, SellerUnId, request.DateStart, request.DateEnd, request.OperationDateStart, request.OperationDateEnd, request.InvoiceNumber, request.SaIdentNumber, request.BuyerName, request.DeclarationNumber, User, Password);
                List<InvoicesResponseRow> Res = new List<InvoicesResponseRow>();
                foreach (DataRow row in dt.Rows)
                {
                    InvoicesResponseRow i = new InvoicesResponseRow();
                    i.Id = Convert.ToInt32(row["Id"]);
                    i.InvoiceID = i.Id.ToString();
                    i.Series = Convert.IsDBNull(row["f_series"]) ? "" : Convert.ToString(row["f_series"]);
                    i.Number = Convert.IsDBNull(row["f_number"]) ? 0 : Convert.ToInt32(row["f_number"]);
                    i.InvoiceNumber = i.Number == 0 ? "" : i.Number.ToString();
                    i.OperationDate = Convert.ToDateTime(row["operation_dt"]);
                    i.RegistrationDate = Convert.ToDateTime(row["reg_dt"]);
                    i.Status = Convert.ToInt32(row["status"]);
                    i.SUserId = Convert.ToInt32(row["s_user_id"]);
                    i.CorrectionID = Convert.ToInt32(row["k_id"]);
                    i.WasRefused = (Convert.ToInt32(row["was_ref"]) == 1);
                    i.OrgName = Convert.IsDBNull(row["org_name"]) ? "" : Convert.ToString(row["org_name"]);
                    i.Notes = Convert.IsDBNull(row["notes"]) ? "" : Convert.ToString(row["notes"]);
                    i.saIdentNo = Convert.IsDBNull(row["SA_IDENT_NO"]) ? "" : Convert.ToString(row["SA_IDENT_NO"]);
                    i.FullAmount = Convert.IsDBNull(row["TANXA"]) ? 0 : decimal.Parse(Convert.ToString(row["TANXA"]));
                    if (!Convert.IsDBNull(row["AGREE_DATE"]))
                        i.AgreemDate = Convert.ToDateTime(row["AGREE_DATE"]);

                    Res.Add(i);
                }
                return Res;
            }
            catch (Exception ex)
            {
                eInvoicingClientErrorHandler(ex);
                return null;
            }
        }

        /// <summary>
        /// Always throws. An EndpointNotFoundException becomes an ASException with the
        /// IBEndpointNotFound resource text; anything else becomes an ASException carrying only the
        /// original message. Service and mapping errors therefore reach callers as ASException.
        /// </summary>
        private void eInvoicingClientErrorHandler(Exception ex)
        {
            if (ex is EndpointNotFoundException)
                throw new ASException(QuataVik.Core.Resources.IBEndpointNotFound);
            else
                throw new ASException(ex.Message);
        }
    }
}
