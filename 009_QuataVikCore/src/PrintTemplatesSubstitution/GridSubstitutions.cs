using System;
using System.Collections.Generic;

namespace QuataVik.Core.PrintTemplatesSubstitution
{
    /// <summary>
    /// Աղյուսակային փոփոխականների անունների բառարանը
    /// </summary>
    public class GridSubstitutions
    {
        /// <summary>
        /// Maps each name to its grid. Every grid is created by Add and carries the same name as
        /// its key.
        /// </summary>
        private Dictionary<String, PrintTemplateSubstitionGrid> mSubstitutions;

        internal GridSubstitutions()
        {
            mSubstitutions = new Dictionary<string, PrintTemplateSubstitionGrid>();
        }

        /// <summary>
        /// Փոփոխականների բառարանը
        /// </summary>
        public Dictionary<String, PrintTemplateSubstitionGrid> Substitutions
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
        public PrintTemplateSubstitionGrid Value(String name)
        {
            // A missing name throws KeyNotFoundException.
            return mSubstitutions[name];
        }

        /// <summary>
        /// Փոփոխականի ավելացումը բառարանին։<br></br> 
        /// Կանչից անմիջապես հետո կարելի է լրացնել նորաստեղծ փոփոխականի արժեքային դաշտերը
        /// </summary>
        /// <param name="name">Փոփոխականի անունը</param>
        public void Add(String name)
        {
            // A duplicate or null name throws. The grid starts empty and is filled through
            // Value(name) afterwards.
            mSubstitutions.Add(name, new PrintTemplateSubstitionGrid(name));
        }

        #region Internal Members
        /// <summary>
        /// Converts every grid in place, so a second call converts the already converted grids
        /// again.
        /// </summary>
        internal void ConvertToArmenianUnicode()
        {
            if (mSubstitutions != null)
            {
                foreach (var value in mSubstitutions)
                {
                    value.Value.ConvertToArmenianUnicode();
                }
            }
        }
        #endregion
    }
}
