namespace PaymentSystems
{
    /// <summary>
    /// A client that draws a QR code for one payment and checks whether it was paid.
    /// </summary>
    public interface IQRDynamic
    {
        string GetQRUri();

        bool PaymentConfirmed();
    }
}
