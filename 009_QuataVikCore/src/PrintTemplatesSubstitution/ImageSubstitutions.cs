using System;
using System.Collections.Generic;

using QuataVik.Core.Text;

namespace QuataVik.Core.PrintTemplatesSubstitution
{
    /// <summary>
    /// Նկարային փոփոխականների անունների բառարանը
    /// </summary>
    public class ImageSubstitutions
    {
        /// <summary>
        /// Maps each name to its image. Unlike the text and grid sets, the dictionary is exposed
        /// only inside the assembly.
        /// </summary>
        private Dictionary<String, PrintTemplateSubstitionImage> mSubstitutions;

        internal ImageSubstitutions()
        {
            mSubstitutions = new Dictionary<string, PrintTemplateSubstitionImage>();
        }

        /// <summary>
        /// Փոփոխականների բառարանը
        /// </summary>
        internal Dictionary<String, PrintTemplateSubstitionImage> Substitutions
        {
            get
            {
                return mSubstitutions;
            }
        }
        
        /// <summary>
        /// Փոփոխականների քանակը
        /// </summary>
        /// <returns></returns>
        public Int32 Count()
        {
            return mSubstitutions.Count;
        }

        /// <summary>
        /// Տվյալ անվամբ փոփոխականի առկայությունը
        /// </summary>
        /// <param name="name">Փոփոխականի անունը</param>
        /// <returns></returns>
        public Boolean Contains(String name)
        {
            return mSubstitutions.ContainsKey(name);
        }

        /// <summary>
        /// Տվյալ անվամբ փոփոխականի բառարանային մուտքը (փոփոխականն ինքը)
        /// </summary>
        /// <param name="name">Փոփոխականի անունը</param>
        /// <returns></returns>
        public PrintTemplateSubstitionImage Value(String name)
        {
            // A missing name throws KeyNotFoundException.
            return mSubstitutions[name];
        }

        /// <summary>
        /// Փոփոխականի ավելացումը բառարան
        /// </summary>
        /// <param name="name">Փոփոխականի անունը</param>
        /// <param name="fileName">Նկարի ֆայլի անունը</param>
        /// <param name="width">Նկարի լայնությունը</param>
        /// <param name="height">Նկարի բարձրությունը</param>
        public void Add(String name, String fileName, Double width, Double height)
        {
            // A duplicate or null name throws. The file name, width and height are passed to the
            // image as given, without checks.
            mSubstitutions.Add(name, new PrintTemplateSubstitionImage(name, fileName, width, height));
        }

        #region Internal Members
        /// <summary>
        /// Returns a new list on every call, sorted by
        /// PrintTemplateSubstitionImage.CompareByNameLength. An empty dictionary gives an empty
        /// list.
        /// </summary>
        internal List<PrintTemplateSubstitionImage> GetSortedByLengthSubstitutions()
        {
            List<PrintTemplateSubstitionImage> substitutionsList = new List<PrintTemplateSubstitionImage>();
            if (mSubstitutions.Count > 0)
            {
                PrintTemplateSubstitionImage[] substitutionsArray = new PrintTemplateSubstitionImage[mSubstitutions.Count];
                // The values are copied into an array, so sorting never touches the dictionary
                // itself.
                mSubstitutions.Values.CopyTo(substitutionsArray, 0);
                Array.Sort<PrintTemplateSubstitionImage>(substitutionsArray, PrintTemplateSubstitionImage.CompareByNameLength);
                substitutionsList.AddRange(substitutionsArray);
            }
            return substitutionsList;
        }
        #endregion
    }
}
