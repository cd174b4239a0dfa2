// Stand-in for the Word object model (Microsoft.Office.Interop.Word): Application, Documents, Document, Range,
// Sections, Section, PageSetup and Font, as the client uses them to merge .docx files. There is no Word or COM
// here: a Document is the .docx package, read and written with DocumentFormat.OpenXml. A section break is a
// paragraph carrying the ending section's properties; FormattedText copies the body of another document with
// the image parts its pictures point at.
// Nothing is shown or printed: Visible only keeps its value, and PrintOut records the document in
// ApplicationClass.Printed.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using W = DocumentFormat.OpenXml.Wordprocessing;
using A = DocumentFormat.OpenXml.Drawing;

namespace Microsoft.Office.Interop.Word
{
    public enum WdCollapseDirection { wdCollapseEnd = 0, wdCollapseStart = 1 }
    public enum WdBreakType { wdPageBreak = 7, wdSectionBreakNextPage = 2, wdSectionBreakContinuous = 3 }
    public enum WdOrientation { wdOrientPortrait = 0, wdOrientLandscape = 1 }
    public enum WdPaperSize { wdPaperLetter = 2, wdPaperA3 = 6, wdPaperA4 = 7, wdPaperCustom = 41 }
    public enum WdSaveOptions { wdDoNotSaveChanges = 0, wdSaveChanges = -1, wdPromptToSaveChanges = -2 }

    public interface _Application { void Quit(); void Quit(object SaveChanges); }
    public interface _Document { void Close(); void PrintOut(); }

    /// <summary>Word itself; "New Application()" makes an ApplicationClass, as with the COM class it stands for.</summary>
    [ComImport, Guid("5B3F2A1E-7C44-4D0B-9E2A-6A1D0C3B7F01"), CoClass(typeof(ApplicationClass))]
    public interface Application : _Application
    {
        Application Application { get; }
        bool Visible { get; set; }
        Documents Documents { get; }
    }

    public class ApplicationClass : Application
    {
        static readonly List<string> printed = new List<string>();
        public ApplicationClass() { Documents = new Documents(this); }
        public Application Application { get { return this; } }
        public bool Visible { get; set; }
        public Documents Documents { get; private set; }
        /// <summary>The files of the documents sent to the printer.</summary>
        public static IList<string> Printed { get { return printed; } }
        public void Quit() { foreach (var d in Documents.ToList()) d.Close(); }
        /// <summary>wdSaveChanges saves each open document before closing it; there is no one to prompt, so the other options close without saving.</summary>
        public void Quit(object SaveChanges)
        {
            if (Convert.ToInt32(SaveChanges) == (int)WdSaveOptions.wdSaveChanges) foreach (var d in Documents.ToList()) d.Save();
            Quit();
        }
    }

    public class Documents : IEnumerable<Document>
    {
        readonly ApplicationClass app;
        readonly List<Document> open = new List<Document>();
        internal Documents(ApplicationClass app) { this.app = app; }
        public int Count { get { return open.Count; } }
        /// <summary>Opens a .docx file for editing.</summary>
        public Document Open(object fileName) { var d = new Document(app, Convert.ToString(fileName)); open.Add(d); return d; }
        /// <summary>A new document based on a template file: a copy of it in the temp folder, opened for editing.</summary>
        public Document Add(object Template)
        {
            string copy = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "Document" + Guid.NewGuid().ToString("N") + ".docx");
            System.IO.File.Copy(Convert.ToString(Template), copy);
            return Open(copy);
        }
        internal void Closed(Document d) { open.Remove(d); }
        public IEnumerator<Document> GetEnumerator() { return open.ToList().GetEnumerator(); }
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    public class Document : _Document
    {
        readonly ApplicationClass app;
        WordprocessingDocument package;

        internal Document(ApplicationClass app, string fileName)
        {
            this.app = app; FullName = fileName;
            package = WordprocessingDocument.Open(fileName, true);
            Saved = true;
        }

        public string FullName { get; private set; }
        public bool Saved { get; set; }
        internal W.Body Body { get { return package.MainDocumentPart.Document.Body; } }
        internal MainDocumentPart MainPart { get { return package.MainDocumentPart; } }

        /// <summary>The whole main text of the document.</summary>
        public Range Content { get { return new Range(this, 0, BodyBlocks.Count); } }
        /// <summary>The page setup of the document's last section.</summary>
        public PageSetup PageSetup { get { return new PageSetup(this, FinalSection); } }
        public Sections Sections { get { return new Sections(this); } }

        internal List<OpenXmlElement> BodyBlocks { get { return Body.ChildElements.Where(e => !(e is W.SectionProperties)).ToList(); } }

        internal W.SectionProperties FinalSection
        {
            get
            {
                var s = Body.Elements<W.SectionProperties>().LastOrDefault();
                if (s == null) { s = new W.SectionProperties(); Body.AppendChild(s); }
                return s;
            }
        }

        /// <summary>Puts the element at the given place among the body's blocks.</summary>
        internal void InsertBlock(int index, OpenXmlElement element)
        {
            var blocks = BodyBlocks;
            if (index < blocks.Count) blocks[index].InsertBeforeSelf(element);
            else if (Body.Elements<W.SectionProperties>().Any()) Body.Elements<W.SectionProperties>().Last().InsertBeforeSelf(element);
            else Body.AppendChild(element);
            Saved = false;
        }

        public void Save()
        {
            package.MainDocumentPart.Document.Save();
            package.Save();
            Saved = true;
        }

        public void Close()
        {
            if (package == null) return;
            package.Dispose();
            package = null;
            app.Documents.Closed(this);
        }

        public void PrintOut() { ApplicationClass.Printed.Add(FullName); }
        /// <summary>Printing here is always done before the call returns, in the background or not.</summary>
        public void PrintOut(object Background) { PrintOut(); }
    }

    /// <summary>A stretch of body blocks, from Start up to End (block indexes).</summary>
    public class Range
    {
        readonly Document doc;
        internal Range(Document doc, int start, int end) { this.doc = doc; Start = start; End = end; }
        public int Start { get; private set; }
        public int End { get; private set; }
        public Document Document { get { return doc; } }
        public Sections Sections { get { return new Sections(doc); } }
        public Font Font { get; set; } = new Font();

        public void Collapse(object direction)
        {
            if (Convert.ToInt32(direction) == (int)WdCollapseDirection.wdCollapseStart) End = Start; else Start = End;
        }

        public void InsertParagraphAfter() { doc.InsertBlock(End, new W.Paragraph()); End++; }

        /// <summary>A section break closes the section so far: a paragraph carrying a copy of the current section's
        /// properties, as a next-page (or continuous) section. A page break is a paragraph with a page break run.</summary>
        public void InsertBreak(object type)
        {
            var t = (WdBreakType)Convert.ToInt32(type);
            OpenXmlElement p;
            if (t == WdBreakType.wdPageBreak) p = new W.Paragraph(new W.Run(new W.Break { Type = W.BreakValues.Page }));
            else
            {
                var props = (W.SectionProperties)doc.FinalSection.CloneNode(true);
                props.RemoveAllChildren<W.SectionType>();
                props.PrependChild(new W.SectionType { Val = t == WdBreakType.wdSectionBreakContinuous ? W.SectionMarkValues.Continuous : W.SectionMarkValues.NextPage });
                p = new W.Paragraph(new W.ParagraphProperties(props));
            }
            doc.InsertBlock(End, p);
            Start = End = End + 1;
        }

        /// <summary>The blocks of the range; setting it puts copies of another range's blocks here.</summary>
        public Range FormattedText
        {
            get { return this; }
            set
            {
                int at = End;
                foreach (var block in value.doc.BodyBlocks.Skip(value.Start).Take(value.End - value.Start))
                {
                    var copy = block.CloneNode(true);
                    if (value.doc != doc)
                        foreach (var blip in copy.Descendants<A.Blip>().Where(b => b.Embed != null))
                            blip.Embed = doc.MainPart.GetIdOfPart(doc.MainPart.AddPart(value.doc.MainPart.GetPartById(blip.Embed)));
                    doc.InsertBlock(at++, copy);
                }
                End = at;
            }
        }

        public string Text { get { return string.Join("\r", doc.BodyBlocks.Skip(Start).Take(End - Start).Select(b => b.InnerText)); } }
    }

    public class Font
    {
        public string Name { get; set; }
        public float Size { get; set; }
        public int Bold { get; set; }
        public int Italic { get; set; }
    }

    /// <summary>The sections of a document; the last one is described by the body's final properties.</summary>
    public class Sections
    {
        readonly Document doc;
        internal Sections(Document doc) { this.doc = doc; }
        public int Count { get { return doc.Body.Descendants<W.SectionProperties>().Count(); } }
        /// <summary>The section that follows the last break: the document's last section.</summary>
        public Section Add() { return Last; }
        public Section Add(object range) { return Last; }
        public Section Last { get { return new Section(doc); } }
        public Section First { get { return new Section(doc); } }
    }

    public class Section
    {
        readonly Document doc;
        internal Section(Document doc) { this.doc = doc; }
        public PageSetup PageSetup { get { return new PageSetup(doc, doc.FinalSection); } }
        public Range Range
        {
            get
            {
                var blocks = doc.BodyBlocks;
                int start = blocks.FindLastIndex(b => b.Descendants<W.SectionProperties>().Any()) + 1;
                return new Range(doc, start, blocks.Count);
            }
        }
    }

    /// <summary>Paper size, orientation (turning the page swaps its width and height) and margins (points) of a section, kept in its properties.</summary>
    public class PageSetup
    {
        readonly Document doc;
        readonly W.SectionProperties props;
        internal PageSetup(Document doc, W.SectionProperties props) { this.doc = doc; this.props = props; }

        W.PageSize Size { get { return props.GetFirstChild<W.PageSize>() ?? props.AppendChild(new W.PageSize { Width = 11906, Height = 16838 }); } }
        W.PageMargin Margin { get { return props.GetFirstChild<W.PageMargin>() ?? props.AppendChild(new W.PageMargin { Top = 1440, Bottom = 1440, Left = 1440, Right = 1440 }); } }
        static float Pt(double twips) { return (float)(twips / 20.0); }
        static uint Tw(float points) { return (uint)Math.Round(points * 20.0); }

        public WdOrientation Orientation
        {
            get { return Size.Orient != null && Size.Orient.Value == W.PageOrientationValues.Landscape ? WdOrientation.wdOrientLandscape : WdOrientation.wdOrientPortrait; }
            set
            {
                if (value == Orientation) return;
                var size = Size;
                var w = size.Width; size.Width = size.Height; size.Height = w;
                size.Orient = value == WdOrientation.wdOrientLandscape ? W.PageOrientationValues.Landscape : W.PageOrientationValues.Portrait;
                doc.Saved = false;
            }
        }

        /// <summary>A4, A3 or Letter by the page size (either way round), else custom; setting one sets the size.</summary>
        public WdPaperSize PaperSize
        {
            get
            {
                uint w = Size.Width ?? 0, h = Size.Height ?? 0, a = Math.Min(w, h), b = Math.Max(w, h);
                if (Near(a, 11906) && Near(b, 16838)) return WdPaperSize.wdPaperA4;
                if (Near(a, 16838) && Near(b, 23811)) return WdPaperSize.wdPaperA3;
                if (Near(a, 12240) && Near(b, 15840)) return WdPaperSize.wdPaperLetter;
                return WdPaperSize.wdPaperCustom;
            }
            set
            {
                uint a, b;
                if (value == WdPaperSize.wdPaperA3) { a = 16838; b = 23811; }
                else if (value == WdPaperSize.wdPaperLetter) { a = 12240; b = 15840; }
                else if (value == WdPaperSize.wdPaperA4) { a = 11906; b = 16838; }
                else return;
                bool landscape = Orientation == WdOrientation.wdOrientLandscape;
                Size.Width = landscape ? b : a; Size.Height = landscape ? a : b;
                doc.Saved = false;
            }
        }
        static bool Near(uint x, uint y) { return Math.Abs((long)x - y) <= 20; }

        public float LeftMargin { get { return Pt(Margin.Left ?? 0); } set { Margin.Left = Tw(value); doc.Saved = false; } }
        public float RightMargin { get { return Pt(Margin.Right ?? 0); } set { Margin.Right = Tw(value); doc.Saved = false; } }
        public float TopMargin { get { return Pt(Margin.Top ?? 0); } set { Margin.Top = (int)Tw(value); doc.Saved = false; } }
        public float BottomMargin { get { return Pt(Margin.Bottom ?? 0); } set { Margin.Bottom = (int)Tw(value); doc.Saved = false; } }
    }
}
