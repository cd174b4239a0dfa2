/*
 * Tests TaxServiceClient's file-based draft store for e-invoices and accounting documents. The
 * static constructor redirects the desktop folder before any client exists. Each test then makes
 * its own taxpayer folder with NewDraftFolder, so tests never share an index. Drafts go in through
 * AddInvoiceDraft or AddAccDocDraft and are checked through the listing, single-row and document
 * getters, through the raw .index lines, or after DeleteInvoiceDraft. The last tests check names
 * decoded in the client's language and the TaxServiceException raised when a folder or index is
 * missing.
 */
using System;
using System.IO;
using System.Linq;
using QuataVik.TaxService;
using Xunit;

namespace QuataVik.Tests
{
    // Drafts kept by TaxServiceClient as files: <desktop's parent>/tp3/drafts/{einvoicing|accdoc}/<tin>/.index
    // and <id>.txt. Under Mono the user's desktop stands for the common one, so XDG_DESKTOP_DIR puts them in a
    // temporary folder. No network is reached: the default constructor does not log in.
    public class Part003Tests
    {
        /// <summary>
        /// A GUID suffix makes the root unique per run, so drafts from earlier runs never mix with
        /// the ones written here.
        /// </summary>
        private static readonly string Root = Path.Combine(Path.GetTempPath(), "qv003-" + Guid.NewGuid().ToString("N"));

        /// <summary>
        /// Runs before the first test of the class touches Root or builds a client. With the
        /// desktop at Root/Desktop, the client's drafts root becomes Root/tp3/drafts, the same path
        /// NewDraftFolder builds.
        /// </summary>
        static Part003Tests()
        {
            Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Path.Combine(Root, "Desktop"));
        }

        /// <summary>
        /// Creates Root/tp3/drafts/&lt;kind&gt;/&lt;tin&gt; with an empty .index and returns the
        /// folder. The tin is the first eight hex characters of a new GUID, so every call gets a
        /// taxpayer folder of its own. The client needs both the folder and the index to exist, as
        /// MissingDraftFolderOrFile_Throws shows.
        /// </summary>
        private static string NewDraftFolder(string kind, out string tin)
        {
            tin = Guid.NewGuid().ToString("N").Substring(0, 8);
            string dir = Path.Combine(Root, "tp3", "drafts", kind, tin);
            Directory.CreateDirectory(dir);
            // An empty index lists as no drafts; each add appends one line, which the two-line
            // check in the first test relies on.
            File.WriteAllText(Path.Combine(dir, ".index"), "");
            return dir;
        }

        /// <summary>
        /// Fixed buyer TIN, procedure 2 and type GOODS. TotalVat is total / 5 with lifted decimal
        /// division, so 1000 gives 200 and a null total gives a null VAT.
        /// </summary>
        private static InvoiceDraftListRow InvoiceRow(string buyer, decimal? total)
        {
            return new InvoiceDraftListRow
            {
                BuyerName = buyer,
                BuyerTin = "02500001",
                Procedure = 2,
                InvoiceType = "GOODS",
                TotalWithoutVat = total,
                TotalVat = total / 5,
                CreationDate = new DateTime(2026, 12, 1, 9, 30, 0),
                SupplyDate = new DateTime(2026, 11, 30),
                AdditionalData = "note",
            };
        }

        [Fact]
        public void InvoiceDrafts_AreStoredListedAndLoadedBack()
        {
            string tin;
            string dir = NewDraftFolder("einvoicing", out tin);
            var client = new TaxServiceClient { Language = TaxServiceLanguage.en };
            var invoice = new Invoice { User = "anna", Type = 1, Version = "1.0",
                SupplierInfo = new SupplierInfo { Taxpayer = new TaxpayerInfo { Name = "Supplier LLC", Address = "Yerevan" } } };
            // The serialized invoice becomes the draft's document text, and ParseInvoiceDocDraft
            // later has to rebuild an invoice with the same user and supplier from it.
            string xml = client.InvoiceDocDraftToString(invoice);

            string id1 = client.AddInvoiceDraft(tin, InvoiceRow("Buyer One", 1000m), xml);
            // The second draft has no total, to check that a null TotalWithoutVat survives the
            // trip through the index line.
            string id2 = client.AddInvoiceDraft(tin, InvoiceRow("Buyer Two", null), "<second/>");

            // One index line per draft, while the document itself goes to a separate <id>.txt
            // file.
            Assert.Equal(2, File.ReadAllLines(Path.Combine(dir, ".index")).Length);
            Assert.True(File.Exists(Path.Combine(dir, id1 + ".txt")));
            var rows = client.GetInvoicesDraft(tin);
            // Listing order is the order in which the drafts were added.
            Assert.Equal(new[] { id1, id2 }, rows.Select(r => r.Id).ToArray());
            var first = rows[0];
            Assert.Equal("Buyer One", first.BuyerName);
            Assert.Equal("02500001", first.BuyerTin);
            Assert.Equal(1000m, first.TotalWithoutVat);
            Assert.Equal(200m, first.TotalVat);
            Assert.Equal(new DateTime(2026, 12, 1, 9, 30, 0), first.CreationDate);
            Assert.Equal(new DateTime(2026, 11, 30), first.SupplyDate);
            Assert.Equal("note", first.AdditionalData);
            // InvoiceTypeName and ProcedureName are decoded from InvoiceType and Procedure in the
            // client's Language, English here, rather than read from the index.
            Assert.Equal("Goods", first.InvoiceTypeName);
            Assert.Equal("On behalf of the taxpayer", first.ProcedureName);
            Assert.False(rows[1].TotalWithoutVat.HasValue);

            Assert.Equal("Buyer Two", client.GetInvoiceDraft(tin, id2).BuyerName);
            // The stored document comes back exactly as given, even when it is not an invoice.
            Assert.Equal("<second/>", client.GetInvoiceDocDraft(tin, id2));
            var loaded = client.ParseInvoiceDocDraft(client.GetInvoiceDocDraft(tin, id1));
            Assert.Equal("anna", loaded.User);
            Assert.Equal("Supplier LLC", loaded.SupplierInfo.Taxpayer.Name);
        }

        [Fact]
        public void InvoiceDraft_DeletedLeavesTheOtherOne()
        {
            string tin;
            string dir = NewDraftFolder("einvoicing", out tin);
            var client = new TaxServiceClient();
            string id1 = client.AddInvoiceDraft(tin, InvoiceRow("Buyer One", 1m), "<a/>");
            string id2 = client.AddInvoiceDraft(tin, InvoiceRow("Buyer Two", 2m), "<b/>");

            // Deleting removes both the index line and the document file; a later GetInvoiceDraft
            // for that id returns null instead of throwing.
            client.DeleteInvoiceDraft(tin, id1);

            Assert.Equal(new[] { id2 }, client.GetInvoicesDraft(tin).Select(r => r.Id).ToArray());
            Assert.False(File.Exists(Path.Combine(dir, id1 + ".txt")));
            Assert.Null(client.GetInvoiceDraft(tin, id1));
        }

        [Fact]
        public void AccDocDrafts_AreStoredListedAndLoadedBack()
        {
            string tin;
            string dir = NewDraftFolder("accdoc", out tin);
            var client = new TaxServiceClient { Language = TaxServiceLanguage.hy };
            // The trailing space in BuyerTin is dropped by the time the row is read back, as the
            // check on rows[0].BuyerTin shows.
            var withDate = new AccDocDraftListRow { BuyerTin = "02500001 ", BuyerName = "Buyer One", Total = 1250.5m,
                AccDocType = "ACC_SERVICES", CreationDate = new DateTime(2026, 12, 2, 14, 5, 0), SupplyDate = new DateTime(2026, 12, 1) };
            // No SupplyDate is set, so the index must carry an empty date that parses back to
            // null.
            var withoutDate = new AccDocDraftListRow { BuyerTin = "02500002", BuyerName = "Buyer Two", Total = 10m,
                AccDocType = "TRANSPORT_DOCUMENT_GOOD", CreationDate = new DateTime(2026, 12, 3, 8, 0, 0) };

            string id1 = client.AddAccDocDraft(tin, withDate, "<doc1/>");
            string id2 = client.AddAccDocDraft(tin, withoutDate, "<doc2/>");

            // Parses the raw index lines directly. AccDocDraftListRow.Parse takes the client
            // because AccDocTypeName is decoded in the client's language.
            var rows = File.ReadAllLines(Path.Combine(dir, ".index")).Select(l => AccDocDraftListRow.Parse(client, l)).ToArray();
            Assert.Equal(new[] { id1, id2 }, rows.Select(r => r.Id).ToArray());
            Assert.Equal("02500001", rows[0].BuyerTin);
            Assert.Equal("Buyer One", rows[0].BuyerName);
            Assert.Equal(1250.5m, rows[0].Total);
            Assert.Equal("ACC_SERVICES", rows[0].AccDocType);
            // The Armenian name is used because this client's Language is hy.
            Assert.Equal("Ծառայությունների մատուցման հաշիվ վավերագիր", rows[0].AccDocTypeName);
            Assert.Equal(new DateTime(2026, 12, 2, 14, 5, 0), rows[0].CreationDate);
            Assert.Equal(new DateTime(2026, 12, 1), rows[0].SupplyDate);
            Assert.Null(rows[1].SupplyDate);
            Assert.Equal(10m, rows[1].Total);
            Assert.Equal("TRANSPORT_DOCUMENT_GOOD", rows[1].AccDocType);
            Assert.Equal("<doc1/>", File.ReadAllText(Path.Combine(dir, id1 + ".txt")));
            Assert.Equal("<doc2/>", File.ReadAllText(Path.Combine(dir, id2 + ".txt")));
        }

        [Fact]
        public void IndexLineThatDoesNotParse_IsSkipped()
        {
            string tin;
            string dir = NewDraftFolder("einvoicing", out tin);
            var client = new TaxServiceClient();
            // Replaces the empty index with a line that has no separators before adding a real
            // draft; both the listing and the lookup by id must pass over it.
            File.WriteAllText(Path.Combine(dir, ".index"), "written by hand, no separators\r\n");
            string id = client.AddInvoiceDraft(tin, InvoiceRow("Buyer One", 5m), "<a/>");

            Assert.Equal(new[] { id }, client.GetInvoicesDraft(tin).Select(r => r.Id).ToArray());
            Assert.Equal(id, client.GetInvoiceDraft(tin, id).Id);
            // Parse also returns null for this short line, even though it does contain the $
            // separator.
            Assert.Null(AccDocDraftListRow.Parse(client, "id$01.12.2026, 10:00$"));
        }

        [Fact]
        public void DraftNames_FollowTheClientLanguage()
        {
            var client = new TaxServiceClient { Language = TaxServiceLanguage.hy };
            // These decoders are static but read client.Language at call time, so changing
            // Language on the same client changes every later name.
            Assert.Equal("Ապրանքներ", InvoiceDraftListRow.DecodeInvoiceType(client, "GOODS"));
            Assert.Equal("Հարկ վճարողի անունից", InvoiceListRow.DecodeProcedure(client, 2));
            client.Language = TaxServiceLanguage.en;
            Assert.Equal("Excisable goods", InvoiceDraftListRow.DecodeInvoiceType(client, "GOODS_EXCISE"));
            // In English, ACC_SERVICES decodes to an empty string, while OTHER comes back
            // unchanged.
            Assert.Equal("", AccDocDraftListRow.DecodeAccDocType(client, "ACC_SERVICES"));
            Assert.Equal("OTHER", AccDocDraftListRow.DecodeAccDocType(client, "OTHER"));
        }

        [Fact]
        public void MissingDraftFolderOrFile_Throws()
        {
            var client = new TaxServiceClient();
            // No folder exists for this tin, so both listing and adding throw TaxServiceException
            // rather than creating the folder.
            Assert.Throws<TaxServiceException>(() => client.GetInvoicesDraft("no-such-tin"));
            Assert.Throws<TaxServiceException>(() => client.AddAccDocDraft("no-such-tin", new AccDocDraftListRow(), "<a/>"));

            string tin;
            string dir = NewDraftFolder("einvoicing", out tin);
            // The folder is kept but its index is removed; listing still throws, and so does
            // fetching a document.
            File.Delete(Path.Combine(dir, ".index"));
            Assert.Throws<TaxServiceException>(() => client.GetInvoicesDraft(tin));
            Assert.Throws<TaxServiceException>(() => client.GetInvoiceDocDraft(tin, "unknown"));
        }
    }
}
