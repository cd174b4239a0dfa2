/*
 * Rebuilds every index of one SQL Server database and can also strip a fixed set of control
 * characters from its nchar and nvarchar columns, reporting each step through the Progeress event.
 * The constructor picks the connection and, in this order, loads the column list (only when
 * cleaning is requested) and the table list, so both lists are fixed before Run starts. Run steps
 * through stored procedures and views, single-user mode, one index rebuild per table, one cleaning
 * UPDATE per column, then multi-user mode. One event-args object is shared by all events, so a
 * handler sees a rising Step and stops the run by setting Cancel.
 */
using System.Data.SqlClient;
using System.Collections.Generic;
using System;

namespace QuataVik.Core.DBManagement
{
    /// <summary>
    /// Carries progress for one Run; the same instance is reused for every event, Step counts up to
    /// TotalSteps, and Exception is filled only when Run has caught a failure.
    /// </summary>
    public class DBIndexerProgeressEventArgs : EventArgs
    {
        public string Message { get; set; }
        public int Step { get; set; }
        public int TotalSteps { get; set; }
        public bool Cancel { get; set; }
        public Exception Exception { get; set; }
    }

    /// <summary>
    /// One user-table column of type nchar or nvarchar that Run cleans of control characters when
    /// deleteSpecSymbols is set.
    /// </summary>
    public class TableColumPair
    {
        public string Table { get;  set;}
        public string Column { get; set; }

        public TableColumPair(string Table, string Column)
        {
            this.Table = Table;
            this.Column = Column;
        }
    }

    public class DBIndexer
    {
        private BusinessObjectsServerBase BOS;
        private SqlConnection connection;
        /// <summary>
        /// True when the constructor opened a connection of its own; only then does Run close it,
        /// while a connection borrowed from BOS stays open.
        /// </summary>
        private bool newConnection;
        private string ServerName;
        private string DBName;
        private bool DeleteSpecSymbols;
        /// <summary>
        /// Names of user tables, read once in the constructor; tables created later are not rebuilt
        /// by this instance.
        /// </summary>
        private List<string> Tables;
        /// <summary>
        /// Stays empty unless deleteSpecSymbols was passed, which keeps the column steps out of
        /// TotalSteps and Run.
        /// </summary>
        private List<TableColumPair> ListOfTableColumnPairs = new List<TableColumPair>();

        public delegate void ProgeressEventHandler(object sender, DBIndexerProgeressEventArgs eventArgs);
        public event ProgeressEventHandler Progeress;
        public DBIndexer(BusinessObjectsServerBase bos, string serverName, string dbName, bool deleteSpecSymbols)
        {
            BOS = bos;
            ServerName = serverName;
            DBName = dbName;
            DeleteSpecSymbols = deleteSpecSymbols;
            // Reuses the business-object server's own connection when the target is its database,
            // otherwise opens a separate connection to DBName on ServerName.
            if (DBName == BOS.DatabaseName)
            {
                connection = BOS.Connection();
                newConnection = false;
            }
            else
            {
                connection = BOS.ConnectionManager().CreateConnection(DBName, ServerName, false);
                newConnection = true;
            }
            if (deleteSpecSymbols)
                FillListOfTableColumnPairs();
            // Both lists are queried here, so constructing the indexer already needs a reachable
            // database.
            Tables = GetTables();
        }

        private List<string> GetTables()
        {
            var result = new List<string>();            
            using (SqlCommand qry = connection.CreateCommand())
            {                
                // Type 'U' limits the list to user tables, so system objects are never rebuilt.
                qry.CommandText = "SELECT NAME FROM sys.objects where type='U'";            
                using (SqlDataReader reader = qry.ExecuteReader())
                {
                    while (reader.Read())
                        result.Add(reader.GetString(0));
                }
            }
            return result;
        }

        public int TotalSteps
        {
            get
            {
                // Counts the stored-procedure, single-user and multi-user steps plus one per table
                // and per column, e.g. 5 tables and 2 columns give 10, the Step value of the
                // multi-user event.
                return Tables.Count + 3 + ListOfTableColumnPairs.Count;
            }
        }

        private void FillListOfTableColumnPairs()
        {
            using (SqlCommand qry = connection.CreateCommand())            
            {
                // Picks fixed-length and variable-length Unicode columns of user tables;
                // max_length of -1 marks nvarchar(max), which is left out. Rows are ordered by
                // table name.
                qry.CommandText =
                "SELECT T.name AS fTABLENAME, C.name AS fCOLUMNNAME FROM sys.objects AS T " +
                " INNER JOIN sys.columns AS C " +
                "  ON T.object_id = C.object_id INNER JOIN sys.types AS P " +
                "  ON C.system_type_id = P.system_type_id WHERE T.type = 'U' AND P.name IN ('nchar', 'nvarchar') " +
                "  AND C.max_length <> -1 ORDER BY T.name ";            
                using (SqlDataReader reader = qry.ExecuteReader())
                {
                    int colTable = reader.GetOrdinal("fTABLENAME");            
                    int colColumn = reader.GetOrdinal("fCOLUMNNAME");            
                    while (reader.Read())            
                        ListOfTableColumnPairs.Add(new TableColumPair(reader.GetString(colTable), reader.GetString(colColumn)));            
                }
            }
        }

        /// <summary>
        /// Each step raises Progeress before doing its work, so a handler that sets Cancel stops
        /// the run before that step starts. Cancelling after single-user mode has been set restores
        /// multi-user mode in the finally block, which also closes the connection.
        /// </summary>
        public void Run()
        {
            // Tracks whether single-user mode is in force, so the error and cancel paths know
            // whether to switch the database back.
            var setMultiUserMode = false;
            DBCreaterBase dbCreater = BOS.GetDBCreater(connection);
            // One args object for the whole run, so Step keeps counting across all the loops
            // below.
            var e = new DBIndexerProgeressEventArgs();
            e.TotalSteps = TotalSteps;
            e.Step = 0;
            e.Cancel = false;
            try
            {
                // Step is raised before the event, so the first event reports step 1, and Cancel
                // is read before any work of that step is done.
                e.Step++;
                e.Message = Resources.CreateSPs;
                if (Progeress != null) Progeress.Invoke(this, e);
                if (e.Cancel) return;
                dbCreater.CreateStoredProcedures();
                dbCreater.CreateViews();

                e.Step++;
                e.Message = Resources.SetDBSingleUserMode;
                if (Progeress != null) Progeress.Invoke(this, e);
                if (e.Cancel) return;
                dbCreater.Set_SINGLE_USER(DBName);
                // Set only after Set_SINGLE_USER returns, so a failure inside that call never
                // triggers a switch back.
                setMultiUserMode = true;

                using (var qry = connection.CreateCommand())
                {
                    // Rebuilds and full-column updates can outlast the default command timeout, so
                    // the reused command gets the long one.
                    qry.CommandTimeout = CommonConstants.LongQueryTimeout;
                    foreach (string s in Tables)
                    {
                        e.Step++;
                        e.Message = String.Format(Resources.IndexingTable, s);
                        if (Progeress != null) Progeress.Invoke(this, e);
                        if (e.Cancel) return;
                        // Doubling ']' keeps the name inside the bracketed identifier, e.g. table
                        // a]b becomes [a]]b].
                        qry.CommandText = "ALTER INDEX ALL ON [" + s.Replace("]", "]]") + "] REBUILD";
                        qry.ExecuteNonQuery();
                    }
                }

                if (DeleteSpecSymbols)
                {
                    using (var qry = connection.CreateCommand())
                    {
                        qry.CommandTimeout = CommonConstants.LongQueryTimeout;
                        // Constraint checking is switched off on every table while text is
                        // rewritten and switched back on afterwards, even if this block throws or
                        // is cancelled part way.
                        qry.CommandText = "EXEC [sys].[sp_MSforeachtable] 'ALTER TABLE ? NOCHECK CONSTRAINT ALL'";
                        qry.ExecuteNonQuery();
                        try
                        {
                            foreach (TableColumPair tableColum in ListOfTableColumnPairs)
                            {
                                e.Step++;
                                e.Message = String.Format(Resources.DeleteIncorrectSymbolsFromTable, tableColum.Table, tableColum.Column);
                                if (Progeress != null) Progeress.Invoke(this, e);
                                if (e.Cancel) return;
                                string table = tableColum.Table.Replace("]", "]]");
                                string column = tableColum.Column.Replace("]", "]]");
                                // Nests ten REPLACE calls: character 9 becomes a space and the
                                // other nine listed codes are deleted; the UPDATE has no WHERE, so
                                // every row of the column is rewritten.
                                qry.CommandText =
                                    "UPDATE [" + table + "] SET [" + column + "] = " +
                                    "REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE([" + column + "] " +
                                    ",CHAR(9),' '),CHAR(13),''),CHAR(10),''),CHAR(2),''),CHAR(7),''),CHAR(20),'') " +
                                    ",CHAR(12),''),CHAR(5),''),CHAR(6),''),CHAR(25),'') ";
                                qry.ExecuteNonQuery();
                            }
                        }
                        finally
                        {
                            qry.CommandText = "EXEC [sys].[sp_MSforeachtable] 'ALTER TABLE ? CHECK CONSTRAINT ALL'";
                            qry.ExecuteNonQuery();
                        }
                    }
                }

                e.Step++;
                e.Message = Resources.SetDBMultiUserMode;
                if (Progeress != null) Progeress.Invoke(this, e);
                if (e.Cancel) return;
                dbCreater.Set_MULTI_USER(DBName);
                setMultiUserMode = false;
                // The success event keeps the last step number and comes after setMultiUserMode is
                // cleared, so a Cancel set here changes nothing.
                e.Message = Resources.ReindexingSuccesfully;
                if (Progeress != null) Progeress.Invoke(this, e);
            }
            catch (Exception ex)
            {
                // The exception is not rethrown; callers learn of the failure only through this
                // event and its Exception property.
                e.Exception = ex;
                e.Message = Resources.ReindexingFailed;
                if (Progeress != null) Progeress.Invoke(this, e);
                // Switches the database back right away when the failure came after single-user
                // mode was set.
                if (setMultiUserMode) dbCreater.Set_MULTI_USER(DBName);
            }
            finally
            {
                // Handles a cancelled run still in single-user mode; the Exception check skips it
                // after a failure, when the catch block has already restored multi-user mode.
                if (setMultiUserMode && e.Cancel && e.Exception == null) dbCreater.Set_MULTI_USER(DBName);
                // Closes only a connection this indexer opened, leaving the shared BOS connection
                // open.
                if (newConnection) connection.Close();
            }
        }
    }
}
