// Stand-in for the Independentsoft.Office namespace of the Independentsoft.Office library: the
// base of the document model. Each element is a live view of a DocumentFormat.OpenXml element, so
// a change through any view is a change of the document; two views of one element are equal.
using System.Collections.Generic;
using System.Linq;
using DocumentFormat.OpenXml;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace Independentsoft.Office
{
    public enum ExtendedBoolean
    {
        None,
        False,
        True
    }

    /// <summary>An element that holds other elements.</summary>
    public interface IContentElement
    {
        /// <summary>Every element inside this one, at any depth, in document order.</summary>
        IList<IContentElement> GetContentElements();
    }

    /// <summary>The view of one element of the document.</summary>
    public abstract class WordElement : IContentElement
    {
        internal readonly OpenXmlElement Element;

        internal WordElement(OpenXmlElement element)
        {
            Element = element;
        }

        public IList<IContentElement> GetContentElements()
        {
            return Element.Descendants().Select(Wrap).Where(e => e != null).Cast<IContentElement>().ToList();
        }

        public override bool Equals(object obj)
        {
            return obj is WordElement other && ReferenceEquals(other.Element, Element);
        }

        public override int GetHashCode()
        {
            return Element.GetHashCode();
        }

        internal static WordElement Wrap(OpenXmlElement element)
        {
            switch (element)
            {
                case W.Paragraph p: return new Word.Paragraph(p);
                case W.Run r: return new Word.Run(r);
                case W.Text t: return new Word.Text(t);
                case W.Table t: return new Word.Tables.Table(t);
                case W.TableRow r: return new Word.Tables.Row(r);
                case W.TableCell c: return new Word.Tables.Cell(c);
                default: return null;
            }
        }
    }
}
