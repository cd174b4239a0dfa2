/*
 * Tests two parts of the GE core: `IBAN.Check`, through a table of inputs it must accept or
 * reject, and `eWayBillsClient.StoreWayBillToXML`, by building `WayBill` objects and reading the
 * returned `XmlElement` back by XPath. The helpers work as a chain. `Store` opens a client and
 * runs the serialisation under a chosen current culture, invariant by default. `InCulture` sets
 * that culture and restores the previous one, and `Text` reads one child path. The waybill tests
 * pin the element names, the number and date formats, and the empty or substitute values the XML
 * must carry.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml;
using QuataVik.Core.GE;
using QuataVik.Core.GE.Common;
using QuataVik.Core.GE.eWayBills;
using Xunit;

namespace QuataVik.Tests
{
    /// <summary>
    /// Part 001: the Georgian account number check and the waybill request that is sent to rs.ge.
    /// </summary>
    public class Part001Tests
    {
        /// <summary>
        /// Each row is an input and whether the check must accept it; the first two rows are one
        /// number, written two ways, so spacing and letter case alone must not change the answer.
        /// </summary>
        [Theory]
        [InlineData("GE29NB0000000101904917", true)]
        [InlineData("ge29 nb00 0000 0101 9049 17", true)]   // spaces dropped, letters upper-cased
        [InlineData("GE29NB000000010190491", false)]        // 21 characters
        [InlineData("GE29NB00000001019049170", false)]      // 23 characters
        [InlineData("DE89370400440532013000", false)]       // 22 characters, mod-97 right, not Georgian
        [InlineData("GE28NB0000000101904917", false)]       // wrong check digits
        [InlineData("GE29NB00000001019049-7", false)]       // a character that is neither digit nor letter
        public void Part001_IBANCheck_AcceptsOnlyGeorgianNumbersWithRightCheckDigits(string iban, bool valid)
        {
            Assert.Equal(valid, IBAN.Check(iban));
        }

        /// <summary>
        /// `SelectSingleNode` returns null when the path matches nothing, so a missing element
        /// fails the test with a `NullReferenceException` rather than an assertion message.
        /// </summary>
        static string Text(XmlNode node, string path)
        {
            return node.SelectSingleNode(path).InnerText;
        }

        /// <summary>
        /// The finally block puts the saved culture back even when the action throws, so a failing
        /// serialisation cannot leave the thread's culture changed for later tests on that thread.
        /// </summary>
        static T InCulture<T>(CultureInfo culture, Func<T> action)
        {
            CultureInfo saved = CultureInfo.CurrentCulture;
            CultureInfo.CurrentCulture = culture;
            try { return action(); }
            finally { CultureInfo.CurrentCulture = saved; }
        }

        /// <summary>
        /// The client is disposed after each call. A null culture means the invariant one, so the
        /// first test's expected numbers do not depend on the machine's culture.
        /// </summary>
        static XmlElement Store(WayBill wayBill, CultureInfo culture = null)
        {
            using (eWayBillsClient client = new eWayBillsClient())
                return InCulture(culture ?? CultureInfo.InvariantCulture, () => client.StoreWayBillToXML(wayBill));
        }

        /// <summary>
        /// The goods must come out in list order. Decimals are expected without trailing zeros:
        /// 1.5m gives "1.5", 4m gives "4", 10m gives "10". The boolean check flags are expected as
        /// "1" and "0", and element names such as `CHEK_BUYER_TIN`, `TRANSPORT_COAST` and
        /// `SELER_UN_ID` are matched exactly as written.
        /// </summary>
        [Fact]
        public void Part001_StoreWayBillToXML_HoldsTheGoodsSumsAndPartiesPutIn()
        {
            WayBill wayBill = new WayBill
            {
                Id = 0,
                Type = 2,
                BuyerTIN = "205001234",
                BuyerName = "Buyer Ltd",
                CheckBuyerTIN = true,
                StartAddress = "Tbilisi, 1 Rustaveli Ave",
                EndAddress = "Batumi, 5 Gogebashvili St",
                DriverTIN = "01001012345",
                DriverName = "Driver",
                CheckDriverTIN = false,
                TransportCost = 45.5m,
                TransportCostPayer = 1,
                TransportType = 1,
                CarNumber = "AA123BB",
                SellerUnId = 731,
                ParentInvoiceId = 9001,
                Status = 1,
                Comment = "two lines",
                SubWayBills = new List<SubWayBill> { new SubWayBill { Id = 77, WayBillNumber = "0123456789" } },
                Goods = new List<Good>
                {
                    new Good { Id = 1, Name = "Cement", UnitId = 2, UnitText = "kg", Quantity = 1.5m, Price = 10m, Amount = 15m, BarCode = "4860001", VATType = 0 },
                    new Good { Id = 2, Name = "Nails", UnitId = GEConst.gOtherUnitID, UnitText = "box", Quantity = 4m, Price = 2.25m, Amount = 9m, BarCode = "4860002", ExciseId = 12, VATType = 1 }
                }
            };

            XmlElement root = Store(wayBill);

            Assert.Equal("WAYBILL", root.Name);
            XmlNodeList goods = root.SelectNodes("GOODS_LIST/GOODS");
            Assert.Equal(2, goods.Count);
            Assert.Equal(new[] { "Cement", "Nails" }, goods.Cast<XmlNode>().Select(g => Text(g, "W_NAME")));
            Assert.Equal(new[] { "1.5", "4" }, goods.Cast<XmlNode>().Select(g => Text(g, "QUANTITY")));
            Assert.Equal(new[] { "10", "2.25" }, goods.Cast<XmlNode>().Select(g => Text(g, "PRICE")));
            Assert.Equal(new[] { "15", "9" }, goods.Cast<XmlNode>().Select(g => Text(g, "AMOUNT")));
            Assert.Equal(new[] { "kg", "box" }, goods.Cast<XmlNode>().Select(g => Text(g, "UNIT_TXT")));
            // The second good uses `GEConst.gOtherUnitID`, and its `UNIT_ID` is expected as "99".
            Assert.Equal(new[] { "2", "99" }, goods.Cast<XmlNode>().Select(g => Text(g, "UNIT_ID")));
            Assert.Equal(new[] { "4860001", "4860002" }, goods.Cast<XmlNode>().Select(g => Text(g, "BAR_CODE")));
            // The first good sets no `ExciseId`, so its `A_ID` is expected as the default "0".
            Assert.Equal(new[] { "0", "12" }, goods.Cast<XmlNode>().Select(g => Text(g, "A_ID")));
            Assert.Equal(new[] { "0", "1" }, goods.Cast<XmlNode>().Select(g => Text(g, "VAT_TYPE")));
            Assert.Equal("77", Text(root, "SUB_WAYBILLS/SUB_WAYBILL/ID"));
            Assert.Equal("0123456789", Text(root, "SUB_WAYBILLS/SUB_WAYBILL/WAYBILL_NUMBER"));

            Assert.Equal("205001234", Text(root, "BUYER_TIN"));
            Assert.Equal("Buyer Ltd", Text(root, "BUYER_NAME"));
            Assert.Equal("1", Text(root, "CHEK_BUYER_TIN"));
            Assert.Equal("01001012345", Text(root, "DRIVER_TIN"));
            Assert.Equal("Driver", Text(root, "DRIVER_NAME"));
            Assert.Equal("0", Text(root, "CHEK_DRIVER_TIN"));
            Assert.Equal("731", Text(root, "SELER_UN_ID"));
            Assert.Equal("Tbilisi, 1 Rustaveli Ave", Text(root, "START_ADDRESS"));
            Assert.Equal("Batumi, 5 Gogebashvili St", Text(root, "END_ADDRESS"));
            Assert.Equal("45.5", Text(root, "TRANSPORT_COAST"));
            Assert.Equal("1", Text(root, "TRAN_COST_PAYER"));
            Assert.Equal("AA123BB", Text(root, "CAR_NUMBER"));
            Assert.Equal("2", Text(root, "TYPE"));
            Assert.Equal("9001", Text(root, "PAR_ID"));

            // Under a culture whose decimal separator is a comma the amounts are still sent with a dot.
            CultureInfo comma = (CultureInfo)CultureInfo.InvariantCulture.Clone();
            // Cloning gives a writable copy; the invariant culture itself is read-only, so its
            // `NumberFormat` could not be changed directly.
            comma.NumberFormat.NumberDecimalSeparator = ",";
            root = Store(wayBill, comma);
            Assert.Equal("1.5", Text(root, "GOODS_LIST/GOODS/QUANTITY"));
            Assert.Equal("45.5", Text(root, "TRANSPORT_COAST"));
        }

        /// <summary>
        /// Covers the substitute values: a zero price, no parent invoice, no delivery date, and
        /// text holding XML markup characters.
        /// </summary>
        [Fact]
        public void Part001_StoreWayBillToXML_ZeroPriceNoParentNoDatesAndMarkup_AreWrittenAsTheServiceTakesThem()
        {
            WayBill wayBill = new WayBill
            {
                BuyerName = "Smith & <Sons>",
                BeginDate = new DateTime(2021, 3, 5, 14, 7, 9),
                DeliveryDate = null,
                ParentInvoiceId = 0,
                Goods = new List<Good> { new Good { Name = "Gift \"A&B\"", Quantity = 1m, Price = 0m, Amount = 0m } }
            };

            XmlElement root = Store(wayBill);

            // A price of 0m is expected to be sent as "0.000001", not as "0".
            Assert.Equal("0.000001", Text(root, "GOODS_LIST/GOODS/PRICE"));
            // A `ParentInvoiceId` of 0 and a null `DeliveryDate` are both expected as present but
            // empty elements.
            Assert.Equal("", Text(root, "PAR_ID"));
            Assert.Equal("", Text(root, "DELIVERY_DATE"));
            // The date is expected in sortable form, to the second and with no time zone: 14:07:09
            // on 5 March 2021 gives "2021-03-05T14:07:09".
            Assert.Equal("2021-03-05T14:07:09", Text(root, "BEGIN_DATE"));
            // `InnerText` gives the unescaped text, so this and the next assertion check the value
            // round-trips.
            Assert.Equal("Smith & <Sons>", Text(root, "BUYER_NAME"));
            Assert.Equal("Gift \"A&B\"", Text(root, "GOODS_LIST/GOODS/W_NAME"));
            // The raw `OuterXml` shows the escaping itself: ampersand and angle brackets become
            // `&amp;`, `&lt;` and `&gt;`.
            Assert.Contains("<BUYER_NAME>Smith &amp; &lt;Sons&gt;</BUYER_NAME>", root.OuterXml);
        }
    }
}
