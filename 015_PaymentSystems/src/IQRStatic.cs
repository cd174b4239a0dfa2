namespace PaymentSystems
{
    /// <summary>
    /// A client whose fixed QR code is scanned by the buyer; the payments are looked up and updated
    /// afterwards.
    /// </summary>
    public interface IQRStatic
    {
        object GetTransactions(object request);

        object GetTransactions(int page = 0, int count = 0, string state = "",
                string externalId = "", string orderDateTo = "", string orderDataFrom = "",
                decimal amountFrom = 0, decimal amountTo = 0, bool useInitialAmount = false);

        object GetTransactionById(int transactionId);

        object TransactionUpdate(int transactionId, object request);
    }
}
