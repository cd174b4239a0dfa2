/*
 * Tests QuataVik.Core helpers that need no database. The text tests round-trip Armenian and
 * Georgian strings through StringConverter's single-byte forms, transliterate names to Latin, and
 * cut tax codes to their b2b form. The DOCX tests build a small Word file with NewTemplate, Para
 * and TableRow and fill a PrintTemplateSubstition with single values and grids. They then run
 * PrintTemplateProcessor.SubstituteToDOCX on that file in place and reopen it to compare paragraph
 * and table-cell text. The last tests call the update check on a base built with null, and reach
 * AttachmentsManager's private path resolver through reflection.
 */
using System;
using System.IO;
using System.Linq;
using DocumentFormat.OpenXml.Packaging;
using QuataVik.Core;
using QuataVik.Core.Attachments;
using QuataVik.Core.PrintTemplatesSubstitution;
using QuataVik.Core.Text;
using Xunit;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace QuataVik.Tests
{
    // QuataVik.Core jobs that need no SQL Server: Armenian and Georgian text as the backups and
    // the b2b exchange keep it, and DOCX print templates filled by PrintTemplateProcessor.
    public class Part009Tests
    {
        #region Armenian and Georgian text

        [Fact]
        public void BackupComment_ArmenianTextSurvivesTheSingleByteCodePage()
        {
            // A backup's zip comment is written in the single-byte code page and read back as
            // Unicode (BackupRestoreProcess, BackupsDataProvider).
            const string comment = "Պահուստ՝ Երևան, 2026";
            string stored = comment.ToArmenianANSI();
            // Every character of the stored form is below 256, so it fits a single-byte code page.
            Assert.True(stored.All(c => c < 256));
            Assert.Equal(comment, stored.ToArmenianUnicode());
            // The emphasis and exclamation marks come back as themselves, not as each other.
            Assert.Equal("Ո՛չ, այո՜", "Ո՛չ, այո՜".ToArmenianANSI().ToArmenianUnicode());
        }

        [Fact]
        public void ArmenianCodePage_EvenBytesAreCapitalsAndOddBytesSmallLetters()
        {
            Assert.Equal("Աա", StringConverter.ToArmenianUnicode("\u00B2\u00B3"));
            Assert.Equal("Ֆֆ", StringConverter.ToArmenianUnicode("\u00FC\u00FD"));
            // The static form returns bytes, and the Latin letter keeps its ASCII value of 65.
            Assert.Equal(new byte[] { 178, 179, 65 }, StringConverter.ToArmenianANSI("ԱաA"));
            // Latin text and digits pass through unchanged.
            Assert.Equal("Invoice 12", StringConverter.ToArmenianUnicode("Invoice 12"));
        }

        [Fact]
        public void BackupComment_GeorgianTextSurvivesTheSingleByteCodePage()
        {
            const string comment = "სარეზერვო ასლი თბილისი";
            string stored = comment.ToGeorgianANSI();
            Assert.True(stored.All(c => c < 256));
            Assert.Equal(comment, stored.ToGeorgianUnicode());
            Assert.Equal("ა", StringConverter.ToGeorgianUnicode("\u00C0"));
        }

        [Fact]
        public void Translit_ArmenianAndGeorgianNamesBecomeLatin()
        {
            // Letters map one by one and the capital survives; the word-initial Ո of the surname
            // comes out as "Vo".
            Assert.Equal("Aram Voskanyan", StringConverter.TranslitArmenian("Արամ Ոսկանյան"));
            // "ու" is one letter, also at the start of a word.
            Assert.Equal("Urax", StringConverter.TranslitArmenian("Ուրախ"));
            // Only the first letter of the whole result is a capital, so the second word stays
            // lower case.
            Assert.Equal("Tamar mari", StringConverter.TranslitGeorgian("თამარ მარი"));
        }

        [Fact]
        public void TaxCodeForB2B_LongFormsAreCutToTheirLastEightDigits()
        {
            // An eight-digit code passes unchanged, and a prefixed one keeps its last eight
            // characters.
            Assert.Equal("02500001", StringConverter.FormatTaxCodeForB2B("02500001"));
            Assert.Equal("02500001", StringConverter.FormatTaxCodeForB2B("AM-02500001"));
            // A code shorter than eight digits gives an empty string when the second argument is
            // false; otherwise it throws ASException, whose message ends with the code.
            Assert.Equal("", StringConverter.FormatTaxCodeForB2B("0250", false));
            ASException ex = Assert.Throws<ASException>(() => StringConverter.FormatTaxCodeForB2B("0250"));
            Assert.EndsWith(": 0250", ex.Message);
        }

        #endregion

        #region DOCX print templates

        /// <summary>
        /// Writes a new .docx in the temp folder whose body holds exactly the given elements, and
        /// returns its path. The using block closes the package, so the file is complete on disk
        /// before the processor opens it.
        /// </summary>
        private static string NewTemplate(params DocumentFormat.OpenXml.OpenXmlElement[] body)
        {
            string file = Path.Combine(Path.GetTempPath(), "qv009-" + Guid.NewGuid().ToString("N") + ".docx");
            using (WordprocessingDocument doc = WordprocessingDocument.Create(file, DocumentFormat.OpenXml.WordprocessingDocumentType.Document))
            {
                MainDocumentPart main = doc.AddMainDocumentPart();
                main.Document = new W.Document(new W.Body(body));
            }
            return file;
        }

        private static W.Paragraph Para(params string[] runs)
        {
            // Each string becomes its own run, which lets a test split a placeholder across runs.
            // Space=Preserve keeps edge blanks such as the one in "Sum: ".
            return new W.Paragraph(runs.Select(r => new W.Run(new W.Text(r) { Space = DocumentFormat.OpenXml.SpaceProcessingModeValues.Preserve })));
        }

        private static W.TableRow TableRow(params string[] cells)
        {
            return new W.TableRow(cells.Select(c => new W.TableCell(Para(c))));
        }

        /// <summary>
        /// Takes only paragraphs directly under the body, so table-cell text is left out here;
        /// TableRows reads it through Descendants.
        /// </summary>
        private static string[] Paragraphs(WordprocessingDocument doc)
        {
            return doc.MainDocumentPart.Document.Body.Elements<W.Paragraph>().Select(p => p.InnerText).ToArray();
        }

        private static string[][] TableRows(WordprocessingDocument doc)
        {
            return doc.MainDocumentPart.Document.Body.Descendants<W.TableRow>()
                .Select(r => r.Elements<W.TableCell>().Select(c => c.InnerText).ToArray()).ToArray();
        }

        [Fact]
        public void SubstituteToDOCX_FillsFieldsAndTableRows()
        {
            // '#Code' marks a single value inside text, and a row of '%Grid.Column' cells is the
            // template repeated for each grid row.
            string file = NewTemplate(
                Para("Invoice #DocNum of #Date"),
                Para("Buyer: #Buyer"),
                new W.Table(
                    TableRow("Code", "Quantity", "Sum"),
                    TableRow("%Lines.Code", "%Lines.Qty", "%Lines.Sum"),
                    TableRow("Total", "", "#Total")));

            var subst = new PrintTemplateSubstition();
            subst.AtomicSubstitutions.Add("DocNum", "A-0012");
            subst.AtomicSubstitutions.Add("Date", "14/12/26");
            subst.AtomicSubstitutions.Add("Buyer", "«Արարատ» ՍՊԸ");
            subst.AtomicSubstitutions.Add("Total", "1,500.00");
            // The grid is added by name and then fetched to define its columns. Rows are addressed
            // by index and column code, and each AddRow has to come before that row's cells are
            // set.
            subst.GridSubstitutions.Add("Lines");
            PrintTemplateSubstitionGrid lines = subst.GridSubstitutions.Value("Lines");
            lines.AddColumn("Code", "Code");
            lines.AddColumn("Qty", "Quantity");
            lines.AddColumn("Sum", "Sum");
            lines.AddRow();
            lines[0, "Code"] = "M-001";
            lines[0, "Qty"] = "2";
            lines[0, "Sum"] = "1,000.00";
            lines.AddRow();
            lines[1, "Code"] = "M-002";
            lines[1, "Qty"] = "1";
            lines[1, "Sum"] = "500.00";

            new PrintTemplateProcessor().SubstituteToDOCX(subst, file);

            using (WordprocessingDocument doc = WordprocessingDocument.Open(file, false))
            {
                Assert.Equal(new[] { "Invoice A-0012 of 14/12/26", "Buyer: «Արարատ» ՍՊԸ" }, Paragraphs(doc));
                // The %Lines row is replaced by one row per grid row, in order, while the header
                // and total rows around it stay in place.
                Assert.Equal(new[]
                {
                    new[] { "Code", "Quantity", "Sum" },
                    new[] { "M-001", "2", "1,000.00" },
                    new[] { "M-002", "1", "500.00" },
                    new[] { "Total", "", "1,500.00" }
                }, TableRows(doc));
            }
        }

        [Fact]
        public void SubstituteToDOCX_BlankValuesDropTheirLineOrTableRow()
        {
            // '^' drops the paragraph and '$' the table row when the value is blank; '#' is
            // always replaced, by an empty value too.
            string file = NewTemplate(
                Para("Contract: ^Contract"),
                Para("Comment: ^Comment"),
                Para("Phone: #Phone."),
                new W.Table(
                    TableRow("Discount", "$Discount"),
                    TableRow("VAT", "$VAT")));

            var subst = new PrintTemplateSubstition();
            subst.AtomicSubstitutions.Add("Contract", "N 7");
            // A single space counts as blank, so the Comment paragraph is dropped as well.
            subst.AtomicSubstitutions.Add("Comment", " ");
            subst.AtomicSubstitutions.Add("Phone", "");
            subst.AtomicSubstitutions.Add("Discount", "");
            subst.AtomicSubstitutions.Add("VAT", "200.00");

            new PrintTemplateProcessor().SubstituteToDOCX(subst, file);

            using (WordprocessingDocument doc = WordprocessingDocument.Open(file, false))
            {
                // "Phone: ." shows that '#' with an empty value removes only the code and keeps
                // the text around it.
                Assert.Equal(new[] { "Contract: N 7", "Phone: ." }, Paragraphs(doc));
                Assert.Equal(new[] { new[] { "VAT", "200.00" } }, TableRows(doc));
            }
        }

        [Fact]
        public void SubstituteToDOCX_PlaceholderSplitAcrossRunsIsJoined()
        {
            // Word may keep "#" and the code in separate runs; the longer code wins over its
            // prefix.
            string file = NewTemplate(Para("Sum: ", "#", "SumVAT", " / #Sum"));

            var subst = new PrintTemplateSubstition();
            subst.AtomicSubstitutions.Add("Sum", "100");
            subst.AtomicSubstitutions.Add("SumVAT", "120");

            new PrintTemplateProcessor().SubstituteToDOCX(subst, file);

            using (WordprocessingDocument doc = WordprocessingDocument.Open(file, false))
                Assert.Equal(new[] { "Sum: 120 / 100" }, Paragraphs(doc));
        }

        [Fact]
        public void SubstituteToDOCX_GridWithoutRowsBlanksTheTemplateRow()
        {
            // The grid has columns but no rows.
            string file = NewTemplate(new W.Table(
                TableRow("Code", "Sum"),
                TableRow("%Lines.Code", "%Lines.Sum")));

            var subst = new PrintTemplateSubstition();
            subst.GridSubstitutions.Add("Lines");
            subst.GridSubstitutions.Value("Lines").AddColumn("Code", "Code");
            subst.GridSubstitutions.Value("Lines").AddColumn("Sum", "Sum");

            new PrintTemplateProcessor().SubstituteToDOCX(subst, file);

            using (WordprocessingDocument doc = WordprocessingDocument.Open(file, false))
                Assert.Equal(new[] { new[] { "Code", "Sum" }, new[] { " ", " " } }, TableRows(doc));
        }

        #endregion

        #region Update check

        /// <summary>
        /// A minimal subclass that lets the update check run on a base constructed with null.
        /// </summary>
        private class UpdateCheckServices : CommonServicesBase
        {
            public UpdateCheckServices() : base(null) { }
        }

        [Fact]
        public void GetApplicationUpdateResponse_NoUpdateComesBackAsNoAnswerWithoutMessage()
        {
            // The main window shows NoUpdatesAreFound for a null answer with an empty message.
            var request = new Cloud.Client.AS7X.UpdateRequest
            {
                KeySerialNumber = "1",
                SQLServer = new Cloud.Client.AS7X.SQLServerInfo { msdbId = Guid.NewGuid() }
            };
            string message;
            // The result is null and the message is set to an empty string, the pair the existing
            // comment describes as no update found.
            Assert.Null(new UpdateCheckServices().GetApplicationUpdateResponse(request, out message));
            Assert.Equal("", message);
        }

        #endregion

        #region Attachments

        [Fact]
        public void ImportedAttachmentSource_WithoutBaseDirectoryStaysInTheCurrentFolder()
        {
            // Import reads a file attachment from Source, taken relative to the folder of the imported file.
            var resolve = typeof(AttachmentsManager).GetMethod("ResolveSourcePath",
                System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static);
            string outside = Path.Combine(Path.GetTempPath(), "..", "outside.txt");
            string cwd = Directory.GetCurrentDirectory();
            // An absolute path that points outside the current folder resolves to null.
            Assert.Null(resolve.Invoke(null, new object[] { "", Path.GetFullPath(outside) }));
            // A bare file name is taken relative to the current directory when no base is given.
            Assert.Equal(Path.Combine(cwd, "scan.pdf"), resolve.Invoke(null, new object[] { "", "scan.pdf" }));
        }

        #endregion
    }
}
