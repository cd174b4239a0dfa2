/*
 * Bundles the atomic, grid and image substitutions for one template fill. Each collection is
 * created empty in the constructor and exposed read-only, so callers fill it in place.
 */
namespace QuataVik.Core.PrintTemplatesSubstitution
{
    public class PrintTemplateSubstition
    {
        private AtomicSubstitutions mAtomicSubstitutions;
        private GridSubstitutions mGridSubstitutions;
        private ImageSubstitutions mImageSubstitutions;

        public PrintTemplateSubstition()
        {
            this.mAtomicSubstitutions = new AtomicSubstitutions();
            this.mGridSubstitutions = new GridSubstitutions();
            this.mImageSubstitutions = new ImageSubstitutions();
        }

        public AtomicSubstitutions AtomicSubstitutions => this.mAtomicSubstitutions;

        public GridSubstitutions GridSubstitutions => this.mGridSubstitutions;

        public ImageSubstitutions ImageSubstitutions => this.mImageSubstitutions;

        /// <summary>
        /// Only the grid substitutions are converted; atomic and image values are left as they are.
        /// </summary>
        public void ConvertToArmenianUnicode()
        {
            this.mGridSubstitutions.ConvertToArmenianUnicode();
        }
    }
}
