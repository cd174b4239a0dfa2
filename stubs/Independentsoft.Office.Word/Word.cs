// Stand-in for Independentsoft.Office.Word (Independentsoft.Office library): a DOCX document read
// with DocumentFormat.OpenXml, its body, paragraphs, runs, texts and pictures, text replacement and saving.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using Independentsoft.Office.Word.HeaderFooter;
using Independentsoft.Office.Word.Tables;
using A = DocumentFormat.OpenXml.Drawing;
using DW = DocumentFormat.OpenXml.Drawing.Wordprocessing;
using PIC = DocumentFormat.OpenXml.Drawing.Pictures;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace Independentsoft.Office.Word
{
    /// <summary>Content that stands in a body, a cell, a header or a footer.</summary>
    public interface IBlockContent
    {
    }

    /// <summary>A paragraph or a table.</summary>
    public interface IBlockElement : IBlockContent
    {
    }

    /// <summary>A DOCX document, opened in memory: the file itself changes only on Save.</summary>
    public class WordDocument
    {
        private readonly MemoryStream _stream = new MemoryStream();
        private readonly WordprocessingDocument _package;

        public WordDocument(string fileName)
        {
            var bytes = File.ReadAllBytes(fileName);
            _stream.Write(bytes, 0, bytes.Length);
            _stream.Position = 0;
            _package = WordprocessingDocument.Open(_stream, true);
            Body = new Body(_package.MainDocumentPart);
        }

        public WordDocument(Stream stream)
        {
            stream.Position = 0;
            stream.CopyTo(_stream);
            _stream.Position = 0;
            _package = WordprocessingDocument.Open(_stream, true);
            Body = new Body(_package.MainDocumentPart);
        }

        public Body Body { get; }

        /// <summary>Every table of the body, nested ones included.</summary>
        public IList<Table> GetTables()
        {
            return Body.Element.Descendants<W.Table>().Select(t => new Table(t)).ToList();
        }

        /// <summary>Every paragraph of the body, those in tables included.</summary>
        public IList<Paragraph> GetParagraphs()
        {
            return Body.Element.Descendants<W.Paragraph>().Select(p => new Paragraph(p)).ToList();
        }

        /// <summary>Every text of the body, in document order.</summary>
        public IList<Text> GetTexts()
        {
            return Body.Element.Descendants<W.Text>().Select(t => new Text(t)).ToList();
        }

        /// <summary>
        /// Replaces the text in every paragraph of the body, the headers and the footers, also
        /// where it is split across runs: the new text goes in the run where the old one starts.
        /// </summary>
        public void Replace(string oldValue, string newValue)
        {
            if (string.IsNullOrEmpty(oldValue))
                return;
            var main = _package.MainDocumentPart;
            var roots = new List<OpenXmlElement> { Body.Element };
            roots.AddRange(main.HeaderParts.Select(h => (OpenXmlElement)h.Header));
            roots.AddRange(main.FooterParts.Select(f => (OpenXmlElement)f.Footer));
            foreach (var paragraph in roots.SelectMany(r => r.Descendants<W.Paragraph>()))
            {
                var texts = paragraph.Descendants<W.Text>().ToList();
                var index = string.Concat(texts.Select(t => t.Text)).IndexOf(oldValue, StringComparison.Ordinal);
                while (index >= 0)
                {
                    ReplaceAt(texts, index, oldValue.Length, newValue ?? "");
                    index = string.Concat(texts.Select(t => t.Text)).IndexOf(oldValue, index + (newValue ?? "").Length, StringComparison.Ordinal);
                }
            }
        }

        private static void ReplaceAt(List<W.Text> texts, int start, int length, string newValue)
        {
            int position = 0;
            bool first = true;
            foreach (var text in texts)
            {
                string value = text.Text;
                int textStart = position;
                position += value.Length;
                if (position <= start || length == 0)
                    continue;
                int from = Math.Max(0, start - textStart);
                int count = Math.Min(value.Length - from, length);
                Text.SetValue(text, value.Substring(0, from) + (first ? newValue : "") + value.Substring(from + count));
                length -= count;
                first = false;
            }
        }

        public void Save(string fileName)
        {
            Save(fileName, false);
        }

        public void Save(string fileName, bool overwrite)
        {
            if (!overwrite && File.Exists(fileName))
                throw new IOException("File " + fileName + " already exists.");
            using (var copy = new MemoryStream())
            {
                using (_package.Clone(copy)) { }
                File.WriteAllBytes(fileName, copy.ToArray());
            }
        }
    }

    /// <summary>The body of the document and its section's headers and footers.</summary>
    public class Body
    {
        private readonly MainDocumentPart _part;
        internal readonly W.Body Element;

        internal Body(MainDocumentPart part)
        {
            _part = part;
            Element = part.Document.Body;
            Content = new BlockElementCollection(Element);
        }

        public BlockElementCollection Content { get; }

        public void Add(IBlockElement element)
        {
            Content.Add(element);
        }

        public Header Header
        {
            get { return HeaderOf(W.HeaderFooterValues.Default); }
        }

        public Header FirstPageHeader
        {
            get { return HeaderOf(W.HeaderFooterValues.First); }
        }

        public Footer Footer
        {
            get { return FooterOf(W.HeaderFooterValues.Default); }
        }

        public Footer FirstPageFooter
        {
            get { return FooterOf(W.HeaderFooterValues.First); }
        }

        private W.SectionProperties Section
        {
            get { return Element.Elements<W.SectionProperties>().LastOrDefault(); }
        }

        private Header HeaderOf(W.HeaderFooterValues type)
        {
            var reference = Section?.Elements<W.HeaderReference>()
                .FirstOrDefault(r => (r.Type?.Value ?? W.HeaderFooterValues.Default) == type);
            return reference == null ? null : new Header(((HeaderPart)_part.GetPartById(reference.Id)).Header);
        }

        private Footer FooterOf(W.HeaderFooterValues type)
        {
            var reference = Section?.Elements<W.FooterReference>()
                .FirstOrDefault(r => (r.Type?.Value ?? W.HeaderFooterValues.Default) == type);
            return reference == null ? null : new Footer(((FooterPart)_part.GetPartById(reference.Id)).Footer);
        }
    }

    /// <summary>
    /// The paragraphs and tables of a body, cell, header or footer. Enumerating takes a copy, so
    /// items may be moved meanwhile; an item added from another document moves with its images.
    /// </summary>
    public class BlockElementCollection : IEnumerable<IBlockElement>
    {
        private readonly OpenXmlCompositeElement _container;

        internal BlockElementCollection(OpenXmlCompositeElement container)
        {
            _container = container;
        }

        private List<IBlockElement> Items
        {
            get
            {
                return _container.ChildElements.Where(e => e is W.Paragraph || e is W.Table)
                    .Select(e => (IBlockElement)WordElement.Wrap(e)).ToList();
            }
        }

        public int Count
        {
            get { return Items.Count; }
        }

        public IBlockElement this[int index]
        {
            get { return Items[index]; }
        }

        public bool Contains(IBlockElement item)
        {
            return item is WordElement e && e.Element.Parent == _container;
        }

        public void Add(IBlockElement item)
        {
            var element = ((WordElement)item).Element;
            var from = element.Ancestors().OfType<OpenXmlPartRootElement>().FirstOrDefault()?.OpenXmlPart;
            var to = _container is OpenXmlPartRootElement root ? root.OpenXmlPart
                : _container.Ancestors().OfType<OpenXmlPartRootElement>().FirstOrDefault()?.OpenXmlPart;
            if (element.Parent != null)
                element.Remove();
            if (from != null && to != null && from != to)
                foreach (var blip in element.Descendants<A.Blip>().Where(b => b.Embed != null))
                    blip.Embed = to.GetIdOfPart(to.AddPart(from.GetPartById(blip.Embed)));
            var section = _container.ChildElements.LastOrDefault() as W.SectionProperties;
            if (section != null)
                section.InsertBeforeSelf(element);
            else
                _container.AppendChild(element);
        }

        /// <summary>Removes the item; a cell left without a paragraph gets an empty one.</summary>
        public bool Remove(IBlockElement item)
        {
            if (!Contains(item))
                return false;
            ((WordElement)item).Element.Remove();
            if (_container is W.TableCell && !_container.Elements<W.Paragraph>().Any() && !_container.Elements<W.Table>().Any())
                _container.AppendChild(new W.Paragraph());
            return true;
        }

        public IEnumerator<IBlockElement> GetEnumerator()
        {
            return Items.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    public class Paragraph : WordElement, IBlockElement
    {
        public Paragraph() : this(new W.Paragraph()) { }

        internal Paragraph(W.Paragraph paragraph) : base(paragraph) { }

        private W.Paragraph P
        {
            get { return (W.Paragraph)Element; }
        }

        /// <summary>The runs of the paragraph.</summary>
        public IList<Run> Content
        {
            get { return P.Elements<W.Run>().Select(r => new Run(r)).ToList(); }
        }

        public ExtendedBoolean PageBreakBefore
        {
            get
            {
                var value = P.ParagraphProperties?.PageBreakBefore;
                if (value == null)
                    return ExtendedBoolean.None;
                return value.Val == null || value.Val.Value ? ExtendedBoolean.True : ExtendedBoolean.False;
            }
            set
            {
                if (P.ParagraphProperties == null)
                    P.ParagraphProperties = new W.ParagraphProperties();
                P.ParagraphProperties.PageBreakBefore = value == ExtendedBoolean.None ? null
                    : new W.PageBreakBefore { Val = value == ExtendedBoolean.True ? null : new OnOffValue(false) };
            }
        }

        /// <summary>The text of the paragraph.</summary>
        public override string ToString()
        {
            var text = new StringBuilder();
            foreach (var t in P.Descendants<W.Text>())
                text.Append(t.Text);
            return text.ToString();
        }
    }

    public class Run : WordElement
    {
        internal Run(W.Run run) : base(run) { }

        /// <summary>The texts of the run.</summary>
        public IList<Text> Content
        {
            get { return Element.Elements<W.Text>().Select(t => new Text(t)).ToList(); }
        }

        /// <summary>Appends the picture, in line with the text; its image goes into the part that holds the run.</summary>
        public void Add(Picture picture)
        {
            var part = Element.Ancestors().OfType<OpenXmlPartRootElement>().FirstOrDefault()?.OpenXmlPart
                ?? throw new InvalidOperationException("The run is not in a document.");
            Element.AppendChild(picture.ToDrawing(part));
        }
    }

    /// <summary>An image file shown in line with the text, its size in millimetres.</summary>
    public class Picture
    {
        private const long EmuPerMillimetre = 36000;

        public Picture(string fileName)
        {
            FileName = fileName;
        }

        public string FileName { get; }
        public double Width { get; set; }
        public double Height { get; set; }

        internal W.Drawing ToDrawing(OpenXmlPart part)
        {
            ImagePart image;
            switch (System.IO.Path.GetExtension(FileName).ToLowerInvariant())
            {
                case ".jpg": case ".jpeg": image = AddImage(part, ImagePartType.Jpeg); break;
                case ".gif": image = AddImage(part, ImagePartType.Gif); break;
                case ".bmp": image = AddImage(part, ImagePartType.Bmp); break;
                case ".tif": case ".tiff": image = AddImage(part, ImagePartType.Tiff); break;
                default: image = AddImage(part, ImagePartType.Png); break;
            }
            using (var stream = File.OpenRead(FileName))
                image.FeedData(stream);
            long cx = (long)(Width * EmuPerMillimetre), cy = (long)(Height * EmuPerMillimetre);
            uint id = (uint)(part.RootElement.Descendants<DW.DocProperties>().Count() + 1);
            var name = System.IO.Path.GetFileName(FileName);
            return new W.Drawing(new DW.Inline(
                new DW.Extent { Cx = cx, Cy = cy },
                new DW.DocProperties { Id = id, Name = name },
                new A.Graphic(new A.GraphicData(new PIC.Picture(
                        new PIC.NonVisualPictureProperties(new PIC.NonVisualDrawingProperties { Id = 0U, Name = name },
                            new PIC.NonVisualPictureDrawingProperties()),
                        new PIC.BlipFill(new A.Blip { Embed = part.GetIdOfPart(image) }, new A.Stretch(new A.FillRectangle())),
                        new PIC.ShapeProperties(new A.Transform2D(new A.Offset { X = 0L, Y = 0L }, new A.Extents { Cx = cx, Cy = cy }),
                            new A.PresetGeometry(new A.AdjustValueList()) { Preset = A.ShapeTypeValues.Rectangle })))
                    { Uri = "http://schemas.openxmlformats.org/drawingml/2006/picture" }))
            { DistanceFromTop = 0U, DistanceFromBottom = 0U, DistanceFromLeft = 0U, DistanceFromRight = 0U });
        }

        private static ImagePart AddImage(OpenXmlPart part, PartTypeInfo type)
        {
            switch (part)
            {
                case MainDocumentPart main: return main.AddImagePart(type);
                case HeaderPart header: return header.AddImagePart(type);
                case FooterPart footer: return footer.AddImagePart(type);
                default: throw new InvalidOperationException("Pictures go in the body, a header or a footer.");
            }
        }
    }

    public class Text : WordElement
    {
        internal Text(W.Text text) : base(text) { }

        public string Value
        {
            get { return ((W.Text)Element).Text; }
            set { SetValue((W.Text)Element, value); }
        }

        /// <summary>Sets the text, keeping its leading and trailing spaces.</summary>
        internal static void SetValue(W.Text text, string value)
        {
            text.Text = value ?? "";
            text.Space = text.Text.Trim() != text.Text ? new EnumValue<SpaceProcessingModeValues>(SpaceProcessingModeValues.Preserve) : null;
        }
    }
}
