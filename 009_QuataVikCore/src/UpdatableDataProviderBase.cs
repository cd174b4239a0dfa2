/*
 * Adds a second load path, GetUpdatedRows, that fetches rows for a given key. The rows come either
 * through a subclass-supplied SqlCommand or through an overridable fill method. Both paths write
 * into the inherited Rows list and then run AfterFillRows. When a schema is present, the method
 * also drops rows whose dynamic values fail to calculate.
 */
using QuataVik.Core.MetaData;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using Ionic.Zlib;





namespace QuataVik.Core
{
    public abstract class UpdatableDataProviderBase<T, B> : DataProviderBase<T, B>
        where B : BusinessObjectsServerBase
    {
        public UpdatableDataProviderBase(B BOS)
            : base(BOS)
        {
        }

        #region Method GetUpdatedRows

        /// <summary>
        /// SQL-based subclasses must override this; the base null makes GetUpdatedRows throw
        /// InvalidOperationException.
        /// </summary>
        protected virtual SqlCommand MakeUpdatedSQLCommand(object key)
        {
            return null;
        }

        public List<T> GetUpdatedRows(object key)
        {
            // Rows is replaced rather than cleared, so a list returned by an earlier call is left
            // as it was.
            Rows = new List<T>();
            if (IsSSQLBased)
            {
                SqlCommand sqlCmd = MakeUpdatedSQLCommand(key);
                if (sqlCmd == null)
                    throw new InvalidOperationException("For SQL based data providers GetUpdatedRows method must return SQL Command");

                using (sqlCmd)
                {
                    // Lock replacements are applied to the command before it executes.
                    MakeLockReplacements(sqlCmd);
                    using (SqlDataReader reader = sqlCmd.ExecuteReader(CommandBehaviorFlag))
                    {
                        BeforeFillRows(reader);
                        while (reader.Read())
                        {
                            ProcessDataReaderRow(reader);
                        }
                    }
                }
                // When the provider runs on its own connection, that connection is closed once
                // reading is done.
                if (UsingSeperateConnection)
                {
                    sqlCmd.Connection.Close();
                }
            }
            else
            {
                FillUpdatedRows(key);
            }

            AfterFillRows(null);
            // On user report trace if any row does not match to external filter condition and remove it
            if (Schema != null)
            {
                if (Schema.ExtentionHandler != null && Schema.ExtentionHandlerEnabled)
                {
                    Schema.ExtentionHandler.BeforeLoad(true);
                }

                // Rows to drop are collected first because removing from Rows inside its own
                // foreach would throw InvalidOperationException.
                List<T> lstRemove = new List<T>();
                foreach (T item in Rows)
                {
                    if (!(item as ExtendableRow).CalculateDynamicValues())
                    {
                        lstRemove.Add(item);
                    }
                }
                if (lstRemove.Count > 0)
                {
                    foreach (T item in lstRemove)
                    {
                        Rows.Remove(item);
                    }
                }
            }
            return Rows;
        }

        /// <summary>
        /// Non-SQL subclasses override this to fill Rows for the key; the base leaves Rows empty.
        /// </summary>
        protected virtual void FillUpdatedRows(object key)
        {
        }

        #endregion Method GetUpdatedRows
    }
}
