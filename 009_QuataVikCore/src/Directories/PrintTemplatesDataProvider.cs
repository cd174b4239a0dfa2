/*
 * Serves a fixed list of print templates as provider rows without touching the database. The
 * constructor copies the caller's list, FillData adds each template in that order, and
 * ReloadRequired always returns false, so the rows never change once loaded.
 */
using System;
using System.Collections.Generic;


namespace QuataVik.Core.Directories
{
    #region Templates DataProvider

    public class PrintTemplatesDataProvider : DataProviderBase<PrintTemplate, BusinessObjectsServerBase>
    {
        private List<PrintTemplate> mList;
        public PrintTemplatesDataProvider(BusinessObjectsServerBase BOS, List<PrintTemplate> list)
            : base(BOS)
        {
            mList = new List<PrintTemplate>();
            mList.AddRange(list);
        }

        #region DataProviderBase Members

        public override bool IsSSQLBased { get { return false; } }

        protected override void FillData(RowProcessedCallback callback, ref Byte[] TS)
        {
            foreach (PrintTemplate template in mList)
                AddRow(template);
        }

        public override bool ReloadRequired(byte[] CachedTS)
        {
            return false;
        }

        #endregion
    }
    #endregion
}
