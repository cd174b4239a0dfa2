/*
 * Base for editable grid rows that report errors to DevExpress through IDXDataErrorInfo. Each row
 * type registers, once, a map from property name to validator action in a static table shared by
 * all instances. Every instance picks up its type's description at construction and, when caching
 * is on, keeps one cached result per validator. Validate runs the property validators in turn and
 * then the OnValidate hook, stopping at the first critical error. ValidateList validates a whole
 * list sharing one PersistableObject and throws with the row number of the first failure.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using DevExpress.XtraEditors.DXErrorProvider;

namespace QuataVik.Core
{
    public class DocumentGridRow : IDXDataErrorInfo
    {
        /// <summary>
        /// Pairs a validator with its slot in the per-instance cache array.
        /// </summary>
        private class ValidatorIndexPair
        {
            public int Index { get; set; }
            public Action<DocumentGridRow, ErrorInfo> Action { get; set; }
        }
        
        private class ValidatorsDescription
        {
            public bool CacheValidationResults { get; set; }
            public Dictionary<string, ValidatorIndexPair> Validators { get; set; }
        }

        private readonly ValidatorsDescription _validatorsDescription;
        private readonly PropertyValidatorCache[] _validatorsCache;

        /// <summary>
        /// Per-type registry, locked on itself when written. A type with no registration gets an
        /// empty description here on first construction, which turns property validation off for
        /// it.
        /// </summary>
        private static Dictionary<Type, ValidatorsDescription> Validators = new Dictionary<Type, ValidatorsDescription>();

        public PersistableObject PO { get; }
        public bool HasValidationError { get; private set; }

        public DocumentGridRow()
        {
            // Lookup without the lock first; on a miss the lookup is repeated inside the lock so
            // only one description is added per type.
            if (Validators.TryGetValue(GetType(), out var validator))
            {
                _validatorsDescription = validator;
            }
            else
            {
                lock (Validators)
                {
                    if (Validators.TryGetValue(GetType(), out validator))
                    {
                        _validatorsDescription = validator;
                    }
                    else
                    {
                        // No validators were registered before this first instance. Later
                        // RegisterPropertyValidators calls for the type are then ignored, so
                        // registration must happen before any row of the type is built.
                        _validatorsDescription = new ValidatorsDescription();
                        Validators.Add(GetType(), _validatorsDescription);
                    }
                }
            }

            // Every slot starts with ForceValidation true, so the first Validate runs each
            // validator.
            if (_validatorsDescription.CacheValidationResults && _validatorsDescription.Validators != null)
            {
                _validatorsCache = new PropertyValidatorCache[_validatorsDescription.Validators.Count];
                foreach (var validatorPair in _validatorsDescription.Validators)
                {
                    _validatorsCache[validatorPair.Value.Index] = new PropertyValidatorCache
                    {
                        ErrorType = ErrorType.Default,
                        Message = string.Empty,
                        ForceValidation = true
                    };
                }
            }
        }

        public DocumentGridRow(PersistableObject po) : this()
        {
            PO = po ?? throw new ArgumentNullException(nameof(po), "Persistable object must not be null");
        }

        /// <summary>
        /// Registers a type's validators the first time only, and throws ArgumentNullException for
        /// a null map. Indexes run from 0 in the map's enumeration order and size the cache array;
        /// for example, {Name, Qty} gives Name 0 and Qty 1.
        /// </summary>
        protected static void RegisterPropertyValidators(Type type, bool cacheValidationResults, Dictionary<string, Action<DocumentGridRow, ErrorInfo>> validators)
        {
            if (validators == null) throw new ArgumentNullException(nameof(validators), @"Property validators dictionary must not be null");

            lock (Validators)
            {
                if (!Validators.ContainsKey(type))
                {
                    int count = 0;
                    Validators.Add(type, new ValidatorsDescription
                    {
                        CacheValidationResults = cacheValidationResults,
                        Validators = validators.ToDictionary(
                            v => v.Key,
                            v => new ValidatorIndexPair
                            {
                                Index = count++,
                                Action = v.Value
                            }
                        )
                    });
                }
            }
        }

        /// <summary>
        /// Marks the slot as fresh, so Validate and GetPropertyError reuse its error type and
        /// message until a reset.
        /// </summary>
        private void CacheValidationResult(int index, string message, ErrorType errorType)
        {
            _validatorsCache[index].ForceValidation = false;
            _validatorsCache[index].ErrorType = errorType;
            _validatorsCache[index].Message = message;
        }

        /// <summary>
        /// Marks every cached result stale and clears it, doing nothing when caching is off. The
        /// overloads below do the same for named properties and ignore names without a validator.
        /// </summary>
        public void ResetForceValidationBit()
        {
            if (_validatorsDescription.CacheValidationResults)
            {
                for (int i = 0; i < _validatorsCache.Length; i++)
                {
                    _validatorsCache[i].ForceValidation = true;
                    _validatorsCache[i].ErrorType = ErrorType.Default;
                    _validatorsCache[i].Message = string.Empty;
                }
            }
        }

        public void ResetForceValidationBit(string property)
        {
            if (_validatorsDescription.CacheValidationResults)
            {
                ResetForceValidationBitForOneProperty(property);
            }
        }

        public void ResetForceValidationBit(params string[] properties)
        {
            if (_validatorsDescription.CacheValidationResults)
            {
                foreach (var propertyName in properties)
                    ResetForceValidationBitForOneProperty(propertyName);
            }
        }

        private void ResetForceValidationBitForOneProperty(string property)
        {
            if (_validatorsDescription.Validators.TryGetValue(property, out var validatorPair))
            {
                _validatorsCache[validatorPair.Index].ForceValidation = true;
                _validatorsCache[validatorPair.Index].ErrorType = ErrorType.Default;
                _validatorsCache[validatorPair.Index].Message = string.Empty;
            }
        }

        /// <summary>
        /// Resets HasValidationError, then runs or reuses each property validator and finally
        /// OnValidate. The first critical result, including a thrown exception, is left in info and
        /// ends the call. Non-critical results are cleared from info before the next validator, so
        /// only OnValidate can leave a warning behind.
        /// </summary>
        public void Validate(ErrorInfo info)
        {
            HasValidationError = false;

            if (_validatorsDescription.Validators != null)
            {
                foreach (var validatorPair in _validatorsDescription.Validators.Values)
                {
                    bool forceValidation = true;

                    if (_validatorsDescription.CacheValidationResults)
                    {
                        var cache = _validatorsCache[validatorPair.Index];
                        forceValidation = cache.ForceValidation;

                        // A fresh cached critical result is reported without running the
                        // validator, and a fresh non-critical one is skipped entirely.
                        if (!forceValidation && cache.ErrorType == ErrorType.Critical)
                        {
                            HasValidationError = true;
                            info.ErrorType = cache.ErrorType;
                            info.ErrorText = cache.Message;
                            return;
                        }
                    }

                    if (forceValidation)
                    {
                        try
                        {
                            validatorPair.Action(this, info);
                            if (_validatorsDescription.CacheValidationResults)
                                CacheValidationResult(validatorPair.Index, info.ErrorText, info.ErrorType);
                            if (info.ErrorType == ErrorType.Critical)
                            {
                                HasValidationError = true;
                                return;
                            }
                            info.ErrorType = ErrorType.Default;
                            info.ErrorText = string.Empty;
                        }
                        catch (Exception ex)
                        {
                            // An exception counts as a critical error, with its message as the
                            // text, and is cached like any other result.
                            HasValidationError = true;
                            info.ErrorType = ErrorType.Critical;
                            info.ErrorText = ex.Message;
                            if (_validatorsDescription.CacheValidationResults)
                                CacheValidationResult(validatorPair.Index, info.ErrorText, info.ErrorType);
                            return;
                        }
                    }
                }
            }

            try
            {
                // Reached only when no property validator was critical; HasValidationError then
                // follows what the override leaves in info.
                OnValidate(info);
                HasValidationError = info.ErrorType == ErrorType.Critical;
            }
            catch (Exception ex)
            {
                HasValidationError = true;
                info.ErrorType = ErrorType.Critical;
                info.ErrorText = ex.Message;
            }
        }
        
        /// <summary>
        /// Validates into a discarded ErrorInfo, so only HasValidationError and the cache keep the
        /// outcome.
        /// </summary>
        public void ValidateWithoutResponse()
        {
            Validate(new ErrorInfo());
        }

        protected virtual void OnValidate(ErrorInfo info) { }

        /// <summary>
        /// Copies each public instance property of the destination's type that has a getter and a
        /// setter, reading the value from this row. Values are assigned as they are, so
        /// reference-type values end up shared. Because each PropertyInfo is read from this, the
        /// destination's type must be this row's type or a base of it.
        /// </summary>
        public virtual void Clone(object destination)
        {
            foreach (var property in destination.GetType().GetProperties(BindingFlags.Instance | BindingFlags.Public))
            {
                if (property.CanRead && property.CanWrite)
                {
                    property.SetValue(destination, property.GetValue(this, null), null);
                }
            }
        }

        /// <summary>
        /// Validates each row from scratch after clearing its cache, and every row must reference
        /// the same PersistableObject as the first or InvalidOperationException is thrown. When
        /// checkDBCacheRelevance is given, that object's flag is set for the run and restored on
        /// completion or on a critical error. A critical error throws ASException with listName and
        /// the 1-based row number, so a failure in list[2] reports 3. An empty list does nothing.
        /// </summary>
        public static void ValidateList<T>(List<T> list, string listName = null, bool? checkDBCacheRelevance = null)
            where T : DocumentGridRow
        {
            bool oldValue = false;
            PersistableObject po = null;
            ErrorInfo info = new ErrorInfo();

            for (int i = 0; i < list.Count; i++)
            {
                T currentRow = list[i];

                if (i == 0)
                {
                    po = currentRow.PO;

                    if (checkDBCacheRelevance != null)
                    {
                        if (po != null)
                        {
                            oldValue = currentRow.PO.CheckDBCacheRelevance;
                            currentRow.PO.CheckDBCacheRelevance = checkDBCacheRelevance.Value;
                        }
                        else
                        {
                            throw new InvalidOperationException("Persistable object is null, but checkDBCacheRelevance has value.");
                        }
                    }
                }
                else
                {
                    if (!ReferenceEquals(currentRow.PO, po))
                    {
                        throw new InvalidOperationException("Persistable object is not the same for the entire list.");
                    }

                    // Each row after the first starts with a cleared shared ErrorInfo; the first
                    // row uses the new one.
                    info.ErrorType = ErrorType.Default;
                    info.ErrorText = string.Empty;
                }

                currentRow.ResetForceValidationBit();
                currentRow.Validate(info);

                if (info.ErrorType == ErrorType.Critical)
                {
                    if (checkDBCacheRelevance != null)
                        po.CheckDBCacheRelevance = oldValue;

                    throw new ASException(info.ErrorText, listName, i + 1);
                }
            }

            if (po != null && checkDBCacheRelevance != null)
                po.CheckDBCacheRelevance = oldValue;
        }

        #region IDXDataErrorInfo impl.

        /// <summary>
        /// Row-level error query from the grid; it runs the full Validate, so HasValidationError
        /// and the cache are updated as well.
        /// </summary>
        void IDXDataErrorInfo.GetError(ErrorInfo info)
        {
            Validate(info);
        }

        /// <summary>
        /// Checks one property: reuses a fresh cached result, or else runs only that property's
        /// validator, turning an exception into a critical error, and caches the outcome.
        /// Properties without a validator leave info untouched.
        /// </summary>
        void IDXDataErrorInfo.GetPropertyError(string propertyName, ErrorInfo info)
        {
            if (_validatorsDescription.Validators != null && _validatorsDescription.Validators.TryGetValue(propertyName, out var validatorPair))
            {
                if (_validatorsDescription.CacheValidationResults)
                {
                    var cache = _validatorsCache[validatorPair.Index];
                    if (!cache.ForceValidation)
                    {
                        info.ErrorType = cache.ErrorType;
                        info.ErrorText = cache.Message;
                        return;
                    }
                }

                try
                {
                    validatorPair.Action(this, info);
                }
                catch (Exception ex)
                {
                    info.ErrorType = ErrorType.Critical;
                    info.ErrorText = ex.Message;
                }

                if (_validatorsDescription.CacheValidationResults)
                    CacheValidationResult(validatorPair.Index, info.ErrorText, info.ErrorType);
            }
        }

        #endregion
    }
}
