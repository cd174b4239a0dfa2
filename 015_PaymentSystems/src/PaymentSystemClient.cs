/*
 * Abstract base for the QR payment clients. It keeps the merchant id, token, amount, payment id
 * and QR type set at construction. Every operation gets a default that returns null or false, so a
 * subclass overrides only what its service supports. CheckConnection is the only abstract member,
 * and each subclass must implement it.
 */
namespace PaymentSystems
{
    public abstract class PaymentSystemClient : IQRDynamic, IQRStatic
    {
        protected string _merchantId;
        protected string _token;
        protected decimal _amount;

        public abstract bool CheckConnection(params object[] obj);

        /// <summary>
        /// Subclasses can set this, so a client can record an id the service issues after
        /// construction.
        /// </summary>
        public string PaymentId { get; protected set; }

        public DataTpyes.NonCashQRPaymentTypes QRPaymentType { get; protected set; }

        protected PaymentSystemClient(string merchantId = "", string token = "", decimal amount = 0, string paymentId = "", DataTpyes.NonCashQRPaymentTypes qrPaymentType = DataTpyes.NonCashQRPaymentTypes.DynamicQR)
        {
            _merchantId = merchantId;
            _token = token;
            _amount = amount;
            PaymentId = paymentId;
            QRPaymentType = qrPaymentType;
        }

        /// <summary>
        /// Clients that do not override these return null, or false from PaymentConfirmed, so a
        /// null result can mean the operation is unsupported rather than that it found nothing.
        /// </summary>
        public virtual string GetQRUri()
        {
            return null;
        }

        public virtual string CreateTransaction(string buyerId)
        {
            return null;
        }

        public virtual bool PaymentConfirmed()
        {
            return false;
        }

        public virtual object TransactionUpdate(int transactionId, object request)
        {
            return null;
        }

        public virtual object GetTransactions(object request)
        {
            return null;
        }

        public virtual object GetTransactions(int page = 0, int count = 0, string state = "",
                string externalId = "", string orderDateTo = "", string orderDataFrom = "",
                decimal amountFrom = 0, decimal amountTo = 0, bool useInitialAmount = false)
        {
            return null;
        }

        public virtual object GetTransactionById(int transactionId)
        {
            return null;
        }
    }
}
