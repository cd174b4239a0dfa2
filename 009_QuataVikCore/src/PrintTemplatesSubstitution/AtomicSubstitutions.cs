/*
 * Keeps a dictionary of text substitution codes mapped to their values, each value passed through
 * StringConverter.RemoveXMLRestrictedCharacters when added through Add. Callers inside the
 * assembly create the instance, fill it with Add, and query it with Contains, Value and Count.
 * GetSortedByLengthSubstitutions copies the entries into AtomicSubstitution pairs ordered longest
 * code first, so a longer code always comes ahead of any shorter code, such as a prefix of it.
 */
using System;
using System.Collections.Generic;

using QuataVik.Core.Text;

namespace QuataVik.Core.PrintTemplatesSubstitution
{
    /// <summary>
    /// Տողային փոփոխականների կոդերի և արժեքների բառարանը
    /// </summary>
    public class AtomicSubstitutions
    {
        /// <summary>
        /// Keyed by code; Dictionary rules apply, so a null code throws on Add or lookup.
        /// </summary>
        private Dictionary<String, String> mSubstitutions;

        /// <summary>
        /// Internal, so only code in this assembly can create an instance.
        /// </summary>
        internal AtomicSubstitutions()
        {
            mSubstitutions = new Dictionary<string, string>();
        }

        /// <summary>
        /// Փոփոխականների բառարանը
        /// </summary>
        public Dictionary<String, String> Substitutions
        {
            // Returns the live dictionary, not a copy; entries added through it skip the character
            // cleanup that Add applies.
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
        /// Տվյալ կոդի փոփոխականի առկայությունը
        /// </summary>
        /// <param name="code"></param>
        /// <returns></returns>
        public Boolean Contains(String code)
        {
            return mSubstitutions.ContainsKey(code);
        }

        /// <summary>
        /// Փոփոխականի արժեքը տվյալ կոդի
        /// </summary>
        /// <param name="code">Կոդը</param>
        /// <returns></returns>
        public String Value(String code)
        {
            // Throws KeyNotFoundException for an unknown code; call Contains first when the code
            // may be absent.
            return mSubstitutions[code];
        }

        /// <summary>
        /// Փոփոխականի ավելացումը բառարան
        /// </summary>
        /// <param name="code">Կոդը</param>
        /// <param name="value">Արժեքը</param>
        public void Add(String code, String value)
        {
            // Adding a code that is already present throws ArgumentException rather than
            // overwriting.
            mSubstitutions.Add(code, StringConverter.RemoveXMLRestrictedCharacters(value));
        }

        #region Internal Members
        internal List<AtomicSubstitution> GetSortedByLengthSubstitutions()
        {
            List<AtomicSubstitution> substitutionsList = new List<AtomicSubstitution>();
            // An empty dictionary yields an empty list, never null.
            if (mSubstitutions.Count > 0)
            {
                AtomicSubstitution[] substitutionsArray = new AtomicSubstitution[mSubstitutions.Count];
                Int32 i = 0;
                foreach (KeyValuePair<String, String> item in mSubstitutions)
                {
                    // Each pair is a fresh AtomicSubstitution, so reordering the list leaves the
                    // dictionary untouched.
                    substitutionsArray[i++] = new AtomicSubstitution(item.Key, item.Value);
                }
                Array.Sort<AtomicSubstitution>(substitutionsArray, AtomicSubstitution.CompareByNameLength);
                substitutionsList.AddRange(substitutionsArray);
            }
            return substitutionsList;
        }
        #endregion

        #region Nested Types
        internal class AtomicSubstitution
        {
            public String Code;
            public String Value;

            public AtomicSubstitution(String code, String value)
            {
                this.Code = code;
                this.Value = value;
            }

            /// <summary>
            /// Orders by code length descending, then by String.CompareTo for equal lengths; null
            /// items and null codes sort after all others.
            /// </summary>
            internal static int CompareByNameLength(AtomicSubstitution x, AtomicSubstitution y)
            {
                if (x != null)
                {
                    if (y != null)
                    {
                        if (x.Code != null)
                        {
                            if (y.Code != null)
                            {
                                // Negating the length comparison reverses it: for "ABC" against
                                // "AB", 3.CompareTo(2) is 1, giving -1, so "ABC" is placed first;
                                // "X" then comes after "AB".
                                Int32 result = 0 - x.Code.Length.CompareTo(y.Code.Length);
                                if (result != 0)
                                {
                                    return result;
                                }
                                else
                                {
                                    return x.Code.CompareTo(y.Code);
                                }
                            }
                            else
                            {
                                return -1;
                            }
                        }
                        else
                        {
                            if (y.Code == null)
                            {
                                return 0;
                            }
                            else
                            {
                                return 1;
                            }
                        }
                    }
                    else
                    {
                        return -1;
                    }
                }
                else
                {
                    if (y == null)
                    {
                        return 0;
                    }
                    else
                    {
                        return 1;
                    }
                }
            }
        }
        #endregion
    }
}
