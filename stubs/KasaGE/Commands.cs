// Stand-in for KasaGE.Commands (KasaGE, Datecs DP-25 fiscal printer library): the arguments of the receipt commands.
namespace KasaGE.Commands
{
    public enum ReceiptType { FiscalReceipt, ReturnReceipt }

    public enum TaxCode { ReducedVAT, StandartVAT, ZeroVAT }

    public enum DiscountType { Percent }

    public enum PaymentMode { Cash, Credit1 }
}
