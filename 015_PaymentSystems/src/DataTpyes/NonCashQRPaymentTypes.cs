namespace PaymentSystems.DataTpyes
{
    /// <summary>
    /// DynamicQR: a QR code is drawn for each payment and the payment is checked by its id.
    /// StaticQR: the merchant's fixed QR code is scanned and the payments are looked up afterwards.
    /// </summary>
    public enum NonCashQRPaymentTypes
    {
        DynamicQR,
        StaticQR
    }
}
