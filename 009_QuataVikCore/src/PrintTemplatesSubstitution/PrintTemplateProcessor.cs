/*
 * Fills Word DOCX templates and joins documents using the Independentsoft Office Word library. A
 * fill runs in a fixed order: atomic values marked with '#', then with '^' (a blank value drops
 * the paragraph), then with '$' (a blank value drops the table row), then grids marked
 * '%Grid.Column' that repeat a table row per data row, and images last. The '#', '^', '$' and '%'
 * passes also join a marker that sits alone in one text element with the rest of the placeholder
 * in the next element. SubstituteToDOCX works on a file and saves it; SubstituteToDOCXMem returns
 * the filled document unsaved.
 */
using System;
using System.Collections.Generic;
using System.IO;
using QuataVik.Core.Text;
using Independentsoft.Office.Word;
using Independentsoft.Office.Word.HeaderFooter;
using Independentsoft.Office.Word.Tables;
using P = Independentsoft.Office.Word.Paragraph;
using ExtendedBoolean = Independentsoft.Office.ExtendedBoolean;
using IContentElement = Independentsoft.Office.IContentElement;

namespace QuataVik.Core.PrintTemplatesSubstitution
{
    using Text = Independentsoft.Office.Word.Text;

    public partial class PrintTemplateProcessor
    {
        /// <summary>
        /// Opens both files, appends every block of the source body to the target body in order,
        /// and saves the result over targetFile. With InsertPageBreak, the first appended paragraph
        /// or table starts on a new page.
        /// </summary>
        public void MergeDOCXFile(string targetFile, string sourceFile, bool InsertPageBreak)
        {
            bool pageBreak = InsertPageBreak;
            WordDocument targetDoc = new WordDocument(targetFile);
            WordDocument sourceDoc = new WordDocument(sourceFile);
            foreach (IBlockContent item in sourceDoc.Body.Content)
            {
                // The break is placed once: on the first paragraph itself or, when a table comes
                // first, on an empty paragraph added just before the table. Blocks of other kinds
                // leave the flag set for the next block.
                if (pageBreak)
                {
                    if (item is P itemAsParagraph)
                    {
                        itemAsParagraph.PageBreakBefore = ExtendedBoolean.True;
                        pageBreak = false;
                    }

                    if (item is Table)
                    {
                        P p = new P {PageBreakBefore = ExtendedBoolean.True};
                        targetDoc.Body.Add(p);
                        pageBreak = false;
                    }
                }

                targetDoc.Body.Add((IBlockElement) item);
            }

            targetDoc.Save(targetFile, true);
        }

        /// <summary>
        /// Uses the same appending and page-break rule as MergeDOCXFile, but on documents already
        /// in memory; nothing is saved here, so the caller saves targetDoc.
        /// </summary>
        public void MergeDOCX(WordDocument targetDoc, WordDocument sourceDoc, bool InsertPageBreak)
        {
            bool pageBreak = InsertPageBreak;
            foreach (IBlockContent item in sourceDoc.Body.Content)
            {
                if (pageBreak)
                {
                    P itemAsParagraph = item as P;
                    if (itemAsParagraph != null)
                    {
                        itemAsParagraph.PageBreakBefore = ExtendedBoolean.True;
                        pageBreak = false;
                    }

                    if (item is Table)
                    {
                        P p = new P {PageBreakBefore = ExtendedBoolean.True};
                        targetDoc.Body.Add(p);
                        pageBreak = false;
                    }
                }

                targetDoc.Body.Add((IBlockElement)item);
            }
        }

        public void SubstituteToDOCX(PrintTemplateSubstition substitution, string file)
        {
            WordDocument doc = new WordDocument(file);
            SubstituteToDOCXAtomicsSharp(substitution, doc);
            SubstituteToDOCXAtomicsCircumflex(substitution, doc);
            SubstituteToDOCXAtomicsDollars(substitution, doc);
            IList<Table> tables = doc.GetTables();
            // Each table is filled by at most one grid: the first grid, in the dictionary's
            // enumeration order, whose marker DOCXTableContainsGridSubstitution finds. The break
            // keeps any later grid from touching that table.
            foreach (Table item in tables)
                foreach (PrintTemplateSubstitionGrid grid in substitution.GridSubstitutions.Substitutions.Values)
                    if (DOCXTableContainsGridSubstitution(grid, item))
                    {
                        SubstituteToDOCXTable(grid, item);
                        break;
                    }

            // Images run after the atomic passes, so an image placeholder whose text begins with
            // '#' plus an atomic code has already been changed by the '#' pass.
            SubstituteImagesToDOCX(substitution, doc);
            doc.Save(file, true);
        }

        /// <summary>
        /// Runs the same steps as SubstituteToDOCX on a document read from the stream. The filled
        /// document is returned unsaved, so saving or streaming it is left to the caller.
        /// </summary>
        public WordDocument SubstituteToDOCXMem(PrintTemplateSubstition substitution, MemoryStream file)
        {
            WordDocument doc = new WordDocument(file);
            SubstituteToDOCXAtomicsSharp(substitution, doc);
            SubstituteToDOCXAtomicsCircumflex(substitution, doc);
            SubstituteToDOCXAtomicsDollars(substitution, doc);
            IList<Table> tables = doc.GetTables();
            foreach (Table item in tables)
                foreach (PrintTemplateSubstitionGrid grid in substitution.GridSubstitutions.Substitutions.Values)
                    if (DOCXTableContainsGridSubstitution(grid, item))
                    {
                        SubstituteToDOCXTable(grid, item);
                        break;
                    }

            SubstituteImagesToDOCX(substitution, doc);
            return doc;
        }

        /// <summary>
        /// Each of the four header and footer sections that is present is filled through its own
        /// content; a missing section is null and is skipped.
        /// </summary>
        private static void SubstituteToDOCXAtomicsSharp(PrintTemplateSubstition substitution, WordDocument doc)
        {
            var substList = substitution.AtomicSubstitutions.GetSortedByLengthSubstitutions();
            Header header = doc.Body.Header;
            Footer footer = doc.Body.Footer;
            Header headerFirst = doc.Body.FirstPageHeader;
            Footer footerFirst = doc.Body.FirstPageFooter;
            if (header != null)
                FillDOCXHeadingElementsAtomicSharp(header.Content, substList);
            if (footer != null)
                FillDOCXHeadingElementsAtomicSharp(footer.Content, substList);
            if (headerFirst != null)
                FillDOCXHeadingElementsAtomicSharp(headerFirst.Content, substList);
            if (footerFirst != null)
                FillDOCXHeadingElementsAtomicSharp(footerFirst.Content, substList);
            // Remembers a text element that holds only '#', so that a placeholder split across two
            // elements ('#', then 'Total') can be joined. The code in the next element is
            // replaced, and the '#' is removed from the previous element.
            Text lastSharpText = null;
            foreach (Text foundText in doc.GetTexts())
            {
                // Codes are tried in the list's order, each on the text as already changed by the
                // codes before it.
                foreach (AtomicSubstitutions.AtomicSubstitution subst in substList)
                    if (foundText.Value.InStr("#" + subst.Code, false) > 0)
                    {
                        foundText.Value = StringExtension.Replace(foundText.Value, "#" + subst.Code, subst.Value, 1, -1, false);
                    }
                    else if (lastSharpText != null && foundText.Value.InStr(subst.Code, false) > 0)
                    {
                        foundText.Value = StringExtension.Replace(foundText.Value, subst.Code, subst.Value, 1, -1, false);
                        lastSharpText.Value = StringExtension.Replace(lastSharpText.Value, "#", "", 1, -1, false);
                    }

                // The remembered '#' lasts for exactly one following text element; any other text
                // clears it.
                if (foundText.Value == "#")
                    lastSharpText = foundText;
                else
                    lastSharpText = null;
            }

            // A final document-wide Replace runs for each '#' plus code; an empty value is written
            // as a single space rather than as an empty string.
            foreach (AtomicSubstitutions.AtomicSubstitution subst in substList)
                doc.Replace("#" + subst.Code, subst.Value == "" ? " " : subst.Value);
        }

        /// <summary>
        /// Replaces '#' plus code inside single text elements of heading paragraphs and of
        /// paragraphs that sit directly in heading table cells. Unlike the body pass, a '#'
        /// standing alone in one element is not joined with the next element here.
        /// </summary>
        private static void FillDOCXHeadingElementsAtomicSharp(BlockElementCollection headingContent,
            List<AtomicSubstitutions.AtomicSubstitution> substList)
        {
            foreach (object item in headingContent)
                switch (item)
                {
                    case P paragraph:
                    {
                        foreach (object content in paragraph.Content)
                            if (content is Run run)
                                foreach (object runContent in run.Content)
                                    if (runContent is Text text)
                                        foreach (AtomicSubstitutions.AtomicSubstitution subst in substList)
                                            if (text.Value.InStr("#" + subst.Code, false) > 0)
                                            {
                                                text.Value = StringExtension.Replace(text.Value,
                                                    "#" + subst.Code, subst.Value, 1, -1, false);
                                            }

                        break;
                    }
                    case Table table:
                    {
                        foreach (object tableContent in table.Content)
                            if (tableContent is Row row)
                                foreach (object rowContent in row.Content)
                                    if (rowContent is Cell cell)
                                        foreach (object cellRowObj in cell.Content)
                                            if (cellRowObj is P p)
                                                foreach (object pObj in p.Content)
                                                    if (pObj is Run r)
                                                        foreach (object rObj in r.Content)
                                                            if (rObj is Text t)
                                                                foreach (AtomicSubstitutions.
                                                                    AtomicSubstitution subst in substList)
                                                                    if (t.Value.InStr("#" + subst.Code, false) > 0)
                                                                    {
                                                                        t.Value = StringExtension.Replace(t.Value,
                                                                            "#" + subst.Code, subst.Value, 1, -1,
                                                                            false);
                                                                    }

                        break;
                    }
                }
        }

        /// <summary>
        /// In the '^' pass, a placeholder whose value is null, empty or whitespace removes its
        /// whole paragraph. Otherwise the marker and code are replaced by the value, and a lone '^'
        /// element is joined with the following element as in the '#' pass.
        /// </summary>
        private static void SubstituteToDOCXAtomicsCircumflex(PrintTemplateSubstition substitution, WordDocument doc)
        {
            var substList = substitution.AtomicSubstitutions.GetSortedByLengthSubstitutions();
            Text lastCircumflexText = null;
            foreach (P p in doc.GetParagraphs())
            {
                // Paragraphs without any '^' are skipped whole, and skipping them does not clear a
                // remembered lone '^' element, so that element can carry over to a later
                // paragraph.
                if (p.ToString().InStr("^", true) <= 0)
                    continue;
                bool substituted = false;
                foreach (IContentElement contItem in p.GetContentElements())
                {
                    if (!(contItem is Text text))
                        continue;
                    foreach (AtomicSubstitutions.AtomicSubstitution subst in substList)
                    {
                        if (!(text.Value.InStr("^" + subst.Code, false) > 0 ||
                              (lastCircumflexText != null && text.Value.InStr(subst.Code, false) > 0)))
                            continue;
                        if (string.IsNullOrWhiteSpace(subst.Value))
                        {
                            // Once the paragraph is removed, none of its remaining text elements
                            // are visited: this break and the check on substituted below leave
                            // both loops.
                            RemoveDocxParagraph(doc, p);
                            substituted = true;
                            break;
                        }

                        // In the joined case only the code is replaced, because the '^' sits in
                        // the previous element, which is then emptied.
                        if (lastCircumflexText == null)
                        {
                            text.Value = StringExtension.Replace(text.Value, "^" + subst.Code, subst.Value, 1, -1, false);
                        }
                        else
                        {
                            text.Value = StringExtension.Replace(text.Value, subst.Code, subst.Value, 1, -1, false);
                            lastCircumflexText.Value = "";
                        }
                    }

                    if (text.Value == "^")
                        lastCircumflexText = text;
                    else
                        lastCircumflexText = null;

                    if (substituted)
                        break;
                }
            }
        }

        /// <summary>
        /// The '$' pass works like the '^' pass, except that a blank value removes the whole table
        /// row holding the paragraph, so every cell of that row disappears. A paragraph that lies
        /// outside every table is then left as it is, placeholder included.
        /// </summary>
        private static void SubstituteToDOCXAtomicsDollars(PrintTemplateSubstition substitution, WordDocument doc)
        {
            var substList = substitution.AtomicSubstitutions.GetSortedByLengthSubstitutions();
            Text lastDollarText = null;
            foreach (P p in doc.GetParagraphs())
            {
                if (p.ToString().InStr("$", true) <= 0)
                    continue;
                bool substituted = false;
                foreach (IContentElement contItem in p.GetContentElements())
                {
                    if (!(contItem is Text text))
                        continue;
                    foreach (AtomicSubstitutions.AtomicSubstitution subst in substList)
                    {
                        if (!(text.Value.InStr("$" + subst.Code, false) > 0 ||
                              (text.Value.InStr(subst.Code, false) > 0 && lastDollarText != null)))
                            continue;
                        if (string.IsNullOrWhiteSpace(subst.Value))
                        {
                            RemoveDocxTableRowThatContainsParagraph(doc, p);
                            substituted = true;
                            break;
                        }

                        if (lastDollarText == null)
                        {
                            text.Value = StringExtension.Replace(text.Value, "$" + subst.Code, subst.Value, 1, -1, false);
                        }
                        else
                        {
                            text.Value = StringExtension.Replace(text.Value, subst.Code, subst.Value, 1, -1, false);
                            lastDollarText.Value = "";
                        }
                    }

                    if (text.Value == "$")
                        lastDollarText = text;
                    else
                        lastDollarText = null;

                    if (substituted)
                        break;
                }
            }
        }

        /// <summary>
        /// Tells whether the table holds this grid's marker followed by '.'. As a side effect, it
        /// joins markers split into a lone '%' element followed by the grid name and column, so
        /// that SubstituteToDOCXTable later finds each marker in one text element.
        /// </summary>
        private static bool DOCXTableContainsGridSubstitution(PrintTemplateSubstitionGrid grid, Table table)
        {
            string strGrid = "%" + grid.Name;
            bool isGrid = false;
            Text lastPercentText = null;
            foreach (IRowContent item in table.Content)
            {
                // The lone '%' is forgotten at each new row, so a split marker is joined only
                // within one row.
                lastPercentText = null;
                foreach (IContentElement contItem in ((IContentElement)item).GetContentElements())
                {
                    if (!(contItem is Text text))
                        continue;
                    if (text.Value.Contains(strGrid))
                    {
                        // The '.' is looked for right after the marker, counted from the start of
                        // the text, so this branch matches only texts that begin with the marker,
                        // e.g. '%Items.Qty' for a grid named Items.
                        if (text.Value.Length > strGrid.Length && text.Value[strGrid.Length] == '.')
                            isGrid = true;
                    }
                    else if (lastPercentText != null && text.Value.InStr(strGrid.Mid(2), false) > 0 &&
                             text.Value.Length >= strGrid.Length && text.Value[strGrid.Length - 1] == '.')
                    {
                        // Example for grid Items: the elements '%' and 'Items.Qty' become '' and
                        // '%Items.Qty'. The check at index strGrid.Length - 1 requires the '.'
                        // directly after the name.
                        lastPercentText.Value = "";
                        text.Value = "%" + text.Value;
                        isGrid = true;
                    }

                    if (text.Value == "%")
                        lastPercentText = text;
                    else
                        lastPercentText = null;
                }
            }

            // Every row is scanned even after a match, so all split markers in the table are
            // joined before the fill.
            return isGrid;
        }

        /// <summary>
        /// Uses the first row containing the grid marker as the template. For a RowCount of n it
        /// inserts n-1 clones after the template, filled with rows 1 to n-1, and then fills the
        /// template itself with row 0. With no rows, the template's placeholders are blanked to
        /// spaces.
        /// </summary>
        private static void SubstituteToDOCXTable(PrintTemplateSubstitionGrid grid, Table table)
        {
            string strGrid = "%" + grid.Name;
            int rowIndex = 0;
            IRowContent fillerRow = null;
            for (int i = 0; i < table.Content.Count; i++)
            {
                foreach (IContentElement item in ((IContentElement)table.Content[i]).GetContentElements())
                    if (item is Text text && text.Value.Contains(strGrid))
                    {
                        fillerRow = table.Content[i];
                        rowIndex = i;
                        break;
                    }

                if (fillerRow != null)
                    break;
            }

            if (fillerRow != null)
            {
                if (grid.RowCount > 0)
                {
                    // Clones are taken before the template is filled, which is why row 0 is
                    // written last. Example: RowCount 3 with the template at index 4 inserts data
                    // rows 1 and 2 at indexes 5 and 6.
                    for (int i = 1; i < grid.RowCount; i++)
                    {
                        IRowContent newRow = fillerRow.Clone();
                        SubstituteToDOCXRow(grid, i, newRow);
                        table.Content.Insert(rowIndex + i, newRow);
                    }

                    SubstituteToDOCXRow(grid, 0, fillerRow);
                }
                else
                {
                    ClearDOCXRow(grid, fillerRow);
                }
            }
        }

        private static void SubstituteToDOCXRow(PrintTemplateSubstitionGrid grid, int RowIndex, IRowContent row)
        {
            foreach (IContentElement item in ((IContentElement)row).GetContentElements())
                if (item is Text text)
                    text.Value = ReplaceGridValues(text.Value, grid, RowIndex);
        }

        private static void ClearDOCXRow(PrintTemplateSubstitionGrid grid, IRowContent row)
        {
            foreach (IContentElement item in ((IContentElement)row).GetContentElements())
                if (item is Text text)
                    text.Value = ClearGridValues(text.Value, grid);
        }

        /// <summary>
        /// Removes the paragraph from the body when it sits there directly, and from every cell of
        /// any table row that contains it. The table list is taken before any removal.
        /// </summary>
        private static void RemoveDocxParagraph(WordDocument doc, P paragraph)
        {
            IList<Table> tables = doc.GetTables();
            if (doc.Body.Content.Contains(paragraph))
                doc.Body.Content.Remove(paragraph);
            foreach (Table table in tables)
                if (table.GetContentElements().Contains(paragraph))
                    foreach (IRowContent tablerowitem in table.Content)
                        if (tablerowitem is Row row)
                            if (row.GetContentElements().Contains(paragraph))
                                foreach (Cell cellItem in row.Content)
                                    cellItem.Content.Remove(paragraph);
        }

        /// <summary>
        /// In each table containing the paragraph, removes the first row that holds it; the break
        /// ends the row enumeration right after the collection has been changed.
        /// </summary>
        private static void RemoveDocxTableRowThatContainsParagraph(WordDocument doc, P paragraph)
        {
            IList<Table> tables = doc.GetTables();
            foreach (Table item in tables)
                if (item.GetContentElements().Contains(paragraph))
                    foreach (IRowContent tablerowitem in item.Content)
                        if (tablerowitem is Row row)
                            if (row.GetContentElements().Contains(paragraph))
                            {
                                item.Content.Remove(tablerowitem);
                                break;
                            }
        }

        /// <summary>
        /// Column names are replaced longest first, so '%G.Amount2' is filled before '%G.Amount'
        /// could replace its start. String.Replace here is ordinal and case-sensitive.
        /// </summary>
        private static string ReplaceGridValues(string source, PrintTemplateSubstitionGrid grid, int RowIndex)
        {
            List<PrintTemplateSubstitionGrid.GridColumn> col = grid.GetSortedByLengthColumns();
            foreach (PrintTemplateSubstitionGrid.GridColumn c in col)
                source = source.Replace("%" + grid.Name + "." + c.Name, grid[RowIndex, c.Name]);
            return source;
        }

        /// <summary>
        /// For a grid without rows, every column placeholder becomes a single space, and any other
        /// text in the element stays unchanged.
        /// </summary>
        private static string ClearGridValues(string source, PrintTemplateSubstitionGrid grid)
        {
            List<PrintTemplateSubstitionGrid.GridColumn> col = grid.GetSortedByLengthColumns();
            foreach (PrintTemplateSubstitionGrid.GridColumn c in col)
                source = source.Replace("%" + grid.Name + "." + c.Name, " ");
            return source;
        }

        /// <summary>
        /// An image placeholder is written like a text one, "#" and the name (e.g. "#Img"). The
        /// placeholder is removed and the picture, sized in millimetres, follows in the same run;
        /// when the file does not exist only the placeholder is removed. Longest names first.
        /// </summary>
        private static void SubstituteImagesToDOCX(PrintTemplateSubstition substitution, WordDocument doc)
        {
            foreach (PrintTemplateSubstitionImage image in substitution.ImageSubstitutions.GetSortedByLengthSubstitutions())
                foreach (P paragraph in doc.GetParagraphs())
                    foreach (Run run in paragraph.Content)
                        foreach (Text text in run.Content)
                            if (text.Value.Contains("#" + image.Name))
                            {
                                // All occurrences in the text element are removed, but only one
                                // picture is added per matching element. The marker must lie
                                // within a single text element, since no split joining is done
                                // here.
                                text.Value = text.Value.Replace("#" + image.Name, "");
                                if (!string.IsNullOrEmpty(image.FileName) && File.Exists(image.FileName))
                                    run.Add(new Picture(image.FileName) { Width = image.Width, Height = image.Height });
                            }
        }
    }
}
