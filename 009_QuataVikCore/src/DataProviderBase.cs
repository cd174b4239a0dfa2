/*
 * Loads typed rows in one of two ways: by running a SQL command and reading each record through
 * overridable hooks, or by letting a derived class fill the rows itself. It can then compute
 * schema-driven dynamic values, and that pass may drop rows. Execute drives the sequence
 * MakeSQLCommand, MakeLockReplacements, ExecuteReader, BeforeFillRows, ProcessDataReaderRow per
 * record, then AfterFillRows and the dynamic-value pass. Progress goes through one reused
 * RowProcessedCallbackArgs whose Cancel flag stops work. CancelSQLExecution shares the command and
 * a small state value with Execute under a lock on the command, and attributed parameters are read
 * and written by name through reflection.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Reflection;
using QuataVik.Core.MetaData;

namespace QuataVik.Core
{
	/// <summary>
	/// One instance is reused for a whole Execute call. Rows refers to the live row list being
	/// filled, and a callback sets Cancel to stop reading or to stop the dynamic-value pass.
	/// </summary>
	public class RowProcessedCallbackArgs
	{
		public int Count { get; set; }
		/// <summary>
		/// 0 if not known before process.
		/// </summary>
		public int TotalCount { get; set; }
		public string ProcessingPhase { get; set; }
		public bool Cancel { get; set; }
		public Object Rows { get; set; }
		public RowProcessedCallbackArgs()
		{
			Count = 0;
			TotalCount = 0;
			ProcessingPhase = null;
			Cancel = false;
			Rows = null;
		}
	}

	public abstract class DataProviderBase<T,B> : IDataProvider where B : BusinessObjectsServerBase
	{
		protected B BOS;
        protected bool UpdateMode;
        //Contains pairs of Key and Value.
        protected Dictionary<string, string> mKeyValuesDict;
        /// <summary>
        /// Replaced with a new list at the start of every Execute, so a list returned by an earlier
        /// call is not changed by later loads.
        /// </summary>
        protected List<T> Rows { get; set; }

        /// <summary>
        /// When true, Execute's finally block and CancelSQLExecution close the command's
        /// connection.
        /// </summary>
        public bool UsingSeperateConnection { get; set;  }

		public LockReplacmentMode LockMode { get; set; }

		public ExtendableRowSchema Schema { get; set; }

		public DataProviderBase(B BOS)
		{
			this.BOS = BOS;
			UsingSeperateConnection = false;
			LockMode = LockReplacmentMode.None;
			mColumns = null;
		}
        
        /// <summary>
        /// Returns true for SQL based providers wich fill Rows from SQLCommadn.
        /// If returns false run method FillData then return automaticly returned Rows if not changed.
        /// </summary>
        public virtual bool IsSSQLBased { get { return true; } }
       


        /// <summary>
        /// Put all loaded ExtendableRow objects to Rows.
        /// </summary>
        /// <param name="callback"></param>
        protected virtual void FillData(RowProcessedCallback callback, ref byte[] TS) { }

        /// <summary>
        /// Constract SQLCommand object and return it. If SQL builder added note only 
        /// the required field or expression. Do not call ExecuteReader, this is
        /// made by Execute method.
        /// </summary>
        /// <returns></returns>
        protected virtual SqlCommand MakeSQLCommand() { return null; }

        /// <summary>
        /// Fill Row object from data base row. To add more columns use Source proprety.
        /// </summary>
        /// <param name="reader"></param>
        protected virtual void ProcessDataReaderRow(SqlDataReader reader) { }

        /// <summary>
        /// Called after SqlCommad executed, use can parse all columns, or initiate with MasterRow
        /// some common information.
        /// </summary>
        /// <param name="reader"></param>
        protected virtual void BeforeFillRows(SqlDataReader reader) { }

        /// <summary>
        /// After data filling process optionaly call RowProcessedCallback delegat.
        /// </summary>
        /// <param name="callback"></param>
        protected virtual void AfterFillRows(RowProcessedCallback callback) { }

        protected virtual CommandBehavior CommandBehaviorFlag { get { return CommandBehavior.Default; } }




        #region "IEntityCollection"

        /// <summary>
        /// Derived providers override this to enable the key/value accessors; with the base value
        /// of false, every call to them throws.
        /// </summary>
        public virtual bool EnableKeyValuesDictionary
        {
            get { return false; }
        }

        /// <summary>
        /// Get Value in mKeyValuesDict dictionary by key.
        /// if it is empty returns "". If key does not present returns "???".
        /// </summary>
        /// <param name="Key"></param>
        public virtual string GetValueByKey(string Key)
        {
            // Throws before any lookup if the dictionary is disabled or was never assigned. A
            // whitespace-only key counts as empty and returns "".
            CheckEnableKeyValuesDictionary();
            if (!string.IsNullOrWhiteSpace(Key))
            {
                string value;
                if (mKeyValuesDict.TryGetValue(Key, out value))
                    return value;
                return "???";
            }
            return "";
        }

		public Dictionary<string, string> GetKeyValuesDictionary
        {
            get
            {
                CheckEnableKeyValuesDictionary();
                return mKeyValuesDict;
            }
        }

        /// <summary>
        /// Covers two separate failures: the provider disables the feature, or it enables the
        /// feature but mKeyValuesDict was never assigned, which is the state the base class leaves
        /// it in.
        /// </summary>
        private void CheckEnableKeyValuesDictionary()
        {
            if (!EnableKeyValuesDictionary)
                throw new InvalidOperationException("For this data provider EnableKeyValuesDictionary is False");
            if (mKeyValuesDict == null)
                throw new InvalidOperationException("Data provider not filling KeyValuesDictionary");
        }
        /// <summary>
        /// The base class never asks for a reload; a provider that records timestamps for FillTS
        /// can override this to compare them with CachedTS.
        /// </summary>
        public virtual bool ReloadRequired(byte[] CachedTS)
        {
            return false;
        }

        #endregion "IEntityCollection"



        protected void AddRow(T row)
        {
            Rows.Add(row);
        }

        protected void SetRows(List<T> RowsList)
        {
            Rows = RowsList;
        }

        public List<T> GetRows()
        {
            return Rows;
        }

        /// <summary>
        /// Rows is recreated and cmdExecState reset to 0 first, so a CancelSQLExecution call made
        /// before Execute starts has no effect on this run.
        /// </summary>
        public List<T> Execute(RowProcessedCallback callback = null)
        {
            RowProcessedCallbackArgs args = new RowProcessedCallbackArgs();
            cmdExecState = 0;
            Rows = new List<T>();
            args.ProcessingPhase = QuataVik.Core.Resources.LoadedRows;
            args.Rows = Rows;
            args.Count = 0;

            if (IsSSQLBased)
            {
                // The command is kept in _cmd so that CancelSQLExecution, called from another
                // thread, can reach it. The using block disposes the command and the finally block
                // clears the field.
                this._cmd = MakeSQLCommand();
                if (this._cmd == null)
                    throw new InvalidOperationException("For SQL based data providers MakeSQLCommand method must return SQL Command");
                try
                {
                    using (this._cmd)
                    {
                        MakeLockReplacements(this._cmd);

                        // State 1 marks the window in which CancelSQLExecution may call Cancel on
                        // the command, and the lock keeps this change and a concurrent cancel from
                        // interleaving.
                        lock(_cmd)
                        {
                            cmdExecState = 1;
                        }

                        using (SqlDataReader reader = this._cmd.ExecuteReader(CommandBehaviorFlag))
                        {
                            // Moves to state 2 only if no cancel arrived while ExecuteReader ran.
                            // If CancelSQLExecution set state 3, no rows are read and the reader
                            // is simply disposed.
                            lock (_cmd)
                            {
                                if (cmdExecState == 1)
                                {
                                   cmdExecState = 2;
                                }

                            }
                            if (cmdExecState == 2)
                            {
                                BeforeFillRows(reader);
                            
                                while (reader.Read())
                                {
                                    ProcessDataReaderRow(reader);
                                    // args.Count advances only when a callback exists. The
                                    // callback runs after every record and can stop reading by
                                    // setting Cancel, and rows already processed are kept.
                                    if (callback != null)
                                    {
                                        args.Count += 1;
                                        callback(args);
                                        if (args.Cancel)
                                            break;
                                    }
                                }
                            }
                        }
                    }
                }
                finally
                {
                    if (this.UsingSeperateConnection)
                        this._cmd.Connection.Close();
                    this._cmd = null;
                }
            }
            else
            {
                // A non-SQL provider may pass back a timestamp through TS, and a copy is stored
                // for FillTS so later changes to the provider's array do not affect it. When TS
                // stays null, mTS keeps its previous value.
                byte[] TS = null;
                FillData(callback, ref TS);
                if (TS != null)
                    mTS = (byte[])TS.Clone();
            }

			// Schema determinete Dynamic Values

			AfterFillRows(callback);
			// This whole pass is skipped when loading was cancelled or there is no schema;
			// AfterFillRows still runs in both cases.
			if (Schema != null && !args.Cancel)
			{
				args.ProcessingPhase = QuataVik.Core.Resources.DynamicValuesCalculated;
				args.Count = 0;
				// The same args object restarts Count at 0 and reports the known total, with one
				// callback before any row is processed.
				args.TotalCount = Rows.Count;
				if (callback != null)
				{
					callback(args);
				}

				// The handler receives the server object and the schema parameters before
				// BeforeLoad is called, so it is set up before rows compute their values.
				if (Schema.ExtentionHandler != null && Schema.ExtentionHandlerEnabled)
				{
					Schema.ExtentionHandler.SetBOS(BOS);
					Schema.ExtentionHandler.SetParameters(Schema.Parameters);
					Schema.ExtentionHandler.BeforeLoad(false);
				}

				//store index of rows to be removed in order to process them later in reverse order
				int i = 0;
				var removeRowsIndex = new List<int>();
				//Notify callback function roughly 50 times.
				int CallbackCount = 50; 
				int CallbackDivider = 0;

				// Rows must be ExtendableRow instances here, because the as-cast yields null for
				// any other T and the method call then fails.
				for (i = 0; i < Rows.Count; i++)
				{
					// A Cancel set by the callback drops the current row and all later ones.
					// Indices already queued for removal are all below i, so they stay valid after
					// RemoveRange.
					if (args.Cancel)
					{
						Rows.RemoveRange(i, Rows.Count - i);
						break;
					}

					if (!(Rows[i] as ExtendableRow).CalculateDynamicValues())
					{
						removeRowsIndex.Add(i);
					}

					if (callback != null)
					{
						args.Count += 1;
						// Throttles progress: the threshold grows by Rows.Count / 50 after each
						// call. With 1000 rows the step is 20 and calls come at counts 1, 21, 41
						// and so on. With fewer than 50 rows the step is 0, so every row triggers
						// a call.
						if (CallbackDivider < args.Count)
						{
							callback(args);
							CallbackDivider += Rows.Count / CallbackCount;
						}
					}
				}
				if (removeRowsIndex.Count > 0)
				{
					// Removing from the highest index down keeps the lower stored indices pointing
					// at the same rows. For rows 2 and 5, removing 2 first would shift the old row
					// 5 to index 4.
					for (i = removeRowsIndex.Count - 1; i >= 0; i--)
					{
						Rows.RemoveAt(removeRowsIndex[i]);
					}
				}

			}

			return Rows;
        }
        byte[] mTS;

        /// <summary>
        /// Returns the copy stored by the last non-SQL fill that supplied a timestamp, or null if
        /// none has; the SQL path never sets it.
        /// </summary>
        public byte[] FillTS()
        {
            return mTS;
        }



        /// <summary>
        /// With None the text is left untouched, including any #Lock# placeholder. Otherwise every
        /// #Lock# is replaced, so under ReadCommitted "WITH (#Lock#)" becomes "WITH
        /// (READCOMMITTED)".
        /// </summary>
        protected void MakeLockReplacements(SqlCommand cmd)
        {
            if (LockMode != LockReplacmentMode.None)
            {
                if (LockMode == LockReplacmentMode.ReadUnCommitted)
                {
                    cmd.CommandText = cmd.CommandText.Replace("#Lock#", "READUNCOMMITTED");
                }
                else if (LockMode == LockReplacmentMode.ReadCommitted)
                {
                    cmd.CommandText = cmd.CommandText.Replace("#Lock#", "READCOMMITTED");
                }
                else if (LockMode == LockReplacmentMode.RepeatableRead)
                {
                    cmd.CommandText = cmd.CommandText.Replace("#Lock#", "REPEATABLEREAD");
                }
            }
        }

        SqlCommand _cmd;
        int cmdExecState; //0 - not executed, 1 - execute started, 2 - data ready (calback enabled), 3 - execute canceled

        /// <summary>
        /// Only a command in state 1, executing but not yet returning a reader, is cancelled. Once
        /// rows are being read the state is 2 and this method does nothing, which leaves the
        /// callback's Cancel flag as the way to stop. With no command present it just records state
        /// 3, which the next Execute resets.
        /// </summary>
        public void CancelSQLExecution()
        {
            if (_cmd != null)
            {
                lock (_cmd)
                {
                    if (cmdExecState == 1)
                    {
                        _cmd.Cancel();
                        if (this.UsingSeperateConnection)
                            this._cmd.Connection.Close();
                        cmdExecState = 3;
                    }
                }
            }
            else
                cmdExecState = 3;
        }

        /// <summary>
        /// Runs the typed Execute and copies its rows into a new list through an as-cast, so a T
        /// that is not an ExtendableRow appears as a null entry.
        /// </summary>
        List<ExtendableRow> IDataProvider.Execute(RowProcessedCallback callback)
        {
            Execute(callback);
            List<ExtendableRow> result = new List<ExtendableRow>(Rows.Count);
            foreach (T item in Rows)
                result.Add(item as ExtendableRow);
            return result;
        }

        public Type RowType
        {
            get
            {
                return typeof(T);
            }
        }

        DataColumnsCollection mColumns;
        /// <summary>
        /// Created empty on first access and then reused, so columns added through the returned
        /// collection persist for this provider.
        /// </summary>
        public DataColumnsCollection Columns
        {
            get
            {
                if (mColumns == null)
                {
                    mColumns = new DataColumnsCollection();
                }
                return mColumns;
            }
        }

        ExtendableRowSchema IDataProvider.Schema { get { return Schema; } }

        Dictionary<string, PropertyInfo> mParams;

        /// <summary>
        /// Lookups go through the name-to-property map that InitParams builds lazily, and an
        /// unknown name throws InvalidOperationException in both get and set.
        /// </summary>
        object IDataProvider.this[string name] { get
        {
            if (mParams == null)
                InitParams();
            PropertyInfo pInfo;
            if (mParams.TryGetValue(name, out pInfo))
            {
                return pInfo.GetValue(this, null);
            }
            else
                throw new InvalidOperationException("Invalid parameter name '" + name + "'.");
        }

        set
        {
            if (mParams == null)
                InitParams();
            PropertyInfo pInfo;
            if (mParams.TryGetValue(name, out pInfo))
            {
                Type pType = pInfo.PropertyType;
                // Null is stored only for reference or Nullable<T> properties and is silently
                // ignored otherwise. A value whose type matches the property, or the property's
                // nullable underlying type, is stored as is. A decimal property accepts
                // convertible values, so int 5 becomes 5m. Any other type mismatch is ignored
                // without error.
                if ((value == null) && (!pType.IsValueType || Nullable.GetUnderlyingType(pType) != null))
                    pInfo.SetValue(this, value, null);
                else if (value == null)
                    return;
                else if ((pType == value.GetType()) || (Nullable.GetUnderlyingType(pType) == value.GetType()))
                    pInfo.SetValue(this, value, null);
                else if (pType == typeof(decimal))
                    pInfo.SetValue(this, Convert.ToDecimal(value), null);
            }
            else
                throw new InvalidOperationException("Invalid parameter name '" + name + "'.");
        } }

        /// <summary>
        /// Scans the public properties of the runtime type, so parameters declared on derived
        /// providers are found. The key is the attribute's Name, or the property name when that is
        /// blank. Two properties mapped to the same key make Dictionary.Add throw
        /// ArgumentException.
        /// </summary>
        private void InitParams()
        {
            mParams = new Dictionary<string, PropertyInfo>();
            foreach (PropertyInfo pInfo in this.GetType().GetProperties())
            {
                object[] attributes = pInfo.GetCustomAttributes(typeof(DataProviderParameterAttribute), false);
                if (attributes.Length > 0)
                {
                    DataProviderParameterAttribute attr = (DataProviderParameterAttribute)attributes[0];
                    if (string.IsNullOrWhiteSpace(attr.Name))
                        mParams.Add(pInfo.Name, pInfo);
                    else
                        mParams.Add(attr.Name, pInfo);
                }
            }
        }

        /// <summary>
        /// Exposes the same cached map the indexer uses, built on first use.
        /// </summary>
        public Dictionary<string, PropertyInfo> ParametersInfo
        {
            get
            {
                if (mParams == null)
                    InitParams();
                return mParams;
            }
        }
    }

    [System.AttributeUsage(AttributeTargets.Property, Inherited = true, AllowMultiple = false)]
    public class DataProviderParameterAttribute : System.Attribute
    {
        public string Name { get; set; }

        public DataProviderParameterAttribute()
        {
            Name = string.Empty;
        }

        /// <summary>
        /// Trims the given name, so a null argument throws NullReferenceException from Trim.
        /// </summary>
        public DataProviderParameterAttribute(string Name)
        {
            this.Name = Name.Trim();
        }
    }
}
