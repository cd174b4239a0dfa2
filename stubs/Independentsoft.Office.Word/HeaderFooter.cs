// Stand-in for Independentsoft.Office.Word.HeaderFooter (Independentsoft.Office library): the page
// header and footer of a section, kept on their DocumentFormat.OpenXml parts.
using DocumentFormat.OpenXml;

namespace Independentsoft.Office.Word.HeaderFooter
{
    public class Header
    {
        internal Header(OpenXmlCompositeElement root)
        {
            Content = new BlockElementCollection(root);
        }

        public BlockElementCollection Content { get; }
    }

    public class Footer
    {
        internal Footer(OpenXmlCompositeElement root)
        {
            Content = new BlockElementCollection(root);
        }

        public BlockElementCollection Content { get; }
    }
}
