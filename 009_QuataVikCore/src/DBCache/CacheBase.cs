/*
 * Holds one lazily created instance of each cache type for a BusinessObjectsServerBase. Repeated
 * calls get the same instance back until Reset drops it, after which the next call builds a new
 * one on the same server object.
 */
using Microsoft.Practices.EnterpriseLibrary.Logging;


namespace QuataVik.Core.DBCache
{
	public class CacheBase
    {
        private BusinessObjectsServerBase _bos;
        private UsersCache _usersCache;
        private CurrenciesCache _currenciesCache;
        private BanksCache _banksCache;
        private CPAClassifiersCache _classifiersCache;
        private TemplatesCache _templatesCache;
        private TemplatesCache _reportsTemplatesCache;
        private URTemplatesCache _urTemplatesCache;
        private UserAccessCache _userAccessCache;

        /// <summary>
        /// Every cache built later receives this same server object.
        /// </summary>
        public CacheBase(BusinessObjectsServerBase bos) { _bos = bos; }

        public CurrenciesCache Currencies()
        {
            if (_currenciesCache == null)
            {
                _currenciesCache = new CurrenciesCache(_bos);
            }
            return _currenciesCache;
        }
        public BanksCache Banks()
        {
            if (_banksCache == null)
            {
                _banksCache = new BanksCache(_bos);
            }
            return _banksCache;
        }

        public CPAClassifiersCache CPACodes => _classifiersCache ?? (_classifiersCache = new CPAClassifiersCache(_bos));

        /// <summary>
        /// Type "T" gets its own reports cache. Any other value, including the default "D", shares
        /// one instance built with whichever type was asked for first: Templates("X") followed by
        /// Templates() both return a cache created with "X".
        /// </summary>
        public TemplatesCache Templates(string TemplateType = "D")
        {
            if (TemplateType == "T")
            {
                if (_reportsTemplatesCache == null)
                {
                    _reportsTemplatesCache = new TemplatesCache(_bos, TemplateType);
                }
                return _reportsTemplatesCache;
            }
            if (_templatesCache == null)
            {
                _templatesCache = new TemplatesCache(_bos, TemplateType);
            }
            return _templatesCache;
        }
        public URTemplatesCache URTemplates()
        {
            if (_urTemplatesCache == null)
            {
                _urTemplatesCache = new URTemplatesCache(_bos);
            }
            return _urTemplatesCache;
        }
        public UsersCache Users => _usersCache ?? (_usersCache = new UsersCache(_bos));

        public UserAccessCache UserAccess()
        {
            if (_userAccessCache == null)
            {
                _userAccessCache = new UserAccessCache(_bos);
            }
            return _userAccessCache;
        }
        /// <summary>
        /// Nulls the cached instances so the next accessor call builds fresh ones. The users and
        /// CPA code caches are not cleared here and keep their instances.
        /// </summary>
        public virtual void Reset()
        {            
            _currenciesCache = null;
            _banksCache = null;
            _templatesCache = null;
            _urTemplatesCache = null;
            _userAccessCache = null;
            _reportsTemplatesCache = null;
        }
    }
}
