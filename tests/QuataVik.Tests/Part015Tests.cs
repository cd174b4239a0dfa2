/*
 * Runs each payment client, Idram with dynamic and static QR, Telcell, PayX and InecoPay, against
 * local service stubs shared through one Services fixture. A test builds a client with the
 * fixture's key or a wrong one and calls it. Between two calls, the fixture's Pay marks an order
 * or payment as paid, so the same check is seen first unpaid and then paid. Error answers surface
 * as PaymentSystemException with a prefix naming the service. Each test uses its own order ids
 * because the fixture, with every payment recorded on it, lasts for the whole class.
 */
using System;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using PaymentServers;
using PaymentSystems.Exceptions;
using PaymentSystems.IdramClient;
using PaymentSystems.InecoPayClient;
using PaymentSystems.PayXClient;
using PaymentSystems.TelcellClient;
using Xunit;

namespace QuataVik.Tests
{
    /// <summary>
    /// Part 015: the payment clients, each against the stand-in of its service (stubs/PaymentServers) on
    /// 127.0.0.1:47015 (the test project's app.config points the clients' addresses there).
    /// </summary>
    public class Part015Tests : IClassFixture<Part015Tests.Services>
    {
        /// <summary>
        /// The key the fixture is built with; a client holding any other key gets an error answer.
        /// </summary>
        const string Key = "k3y";
        readonly Services _services;

        /// <summary>
        /// xUnit passes in the single Services instance it creates for this class.
        /// </summary>
        public Part015Tests(Services services)
        {
            _services = services;
        }

        [Fact]
        public void Part015_IdramDynamicQR_ForAnOrder_IsAPngOfAQRCodeHoldingTheOrder()
        {
            var file = new IdramClient("M-100", Key, 1500m, "ORD-1", "Shop").GetQRUri();

            var bytes = File.ReadAllBytes(file);
            // The file must start with the PNG signature bytes.
            Assert.Equal(new byte[] { 0x89, (byte)'P', (byte)'N', (byte)'G' }, bytes.Take(4));
            using (var bitmap = new Bitmap(file))
            {
                var result = new ZXing.BarcodeReader().Decode(bitmap);
                Assert.Equal(ZXing.BarcodeFormat.QR_CODE, result.BarcodeFormat);
                // The QR text joins the last constructor argument, the first, the amount and the
                // order id with ';'.
                Assert.Equal("Shop;M-100;1500;ORD-1", result.Text);
            }

            // A fractional amount is written with a dot, whatever the machine's decimal separator.
            CultureInfo comma = (CultureInfo)CultureInfo.InvariantCulture.Clone();
            // A culture that uses a comma as its decimal separator; the finally block restores the
            // previous culture so that later tests are not affected.
            comma.NumberFormat.NumberDecimalSeparator = ",";
            CultureInfo saved = CultureInfo.CurrentCulture;
            CultureInfo.CurrentCulture = comma;
            try { file = new IdramClient("M-100", Key, 1500.5m, "ORD-2", "Shop").GetQRUri(); }
            finally { CultureInfo.CurrentCulture = saved; }
            using (var bitmap = new Bitmap(file))
                Assert.Equal("Shop;M-100;1500.5;ORD-2", new ZXing.BarcodeReader().Decode(bitmap).Text);
        }

        [Fact]
        public void Part015_TelcellInvoice_SendsItsFieldsInOrderSignedWithTheToken()
        {
            var fields = new TelcellClient("shop-1", Key, 2500.50m, "ORD-7", "Table 4")
                .FormCreateNewInvoiceRequest("37499000000").ToList();

            // The field order is part of the request.
            Assert.Equal(new[] { "bill:issuer", "buyer", "currency", "sum", "description", "valid_days", "issuer_id", "checksum" },
                fields.Select(f => f.Key));
            // The checksum is compared as a fixed string, so any change in the fields, their order
            // or the key breaks this check. The amount 2500.50 is sent as 2500.5, and the
            // description and order id are not sent as given.
            Assert.Equal(new[] { "shop-1", "37499000000", "51", "2500.5", "VGFibGUgNA==", "1", "T1JELTc=", "2c06be6966d2c0569d24712931cae153" },
                fields.Select(f => f.Value));
        }

        [Fact]
        public void Part015_Telcell_ReadsUnpaidPaidAndFailedAnswers()
        {
            Assert.False(new TelcellClient("shop-1", Key, 10m, "ORD-20", "Tea").PaymentConfirmed());
            // Pay marks ORD-20 as paid in the fixture, so a new client for the same order now sees
            // it confirmed.
            _services.Pay("ORD-20", 10m);
            Assert.True(new TelcellClient("shop-1", Key, 10m, "ORD-20", "Tea").PaymentConfirmed());

            // With a wrong key, the answer becomes an exception whose message starts with
            // Telcell's error code.
            var e = Assert.ThrowsAny<PaymentSystemException>(() => new TelcellClient("shop-1", "wrong", 10m, "ORD-20", "Tea").PaymentConfirmed());
            Assert.StartsWith("Telcell Error: E0001", e.Message);
        }

        [Fact]
        public void Part015_TelcellCreateTransaction_LetsThroughE0007OfTheCancelAndCancelsARepeat()
        {
            var client = new TelcellClient("shop-1", Key, 12m, "ORD-21", "Cake");

            // Creating the same order twice gives the same result. The fixture's cancel log shows
            // that the first cancel answered E0007 and creation went on anyway, while the repeat's
            // cancel succeeded.
            Assert.Equal("invoice=ORD-21", client.CreateTransaction("37499000000"));
            Assert.Equal("invoice=ORD-21", client.CreateTransaction("37499000000"));
            Assert.Equal(new[] { "E0007", "OK" }, _services.TelcellCancels.Where(c => c.Item1 == "ORD-21").Select(c => c.Item2));
        }

        [Fact]
        public void Part015_IdramDynamicQR_ReadsUnpaidPaidPartlyPaidAndFailedAnswers()
        {
            Assert.False(new IdramClient("M-100", Key, 1500m, "ORD-30", "Shop").PaymentConfirmed());
            _services.Pay("ORD-30", 1500m);
            Assert.True(new IdramClient("M-100", Key, 1500m, "ORD-30", "Shop").PaymentConfirmed());
            // One cent short of the client's amount does not count as paid.
            _services.Pay("ORD-31", 1499.99m);
            Assert.False(new IdramClient("M-100", Key, 1500m, "ORD-31", "Shop").PaymentConfirmed());

            var e = Assert.ThrowsAny<PaymentSystemException>(() => new IdramClient("M-100", "wrong", 1500m, "ORD-30", "Shop").PaymentConfirmed());
            Assert.Equal("Idram Error: Session is not valid", e.Message);
        }

        [Fact]
        public void Part015_IdramStaticQR_RequestsPaymentFromTheScanningClientAndReadsItsStatus()
        {
            // Static-QR form: login, key, two padded values and an amount. The payment the fixture
            // records holds 7 and 2 without the padding.
            var client = new IdramClient("cashier-login", Key, " 7 ", " 2 ", 800m);

            Assert.Equal("099000111", client.GetClientInfo().Clients.Single().MemeberNumber);
            var payment = client.PaymentRequest();
            // PaymentRequest keeps the returned document id on the client, and the later status
            // checks use it.
            Assert.Equal(payment.PaymentDocumentId, client.PaymentId);
            Assert.Equal("099000111|800|7|2", _services.IdramPayments[payment.PaymentDocumentId]);
            Assert.False(client.CheckIdramPaymentStatusRequest().IsPaid);
            _services.Pay(payment.PaymentDocumentId, 800m);
            Assert.True(client.CheckIdramPaymentStatusRequest().IsPaid);

            // The two-argument form only checks that the login works.
            var e = Assert.ThrowsAny<PaymentSystemException>(() => new IdramClient("cashier-login", "wrong").CheckConnection());
            Assert.Equal("Idram Error: Wrong login or password", e.Message);
        }

        [Fact]
        public void Part015_PayX_GeneratesTheQROnceAndReadsUnpaidPaidAndFailedAnswers()
        {
            var client = new PayXClient("payx-1", Key, 300m);

            var url = client.GetQRUri();
            // The QR address is built from PaymentId, and a second call returns the same address.
            Assert.Equal($"http://127.0.0.1:47015/payx/qr/{client.PaymentId}.png", url);
            Assert.Equal(url, client.GetQRUri());
            Assert.False(client.PaymentConfirmed());
            _services.Pay(client.PaymentId, 300m);
            Assert.True(client.PaymentConfirmed());

            var e = Assert.ThrowsAny<PaymentSystemException>(() => new PayXClient("payx-1", "wrong", 300m, client.PaymentId).PaymentConfirmed());
            Assert.Equal("PayX Error: Wrong token", e.Message);
        }

        [Fact]
        public void Part015_InecoPay_FindsTheOrdersPaymentByItsAmountAndReadsFailedAnswers()
        {
            // The token is Base64 of "user:key". A wrong key gives an HTTP 400 error rather than
            // an InecoPay one, and a token that is not Base64 already fails in the constructor
            // with FormatException.
            var token = Convert.ToBase64String(Encoding.UTF8.GetBytes("shop-user:" + Key));
            var client = new InecoPayClient("client-1", "secret-1", token, 450m);

            Assert.Empty(client.GetTransactionsTyped(externalId: "ORD-40", useInitialAmount: true).Transactions);
            _services.Pay("ORD-40", 450m);
            _services.Pay("ORD-40", 45m);
            // Two payments exist for ORD-40. With useInitialAmount, only the one equal to the
            // client's 450 comes back.
            var paid = client.GetTransactionsTyped(externalId: "ORD-40", useInitialAmount: true).Transactions.Single();
            Assert.Equal(450m, paid.Amount);
            Assert.Equal("ORD-40", client.GetTransactionByIdTyped(paid.Id).Transaction.ExternalId);

            var e = Assert.ThrowsAny<PaymentSystemException>(() => client.GetTransactionByIdTyped(9999));
            Assert.Equal("InecoPay Error: Transaction 9999 not found", e.Message);
            var badLogin = Convert.ToBase64String(Encoding.UTF8.GetBytes("shop-user:wrong"));
            e = Assert.ThrowsAny<PaymentSystemException>(() => new InecoPayClient("client-1", "secret-1", badLogin).GetTransactionByIdTyped(paid.Id));
            Assert.Equal("HTTP Error 400 : Bad Request", e.Message);
            Assert.Throws<FormatException>(() => new InecoPayClient("client-1", "secret-1", "not base64!"));
        }

        /// <summary>
        /// The stand-in of the four services (stubs/PaymentServers) for the merchant whose key is Key.
        /// </summary>
        public sealed class Services : PaymentServices
        {
            /// <summary>
            /// Passes Key on to PaymentServices, so the stubs accept exactly this merchant key.
            /// </summary>
            public Services() : base(Key) { }
        }
    }
}
