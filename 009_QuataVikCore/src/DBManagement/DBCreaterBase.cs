/*
 * Builds and maintains a SQL Server schema over one shared SqlConnection by composing T-SQL text
 * in C# strings or StringBuilders and running it with ExecuteNonQuery, ExecuteScalar or
 * ExecuteReader. Each table builder issues a CREATE TABLE and then its index statements. The
 * procedure and function builders drop the object by name first (DeleteSP or the Drop_ methods)
 * and then issue CREATE, so they can be rerun against an existing database. The parameterized
 * existence helpers query the catalog views and let methods such as DeleteTable and
 * ChangeTemplates_fTYPE act only when needed. Derived classes implement CreateStoredProcedures and
 * CreateViews and choose which protected builders run, and in what order.
 */
using System;
using System.Data.SqlClient;
using System.Text;
namespace QuataVik.Core.DBManagement {
    /// <summary>
    /// Base for schema creators; every member works through the connection field, and a derived
    /// class adds its own procedures and views on top of these shared tables and procedures.
    /// </summary>
    public abstract class DBCreaterBase {
        /// <summary>
        /// Shared by every method here; none of them opens or closes it, so the caller must open it
        /// before any builder runs, because SqlCommand execution needs an open connection.
        /// </summary>
        protected SqlConnection connection;
        
        /// <summary>
        /// Derived classes create their project-specific procedures here, typically by pairing
        /// DeleteSP with CREATE PROCEDURE as the protected CreateSP methods below do.
        /// </summary>
        public abstract void CreateStoredProcedures();
        public abstract void CreateViews();
        /// <summary>
        /// Only stores the reference; it does not validate or open the connection, so a null or
        /// closed connection fails on the first command rather than here.
        /// </summary>
        public DBCreaterBase(SqlConnection conn) {
            this.connection = conn;
        }

        #region Common CLR functions
        /// <summary>
        /// CREATE FUNCTION fails when the function already exists, so the old copy is dropped
        /// first; together these two calls make the method safe to repeat.
        /// </summary>
        public void Create_ArmenianANSIToUNICODE()
        {
            this.Drop_ArmenianANSIToUNICODE();
            InnerArmenianANSIToUNICODE(false);
        }

        /// <summary>
        /// Replaces two functions at once, the body variant and the pattern variant; both are
        /// dropped before either is created, so a rerun never hits an existing name.
        /// </summary>
        protected void Create_ArmenianANSIToUNICODE_ForBODY()
        {
            this.Drop_ArmenianANSIToUNICODE_ForBODY();
            this.Drop_ArmenianANSIToUNICODE_ForPatternBODY();
            InnerArmenianANSIToUNICODE(true);
            InnerArmenianANSIToUNICODEPattern();
        }
        
        /// <summary>
        /// Generates one of two nearly identical scalar functions; bForBody only changes the
        /// function name and whether character codes 10 and 13 are rewritten, and everything else
        /// in the generated T-SQL is shared.
        /// </summary>
        private void InnerArmenianANSIToUNICODE(bool bForBody = false)
        {
            StringBuilder sp = new StringBuilder();
            
            // The flag picks the function name, so the two variants can exist side by side in the
            // same database.
            if (bForBody)
            {
                sp.AppendLine("CREATE FUNCTION dbo.ArmenianANSIToUNICODE_ForBODY (@SOURCE varchar(max))"); 
            }
            else
            {
                sp.AppendLine("CREATE FUNCTION dbo.ArmenianANSIToUNICODE (@SOURCE varchar(max))"); 
            }

            sp.AppendLine("RETURNS nvarchar(max)");
            sp.AppendLine("AS");
            sp.AppendLine("BEGIN");
            // The generated function declares these three variables; @RESULT starts as an empty
            // string rather than NULL, so concatenation in the loop never turns the whole result
            // into NULL.
            sp.AppendLine(" DECLARE @RESULT     AS nvarchar(max)");
            sp.AppendLine(" DECLARE @Index      AS int");
            sp.AppendLine(" DECLARE @ASCIICODE  AS int");
            sp.AppendLine(" SET @Index = 1");
            sp.AppendLine(" SET @RESULT = ''");
            // The loop walks the input one character at a time from position 1. T-SQL Len ignores
            // trailing spaces, so those never reach the result; an empty input skips the loop and
            // returns ''. A NULL input also skips the loop, because the comparison with NULL is
            // unknown, and returns ''.
            sp.AppendLine(" WHILE @Index <= Len(@SOURCE)");
            sp.AppendLine("     BEGIN");
            // ASCII returns the code of the single varchar character at the current position, a
            // value from 0 to 255, which the CASE below then remaps.
            sp.AppendLine("         SELECT @ASCIICODE = ASCII(substring(@SOURCE, @Index, 1))");
            sp.AppendLine("         SELECT @ASCIICODE = CASE"); 
            // Even codes from 178 to 252 map to 1329 plus half the distance from 178, using
            // integer division: 178 gives 1329, 180 gives 1330 and 252 gives 1366.
            sp.AppendLine("                                 WHEN (@ASCIICODE >= 178 And @ASCIICODE <= 253) AND (@ASCIICODE%2) = 0  THEN  1329 + (@ASCIICODE - 178) / 2 ");
            // This WHEN is reached only for odd codes in the same range, because the even case
            // matched first. They map from 1377 upward: 179 gives 1377, 181 gives 1378 and 253
            // gives 1377 + 74 / 2 = 1414.
            sp.AppendLine("                                 WHEN (@ASCIICODE >= 178 And @ASCIICODE <= 253)  THEN 1377 + (@ASCIICODE - 179) / 2");
            // Single-code exceptions outside the paired range; codes 166 and 167 both collapse to
            // 34, and any code not listed falls through to ELSE and is kept unchanged.
            sp.AppendLine("                                 WHEN @ASCIICODE = 168 THEN 1415");
            sp.AppendLine("                                 WHEN @ASCIICODE = 167 Then 34");
            sp.AppendLine("                                 WHEN @ASCIICODE = 166 Then 34");
            sp.AppendLine("                                 WHEN @ASCIICODE = 177 Then 1374");
            sp.AppendLine("                                 WHEN @ASCIICODE = 176 Then 1372");
            sp.AppendLine("                                 WHEN @ASCIICODE = 170 Then 1373");
            sp.AppendLine("                                 WHEN @ASCIICODE = 175 Then 1371");
            // Codes 9 and 25 become 32 in both variants; the rows added next extend this to codes
            // 10 and 13 only for the non-body function.
            sp.AppendLine("                                 WHEN @ASCIICODE = 9 Then 32");
            // Only the non-body function rewrites codes 10 and 13 to 32; the body variant leaves
            // them unchanged, so they survive in its output.
            if (!bForBody)
            {
                sp.AppendLine("                             WHEN @ASCIICODE = 10 Then 32");
                sp.AppendLine("                             WHEN @ASCIICODE = 13 Then 32");
            }
            sp.AppendLine("                                 WHEN @ASCIICODE = 25 Then 32");
            sp.AppendLine("                                 ELSE @ASCIICODE");
            sp.AppendLine("                              END");
            // NCHAR turns the remapped code into a Unicode character, which is appended to the
            // nvarchar result, so the output is as long as the input up to the trailing spaces Len
            // skipped.
            sp.AppendLine("         SET @RESULT = @RESULT + NCHAR(@ASCIICODE)");
            sp.AppendLine("         SET @Index = @Index + 1");
            sp.AppendLine("     END");
            sp.AppendLine("    RETURN @RESULT");
            sp.AppendLine("END");

            // The whole generated text is sent as one batch; CREATE FUNCTION must be the only
            // statement in its batch, which is why the drop runs as a separate command beforehand.
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;
                cmd.CommandText = sp.ToString();
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Builds the pattern variant. It shares the body variant's mapping table (codes 10 and 13
        /// are kept), but it writes two characters for codes 166 and 167 instead of one.
        /// </summary>
        private void InnerArmenianANSIToUNICODEPattern()
        {
            StringBuilder sp = new StringBuilder();

            sp.AppendLine("CREATE FUNCTION dbo.ArmenianANSIToUNICODE_ForPatternBODY (@SOURCE varchar(max))");
            sp.AppendLine("RETURNS nvarchar(max)");
            sp.AppendLine("AS");
            sp.AppendLine("BEGIN");
            sp.AppendLine(" DECLARE @RESULT     AS nvarchar(max)");
            sp.AppendLine(" DECLARE @Index      AS int");
            sp.AppendLine(" DECLARE @ASCIICODE  AS int");
            // @ASCIICODENEW holds the remapped value so that @ASCIICODE still has the original
            // code for the doubling test below; the other functions overwrite it in place.
            sp.AppendLine(" DECLARE @ASCIICODENEW  AS int");
            sp.AppendLine(" SET @Index = 1");
            sp.AppendLine(" SET @RESULT = ''");
            sp.AppendLine(" WHILE @Index <= Len(@SOURCE)");
            sp.AppendLine("     BEGIN");
            sp.AppendLine("         SELECT @ASCIICODE = ASCII(substring(@SOURCE, @Index, 1))");
            // Same CASE as the body variant, but the result goes to the separate variable: for
            // example an input of 180 sets @ASCIICODENEW to 1330 while @ASCIICODE stays 180.
            sp.AppendLine("         SELECT @ASCIICODENEW = CASE");
            sp.AppendLine("                                 WHEN (@ASCIICODE >= 178 And @ASCIICODE <= 253) AND (@ASCIICODE%2) = 0  THEN  1329 + (@ASCIICODE - 178) / 2 ");
            sp.AppendLine("                                 WHEN (@ASCIICODE >= 178 And @ASCIICODE <= 253)  THEN 1377 + (@ASCIICODE - 179) / 2");
            sp.AppendLine("                                 WHEN @ASCIICODE = 168 THEN 1415");
            sp.AppendLine("                                 WHEN @ASCIICODE = 167 Then 34");
            sp.AppendLine("                                 WHEN @ASCIICODE = 166 Then 34");
            sp.AppendLine("                                 WHEN @ASCIICODE = 177 Then 1374");
            sp.AppendLine("                                 WHEN @ASCIICODE = 176 Then 1372");
            sp.AppendLine("                                 WHEN @ASCIICODE = 170 Then 1373");
            sp.AppendLine("                                 WHEN @ASCIICODE = 175 Then 1371");
            sp.AppendLine("                                 WHEN @ASCIICODE = 9 Then 32");
            sp.AppendLine("                                 WHEN @ASCIICODE = 25 Then 32");
            sp.AppendLine("                                 ELSE @ASCIICODE");
            sp.AppendLine("                              END");
            // For input codes 166 or 167 the mapped character (code 34) is appended twice, so one
            // source character yields two output characters; every other code appends exactly one.
            sp.AppendLine("         IF (@ASCIICODE = 167 OR @ASCIICODE = 166) BEGIN SET @RESULT = @RESULT + NCHAR(@ASCIICODENEW)+ NCHAR(@ASCIICODENEW) END  ELSE SET @RESULT =  @RESULT + NCHAR(@ASCIICODENEW)");
            sp.AppendLine("         SET @Index = @Index + 1");
            sp.AppendLine("     END");
            sp.AppendLine("    RETURN @RESULT");
            sp.AppendLine("END");

            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;
                cmd.CommandText = sp.ToString();
                cmd.ExecuteNonQuery();
            }
        }
        
        /// <summary>
        /// OBJECT_ID returns NULL when no such object exists, so the guard makes the drop a no-op
        /// rather than an error on a fresh database.
        /// </summary>
        public void Drop_ArmenianANSIToUNICODE()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.CommandText = "IF OBJECT_ID(N'dbo.ArmenianANSIToUNICODE') IS NOT NULL DROP FUNCTION dbo.ArmenianANSIToUNICODE";
                cmd.Connection = connection;
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Same guard-and-drop pattern for the body variant; it is called only from
        /// Create_ArmenianANSIToUNICODE_ForBODY or a derived class.
        /// </summary>
        protected void Drop_ArmenianANSIToUNICODE_ForBODY()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.CommandText = "IF OBJECT_ID(N'dbo.ArmenianANSIToUNICODE_ForBODY') IS NOT NULL DROP FUNCTION dbo.ArmenianANSIToUNICODE_ForBODY";
                cmd.Connection = connection;
                cmd.ExecuteNonQuery();
            }
        }
        /// <summary>
        /// Drops the pattern variant under the same guard; it is called together with the body drop
        /// so both functions are replaced as a pair.
        /// </summary>
        protected void Drop_ArmenianANSIToUNICODE_ForPatternBODY()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.CommandText = "IF OBJECT_ID(N'dbo.ArmenianANSIToUNICODE_ForPatternBODY') IS NOT NULL DROP FUNCTION dbo.ArmenianANSIToUNICODE_ForPatternBODY";
                cmd.Connection = connection;
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Switches the named database to SINGLE_USER, which fails while other sessions are
        /// connected; the caller presumably holds this connection as the one remaining session.
        /// </summary>
        public void Set_SINGLE_USER(string DatabaseName)
        {
            try
            {
                using (SqlCommand cmd = new SqlCommand())
                {
                    cmd.Connection = connection;

                    // Closing brackets are doubled so the name stays inside one bracketed
                    // identifier: "my]db" becomes [my]]db]. A null name becomes the empty string,
                    // which yields [] and is rejected by the server, so control reaches the catch.
                    cmd.CommandText = "ALTER DATABASE [" + (DatabaseName ?? "").Replace("]", "]]") + "]  SET SINGLE_USER";
                    cmd.ExecuteNonQuery();
                }
            }
            catch
            {
                // Any failure, whatever its cause, is replaced by an ASException whose message is
                // formatted with the database name; the original exception object is not kept.
                throw new ASException(string.Format(Resources.ThisOperMustBeInExclusiveMode, DatabaseName));
            }
        }

        /// <summary>
        /// Restores MULTI_USER with the same bracket escaping; unlike Set_SINGLE_USER, errors
        /// propagate unchanged as SqlException.
        /// </summary>
        public void Set_MULTI_USER(string DatabaseName)
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                cmd.CommandText = "ALTER DATABASE [" + (DatabaseName ?? "").Replace("]", "]]") + "]  SET MULTI_USER";
                cmd.ExecuteNonQuery();
            }
        }


        /// <summary>
        /// Drops a procedure only if INFORMATION_SCHEMA.ROUTINES lists it, so every CreateSP method
        /// can call this before CREATE PROCEDURE even on a new database. The name is trimmed first,
        /// so " asp_addCurr " still matches.
        /// </summary>
        public void DeleteSP(string spName, SqlConnection connection = null)
        {
            spName = spName.Trim();

            using (SqlCommand cmd = new SqlCommand())
            {
                // The optional parameter lets a caller drop on another connection; when it is
                // omitted, the shared field is used. The parameter shadows the field, hence the
                // explicit this.connection.
                if (connection == null)
                {
                    cmd.Connection = this.connection;
                }
                else
                {
                    cmd.Connection = connection;
                }

                // The name goes into the text twice, once as an N'' literal for the catalog lookup
                // and once as the bare DROP target; the existence check compares only
                // SPECIFIC_NAME, not the schema.
                cmd.CommandText = " IF EXISTS (SELECT * FROM INFORMATION_SCHEMA.ROUTINES "
                                + " WHERE SPECIFIC_NAME = N'" + spName + "' ) "
                                + "DROP PROCEDURE " + spName;
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Function counterpart of DeleteSP: trims the name, checks ROUTINES by SPECIFIC_NAME, and
        /// drops only on a match; it always uses the shared connection.
        /// </summary>
        public void DeleteFunc(string funcName)
        {
            funcName = funcName.Trim();

            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                cmd.CommandText = " IF EXISTS (SELECT * FROM INFORMATION_SCHEMA.ROUTINES "
                                + " WHERE SPECIFIC_NAME = N'" + funcName + "' ) "
                                + "DROP FUNCTION " + funcName;
                cmd.ExecuteNonQuery();
            }
        }

        #endregion
        #region Public functions for all projects

        /// <summary>
        /// The 'V' type argument makes OBJECT_ID return NULL for anything that is not a view, so a
        /// table of the same name is never dropped here.
        /// </summary>
        public void DeleteVIEW(string ViewName)
        {
            ViewName = ViewName.Trim();

            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                cmd.CommandText = " IF OBJECT_ID('" + ViewName + "','V') IS NOT NULL "
                                + " DROP VIEW " + ViewName;
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Returns true only for a user table; OBJECT_ID accepts schema-qualified names, and a null
        /// TableName is sent as DBNull, so OBJECT_ID(NULL) matches nothing and the result is false.
        /// </summary>
        public bool ExistsTable(string TableName)
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                // type 'U' restricts the match to user tables, so a view or procedure with the
                // requested name yields 0.
                cmd.CommandText = " SELECT count(*) FROM sys.objects "
                                + " WHERE object_id = OBJECT_ID(@TableName) AND type in (N'U') ";
                cmd.Parameters.Add("@TableName", System.Data.SqlDbType.NVarChar).Value = (object)TableName ?? DBNull.Value;
                // count(*) comes back as an int; the comparison with 1 works because object_id is
                // unique in sys.objects, so the count is either 0 or 1.
                return Convert.ToInt32(cmd.ExecuteScalar()) == 1;
            }
        }

        /// <summary>
        /// Counts the columns of the table whose name equals ColumnName; a missing table makes
        /// OBJECT_ID NULL and the count 0, and so does a null argument.
        /// </summary>
        public bool ExistsColumnInTable(string TableName, string ColumnName)
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                cmd.CommandText = " select count(*) from sys.columns "
                                + " where object_id = OBJECT_ID(@TableName) and name = @ColumnName";
                cmd.Parameters.Add("@TableName", System.Data.SqlDbType.NVarChar).Value = (object)TableName ?? DBNull.Value;
                cmd.Parameters.Add("@ColumnName", System.Data.SqlDbType.NVarChar).Value = (object)ColumnName ?? DBNull.Value;
                // Column names are unique within a table, so the count is 0 or 1 and the
                // comparison with 1 is a plain existence test.
                return Convert.ToInt32(cmd.ExecuteScalar()) == 1;
            }
        }

        /// <summary>
        /// The IF EXISTS form always returns a single 1 or 0, so Convert.ToInt16 of the scalar
        /// gives a definite answer without counting rows.
        /// </summary>
        public bool ExistsIndexInTable(string tableName, string indexName)
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                cmd.CommandText = "if exists(select * " + Environment.NewLine
                                + "      from sys.indexes " + Environment.NewLine
                                + "      where object_id = OBJECT_ID(@TableName) " + Environment.NewLine
                                + "            and name = @IndexName) "
                                + Environment.NewLine
                                + " select 1 else select 0 ";
                cmd.Parameters.Add("@TableName", System.Data.SqlDbType.NVarChar).Value = tableName;
                cmd.Parameters.Add("@IndexName", System.Data.SqlDbType.NVarChar).Value = indexName;
                // A positive value means sys.indexes has an index with that name on the table's
                // object_id; an index of the same name on another table does not count.
                return Convert.ToInt16(cmd.ExecuteScalar()) > 0;
            }
        }

        /// <summary>
        /// Tests PARAMS for a row keyed by fPARID; the int argument is bound as SmallInt to match
        /// the column type created by CreateTablePARAMS.
        /// </summary>
        public bool ExistsParameter(int paramId)
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                // Same IF EXISTS pattern as ExistsIndexInTable: the batch returns 1 or 0 as its
                // only result.
                cmd.CommandText = "if exists (select * from PARAMS" + Environment.NewLine
                                + "where fPARID = @ParamId) "
                                + Environment.NewLine
                                + "select 1 else select 0";
                cmd.Parameters.Add("@ParamId", System.Data.SqlDbType.SmallInt).Value = paramId;
                return Convert.ToInt16(cmd.ExecuteScalar()) > 0;
            }
        }

        /// <summary>
        /// Returns the name of the default constraint bound to one column, or an empty string when
        /// none exists, so callers can ALTER TABLE ... DROP CONSTRAINT before changing that column.
        /// </summary>
        public string GetDefaultConstraintName(string TableName, string ColumnName)
        {
            string strDefaultName = "";
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                // Joins default_constraints to the table and to the exact column through
                // parent_object_id and parent_column_id; t.name carries no schema, so same-named
                // tables in different schemas can each match.
                cmd.CommandText =
                    " SELECT df.name " +
                    "  FROM sys.default_constraints df " +
                    "    INNER JOIN sys.tables t " +
                    "            ON (df.parent_object_id = t.object_id) " +
                    "    INNER JOIN sys.columns c " +
                    "            ON (df.parent_object_id = c.object_id " +
                    "            AND df.parent_column_id = c.column_id)" +
                " where t.name = @TableName AND c.NAME = @ColumnName";
                cmd.Parameters.Add("@TableName", System.Data.SqlDbType.NVarChar).Value = (object)TableName ?? DBNull.Value;
                cmd.Parameters.Add("@ColumnName", System.Data.SqlDbType.NVarChar).Value = (object)ColumnName ?? DBNull.Value;

                using (SqlDataReader rdr = cmd.ExecuteReader())
                {
                    // Only the first row is read; a column has at most one default constraint, and
                    // with same-named tables in several schemas the one returned is whichever row
                    // the server reads first.
                    if (rdr.Read())
                    {
                        strDefaultName = rdr.GetString(0);
                    }
                }
            }
            // Stays "" when the reader returned no rows, so callers test for empty rather than
            // null.
            return strDefaultName;
        }

        /// <summary>
        /// Dropping only after ExistsTable confirms a user table makes the call harmless on a fresh
        /// database; the name is concatenated directly into DROP TABLE.
        /// </summary>
        public void DeleteTable(string TableName)
        {
            if (ExistsTable(TableName))
            {
                using (SqlCommand cmd = new SqlCommand())
                {
                    cmd.Connection = connection;

                    cmd.CommandText = " DROP TABLE " + TableName;
                    cmd.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Converts the text that Left(2) yields from ServerVersion into a short; Convert.ToInt16
        /// throws a FormatException if that text is not numeric.
        /// </summary>
        public short GetSQLServerVersion()
        {
            return Convert.ToInt16(connection.ServerVersion.Left(2));
        }

        #endregion

        /// <summary>
        /// Creates DIALOGVALUES; the unique clustered index on (fUSERID, fNAME) allows one stored
        /// body per user and name.
        /// </summary>
        protected void CreateTableDialogValues()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                // The name length comes from LenMaxUsrName(), a method call unlike the
                // property-style constants used elsewhere; a duplicate table name makes CREATE
                // TABLE throw before the index is attempted.
                cmd.CommandText = "CREATE TABLE DIALOGVALUES "
+ " ("
+ "   fUSERID smallint NOT NULL "
+ " , fNAME nvarchar(" + CommonConstants.LenMaxUsrName() + ") NOT NULL "
+ " , fSTORE smallint NOT NULL "
+ " , fBODY nvarchar(max) NOT NULL "
+ " ) ";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_DIALOGVALUES ON DIALOGVALUES (fUSERID, fNAME)";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates LAYOUTVALUES; the key (fUSERID, fNAME, fCAPTION) lets one user hold several
        /// captions under the same layout name.
        /// </summary>
        public void CreateTableLayoutValues()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                cmd.CommandText = "CREATE TABLE LAYOUTVALUES "
+ " ("
+ "   fUSERID smallint NOT NULL "
+ " , fNAME nvarchar(" + CommonConstants.LenLayoutName + ") NOT NULL "
+ " , fCAPTION nvarchar(" + CommonConstants.LenLayoutCaption + ") NOT NULL "
+ " , fTYPE tinyint NOT NULL "
+ " , fBODY nvarchar(max) NOT NULL "
+ " ) ";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_LAYOUTVALUES ON LAYOUTVALUES (fUSERID, fNAME, fCAPTION)";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates CURR keyed uniquely by fCUR. It must run before CreateTableCurrExchg, because
        /// CURREXCHG declares a foreign key to CURR (fCUR).
        /// </summary>
        protected void CreateTableCurr()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                // fTS is a timestamp (rowversion) that the server changes on every update;
                // asp_editCurr and asp_deleteCurr match on it for optimistic concurrency.
                cmd.CommandText = "CREATE TABLE CURR "
+ " ("
+ "   fCUR nchar(" + CommonConstants.LenCurrency + ") NOT NULL "
+ " , fCAPTION nvarchar(" + 50 + ") NOT NULL "
+ " , fUNITNAME nvarchar(" + CommonConstants.LenCurrUnitCentName + ") NOT NULL "
+ " , fCENTNAME nvarchar(" + CommonConstants.LenCurrUnitCentName + ") NOT NULL "
+ " , fTS timestamp NOT NULL "
+ " ) ";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_CURR ON CURR (fCUR)";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates CURREXCHG with one rate row per currency and date, enforced by the unique index
        /// on (fCUR, fDATE); inserting a currency absent from CURR fails the foreign key.
        /// </summary>
        protected void CreateTableCurrExchg()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                cmd.CommandText = "CREATE TABLE CURREXCHG "
+ " ("
+ "   fDATE smalldatetime NOT NULL "
+ " , fCUR nchar(" + CommonConstants.LenCurrency + ") NOT NULL "
+ "       CONSTRAINT FK_CURREXCHG_fCUR FOREIGN KEY "
+ "       REFERENCES CURR (fCUR) "
+ " , fRATE money NOT NULL "
+ " , fBASE money NOT NULL "
+ " , fTS timestamp NOT NULL "
+ " ) ";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "CREATE UNIQUE CLUSTERED INDEX I_CURREXCHG ON CURREXCHG (fCUR, fDATE)";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates PARAMS holding one nvarchar(255) value per fPARID, which ExistsParameter reads.
        /// </summary>
        protected void CreateTablePARAMS()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                cmd.CommandText = "CREATE TABLE PARAMS "
+ " ("
+ "   fPARID smallint NOT NULL "
+ " , fVALUE nvarchar(" + 255 + ") NOT NULL "
+ " ) ";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_PARAMS ON PARAMS (fPARID)";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates USERPARAMS; the unique (fUSERID, fPARAMID) key is what asp_addUserParam relies
        /// on when it chooses between UPDATE and INSERT.
        /// </summary>
        protected void CreateTableUserParams()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                cmd.CommandText = "CREATE TABLE USERPARAMS "
+ " ("
+ "   fUSERID smallint NOT NULL "
+ " , fPARAMID smallint NOT NULL "
+ " , fVALUE nvarchar(" + 255 + ") NOT NULL "
+ " ) ";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_USERPARAMS ON USERPARAMS (fUSERID, fPARAMID)";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates DICTIONARYTS with one timestamp row per fID, read back by asp_GetDictionatyTS.
        /// </summary>
        public void CreateTableDICTIONARYTS()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                cmd.CommandText = "CREATE TABLE DICTIONARYTS("
+ "fID smallint NOT NULL,"
+ "fTS timestamp NOT NULL,"
+ "fVALUE smallint NOT NULL)";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_DICTIONARYTS ON DICTIONARYTS (fID)";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates USERACCESS with one allow-operation and allow-view pair per user, subsystem and
        /// access id; asp_addUserAccessItem inserts without an existence check, so a duplicate key
        /// makes it throw.
        /// </summary>
        protected void CreateTableUserAccess()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                cmd.CommandText = "CREATE TABLE USERACCESS "
+ " ("
+ "   fUSERID smallint NOT NULL "
+ " , fSUBSYSTEM smallint NOT NULL "
+ " , fACCESSID smallint NOT NULL "
+ " , fALLOWOPERATION bit NOT NULL "
+ " , fALLOWVIEW bit NOT NULL "
+ " ) ";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_USERACCESS ON USERACCESS (fUSERID, fSUBSYSTEM, fACCESSID)";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates BANKAM keyed by fCODE, whose width comes from LenBank(); the add, edit and
        /// delete procedures in CreateSPsBankAm use the same widths.
        /// </summary>
        protected void CreateTableBankAm()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                cmd.CommandText = "CREATE TABLE BANKAM "
+ " ("
+ "   fCODE nchar(" + CommonConstants.LenBank() + ") NOT NULL "
+ " , fCAPTION nvarchar(" + 255 + ") NOT NULL "
+ " , fIBANCODE nchar(" + CommonConstants.LenIBANCODE + ") NOT NULL "
+ " , fSWIFTCODE nvarchar(" + CommonConstants.LenSWIFTCODE + ") NOT NULL "
+ " , fTS timestamp NOT NULL "
+ " ) ";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_BANKAM ON BANKAM (fCODE)";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Builds the statement with explicit CRLF line breaks; CreateCommand binds the command to
        /// the shared connection, the same effect as setting Connection as the other builders do.
        /// </summary>
        public void CreateTableCPACodes()
        {
            StringBuilder sb = new StringBuilder();

            sb.Append("CREATE TABLE CPACODES \r\n");
            sb.Append("( \r\n");
            sb.Append(string.Format("  fCODE nvarchar({0}) NOT NULL \r\n", CommonConstants.LenCPAClassifier));
            sb.Append(string.Format(", fCAPTION nvarchar({0}) NOT NULL \r\n", 255));
            sb.Append(",  fTYPE char(1) NOT NULL \r\n");
            sb.Append(",  fTS timestamp NOT NULL \r\n");
            sb.Append(") \r\n");

            using (SqlCommand cmd = this.connection.CreateCommand())
            {
                cmd.CommandText = sb.ToString();
                cmd.ExecuteNonQuery();
                cmd.CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_CPACODES ON CPACODES (fCODE)";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates TEMPLATES already keyed on (fTYPE, fNAME), the same shape that
        /// ChangeTemplates_fTYPE migrates older databases to.
        /// </summary>
        protected void CreateTableTemplates()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                cmd.CommandText = "CREATE TABLE TEMPLATES "
+ " ("
+ "   fNAME nvarchar(" + CommonConstants.LenTemplateName + ") NOT NULL "
+ " , fCAPTION  nvarchar(" + CommonConstants.LenTemplateCaption + ") NOT NULL "
+ " , fTEMPLATE varbinary(max) NOT NULL "
+ " , fFILE nvarchar(" + CommonConstants.LenTemplateFile + ") NOT NULL "
+ " , fDOCTYPE tinyint NOT NULL "
+ " , fENABLED bit NOT NULL "
+ " , fSYSTEM  bit NOT NULL "
+ " , fTS timestamp NOT NULL "
+ " , fTYPE char(1) NOT NULL "
+ " ) ";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_TEMPLATES ON TEMPLATES (fTYPE, fNAME)";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates DOCUMENTSLOG; fDATE defaults to getdate(), so inserts may omit it, and the
        /// clustered key (fISN, fDATE, fOP) rejects two entries with the same operation at the same
        /// instant.
        /// </summary>
        protected void CreateTableDocumentsLog()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                cmd.CommandText = "CREATE TABLE DOCUMENTSLOG "
+ " ("
+ "   fISN uniqueidentifier NOT NULL "
+ " , fDATE datetime NOT NULL DEFAULT getdate() "
+ " , fUSERID smallint NOT NULL "
+ " , fSTATE tinyint NOT NULL "
+ " , fOP tinyint NOT NULL "
+ " , fCOMMENT nvarchar(" + 255 + ") "
+ " , fCOMPNAME nvarchar(" + CommonConstants.LenCompName + ") NOT NULL"
+ ") ";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_DOCUMENTSLOG        ON DOCUMENTSLOG (fISN, fDATE, fOP)";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates DIRSLOG, keyed by (fID, fITEMID, fDATE, fOP) with the same getdate() default, so
        /// two identical operations logged at the same datetime value violate the unique index.
        /// </summary>
        public void CreateTableDirsLog()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                cmd.CommandText = "CREATE TABLE DIRSLOG "
+ " ("
+ "   fID tinyint NOT NULL "
+ " , fITEMID int NOT NULL "
+ " , fDATE datetime NOT NULL DEFAULT getdate() "
+ " , fUSERID smallint NOT NULL "
+ " , fOP tinyint NOT NULL "
+ " , fCOMMENT nvarchar(" + 255 + ") "
+ " , fCOMPNAME nvarchar(" + CommonConstants.LenCompName + ") NOT NULL"
+ ") ";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_DIRSLOG        ON DIRSLOG (fID, fITEMID, fDATE, fOP)";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates STRINGRESOURCES with one value per name and culture; asp_AddStringResource
        /// upserts against that key.
        /// </summary>
        public void CreateTableStringResources()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                cmd.CommandText = "CREATE TABLE STRINGRESOURCES "
+ " ("
+ "   fNAME nvarchar(" + CommonConstants.LenResourceName + ") NOT NULL "
+ " , fCULTURE nvarchar(" + CommonConstants.LenResourceCulture + ") NOT NULL "
+ " , fSYSTEM bit NOT NULL "
+ " , fVALUE nvarchar(" + CommonConstants.LenResourceValue + ") NOT NULL"
+ ")";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_STRINGRESOURCES ON STRINGRESOURCES (fNAME,fCULTURE)";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates TREEDEF, one row per tree definition keyed by fNAME; fEXTENSION is the only
        /// nullable column, and asp_AddTREEDEF inserts '' into it.
        /// </summary>
        public void CreateTableTreeDef()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                cmd.CommandText = "CREATE TABLE TREEDEF "
+ " ("
+ "   fNAME nvarchar(" + CommonConstants.LenTreeName + ") NOT NULL "
+ " , fCAPTIONID nvarchar(" + 50 + ") NOT NULL "
+ " , fNODECAPTIONID nvarchar(" + 50 + ") NOT NULL "
+ " , fCODECAPTIONID nvarchar(" + 50 + ") NOT NULL "
+ " , fCODELEN smallint NOT NULL "
+ " , fCAPTIONLEN smallint NOT NULL "
+ " , fMULTILEVEL bit NOT NULL "
+ " , fPREFIXBASED bit NOT NULL "
+ " , fDOCUMENTBASED bit NOT NULL "
+ " , fSYSTEM bit NOT NULL "
+ " , fISLOGAVAILABLE bit NOT NULL "
+ " , fISCLOSEDAVAILABLE bit NOT NULL "
+ " , fATTACHMENTSTYPES tinyint NOT NULL "
+ " , fEXTENSION nvarchar(max) NULL "
+ " , fTS timestamp NOT NULL "
+ " ) ";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_TREEDEF ON TREEDEF(fNAME)";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates TREES and five indexes, all prefixed by fTREEID, so every lookup runs within one
        /// tree. Codes are unique per tree through the clustered index, and ISNs are unique per
        /// tree through iTREES4.
        /// </summary>
        public void CreateTableTrees()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                cmd.CommandText = "CREATE TABLE TREES "
+ " ("
+ "   fTREEID nvarchar(" + CommonConstants.LenTreeName + ") NOT NULL "
+ " , fCODE nvarchar(" + CommonConstants.LenTreeCode + ") NOT NULL "
+ " , fCAPTION nvarchar(" + CommonConstants.LenTreeCaption + ") NOT NULL "
+ " , fPATH nvarchar(" + CommonConstants.LenTreePath + ") NOT NULL "
+ " , fPARENT nvarchar(" + CommonConstants.LenTreeCode + ") NOT NULL "
+ " , fLEAF bit NOT NULL "
+ " , fCLOSED bit NOT NULL "
+ " , fISN uniqueidentifier NOT NULL "
+ " , fDOCBASEISN uniqueidentifier NULL "
+ " , fBODY nvarchar(" + CommonConstants.LenTreeBody + ") NULL "
+ " , fTS timestamp NOT NULL "
+ " )";
                cmd.ExecuteNonQuery();
                // Clustered on (fTREEID, fCODE), which is the key asp_addTreeNode checks before
                // inserting, so a duplicate code returns status 2 instead of a constraint error.
                cmd.CommandText = "CREATE  UNIQUE  CLUSTERED  INDEX iTREES1 ON TREES(fTREEID, fCODE)";
                cmd.ExecuteNonQuery();
                // iTREES2 and iTREES3 are non-unique and serve lookups by path and by parent code
                // inside a tree.
                cmd.CommandText = "CREATE                     INDEX iTREES2 ON TREES(fTREEID, fPATH)";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "CREATE                     INDEX iTREES3 ON TREES(fTREEID, fPARENT)";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "CREATE  UNIQUE             INDEX iTREES4 ON TREES(fTREEID, fISN)";
                cmd.ExecuteNonQuery();
                // Non-unique because fDOCBASEISN is nullable and many nodes can share one value.
                cmd.CommandText = "CREATE                     INDEX iTREES5 ON TREES(fTREEID, fDOCBASEISN)";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates TREESLOG for per-node history; asp_addTreesLog writes to it and lets fDATE
        /// default to getdate().
        /// </summary>
        public void CreateTableTreesLog()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                cmd.CommandText = "CREATE TABLE TREESLOG "
+ " ("
+ "   fTREEID nvarchar(" + CommonConstants.LenTreeName + ") NOT NULL "
+ " , fCODE nvarchar(" + CommonConstants.LenTreeCode + ") NOT NULL "
+ " , fDATE datetime NOT NULL DEFAULT getdate() "
+ " , fUSERID smallint NOT NULL "
+ " , fOP tinyint NOT NULL "
+ " , fCOMMENT nvarchar(" + 255 + ") "
+ " , fCOMPNAME nvarchar(" + CommonConstants.LenCompName + ") NOT NULL"
+ ") ";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_TREESLOG       ON TREESLOG (fTREEID, fCODE, fDATE, fOP)";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates DATAVIEWDEF keyed by (fGROUP, fNAME); fDEFAULT marks one entry per group through
        /// asp_ChangeDefaultDATAVIEWDEF.
        /// </summary>
        public void CreateTableDataViewDef()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                cmd.CommandText = "CREATE TABLE DATAVIEWDEF "
+ " ("
+ "   fNAME nvarchar(" + CommonConstants.LenDataViewName + ") NOT NULL "
+ " , fCAPTIONID nvarchar(" + 50 + ") NOT NULL  "
+ " , fGROUP nvarchar(" + CommonConstants.LenDataViewGroup + ") NOT NULL  "
+ " , fENABLED bit NOT NULL  "
+ " , fSYSTEM bit NOT NULL  "
+ " , fDEFAULT bit NOT NULL  "
+ " , fDEFINITION nvarchar(max) NULL  "
+ " , fTS timestamp NOT NULL "
+ " )";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_DATAVIEWDEF ON DATAVIEWDEF(fGROUP,fNAME)";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates USERREPORTS with usage columns fLASTEXEC and fEXECCOUNT, which asp_AddUserReport
        /// initialises and asp_updateLastExecDateUserReport advances.
        /// </summary>
        public void CreateTableUserReports()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                cmd.CommandText = "CREATE TABLE USERREPORTS "
+ " ("
+ "   fNAME nvarchar(" + CommonConstants.LenUserReportName + ") NOT NULL "
+ " , fCAPTIONID nvarchar(" + 50 + ") NOT NULL"
+ " , fDATAPROVIDER nvarchar(" + CommonConstants.LenDataProviderName + ") NOT NULL"
+ " , fSYSTEM bit NOT NULL "
+ " , fDEFINITION nvarchar(max) NULL "
+ " , fUPDATEDATE datetime NOT NULL "
+ " , fLASTEXEC datetime NOT NULL "
+ " , fEXECCOUNT int NOT NULL "
+ " , fTS timestamp NOT NULL "
+ " )";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_USERREPORTS ON USERREPORTS(fNAME)";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates AWP keyed by fNAME; fDEFINITION is nullable, so a definition can be stored empty
        /// as NULL.
        /// </summary>
        public void CreateTableAWP()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                cmd.CommandText = "CREATE TABLE AWP "
+ " ("
+ "   fNAME nvarchar(" + CommonConstants.LenAWPName + ") NOT NULL "
+ " , fCAPTIONID nvarchar(" + 50 + ") NOT NULL"
+ " , fSYSTEM bit NOT NULL "
+ " , fDEFINITION nvarchar(max) NULL "
+ " , fTS timestamp NOT NULL "
+ " )";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_AWP ON AWP(fNAME)";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates DOCUMENTEXTENSIONS, one nullable extension text per fNAME.
        /// </summary>
        public void CreateTableDocumentExtensions()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                cmd.CommandText =
                  "CREATE TABLE DOCUMENTEXTENSIONS " +
                    "( " +
                      "fNAME       nvarchar(" + CommonConstants.LenDocumentExtension + ") NOT NULL, " +
                      "fEXTENSION  nvarchar(max)  NULL, " +
                      "fTS         timestamp NOT NULL " +
                    ")";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "CREATE UNIQUE CLUSTERED INDEX " +
                                        "PK_DOCUMENTEXTENSIONS " +
                                    "ON DOCUMENTEXTENSIONS(fNAME)";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates ATTACHMENTS. fLASTMODIFYDATE defaults to getdate(), and (fISN, fTYPE, fLINK) is
        /// unique, so the same link of the same type can be attached only once per ISN.
        /// </summary>
        public void CreateTableAttachments()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                cmd.CommandText = "CREATE TABLE ATTACHMENTS " + Environment.NewLine
                                 + "  (" + Environment.NewLine
                                     + "fISN  uniqueidentifier NOT NULL, " + Environment.NewLine
+ "fTYPE tinyint NOT NULL, "
+ "fLINK nvarchar(" + CommonConstants.LenAttachLink + ") NOT NULL, "
+ "fFILE varbinary(max) NULL, "
+ "fPERSISTOBJECTTYPE tinyint NOT NULL, "
+ "fDESCR  nvarchar(" + CommonConstants.LenAttachDescription + ") NOT NULL, "
+ "fLASTMODIFYDATE  datetime NOT NULL DEFAULT getdate(), "
+ "fUSERID smallint NOT NULL, "
+ "fCOMPNAME nvarchar(" + CommonConstants.LenCompName + ") NOT NULL, "
+ "fROWNUM smallint not null) " + Environment.NewLine;
                cmd.ExecuteNonQuery();
                cmd.CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_ATTACHMENTS ON ATTACHMENTS(fISN, fTYPE, fLINK)";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates COMPILEDSCRIPTS storing binary payloads per assembly name and version; the
        /// unique key allows several versions of one assembly to coexist.
        /// </summary>
        public void CreateTableCompiledScripts()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                cmd.CommandText = "CREATE TABLE COMPILEDSCRIPTS "
                                    + "  (fASSEMBLYNAME nvarchar(" + CommonConstants.LenAssemblyName + ") NOT NULL,"
                                    +   "fVERSION nvarchar(" + 20 + ") NOT NULL, "
                                    +   "fSCRIPT varbinary(max) NOT NULL) ";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_COMPILEDSCRIPTS ON COMPILEDSCRIPTS(fASSEMBLYNAME, fVERSION)";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates DATAVIEWSETTINGS without a timestamp column; its key includes fOWNERUSERID, so
        /// each user can hold settings for the same view and group.
        /// </summary>
        public void CreateTableDataViewSettings()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                cmd.CommandText = "create table DATAVIEWSETTINGS "
                                + "( fID smallint not null, "
                                +   "fNAME nvarchar(" + CommonConstants.LenDataViewName + ") not null, "
                                +   "fGROUP nvarchar(" + CommonConstants.LenDataViewGroup + ") not null, "
                                +   "fCAPTION nvarchar(" + 50 + ") not null, "
                                +   "fOWNERUSERID smallint not null, "
                                +   "fDEFINITION nvarchar(max) null )";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "create unique clustered index "
                                + "PK_DATAVIEWSETTINGS on DATAVIEWSETTINGS(fID, fOWNERUSERID, fNAME, fGROUP)";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates USERSCRIPTS keyed by fNAME, with the timestamp that asp_deleteUserScript checks.
        /// </summary>
        public void CreateTableUserScripts()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = connection;

                cmd.CommandText = "create table USERSCRIPTS "
                                + "( fNAME nvarchar(" + CommonConstants.LenUserScriptNameLength + ") not null, "
                                +   "fCAPTION nvarchar(" + CommonConstants.LenUserScriptCaptionLength + ") not null, "
                                +   "fDEFINITION nvarchar(max) null, "
                                +   "fTS timestamp not null)";
                cmd.ExecuteNonQuery();
                cmd.CommandText = "create unique clustered index "
                                + "PK_USERSCRIPTS on USERSCRIPTS(fNAME)";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates asp_AppLock, a wrapper around sp_getapplock that takes an exclusive lock owned
        /// by the transaction with a zero timeout; it therefore has to run inside an open
        /// transaction and returns at once instead of waiting.
        /// </summary>
        protected void CreateSPAppLock()
        {
        using (SqlCommand cmd = new SqlCommand())
          {
            DeleteSP("asp_AppLock");
            cmd.Connection = connection;

            // @Result carries sp_getapplock's return code: zero or positive when the lock is
            // granted, negative otherwise, for example when another transaction already holds the
            // resource.
            cmd.CommandText = "CREATE PROCEDURE asp_AppLock "
      + "  @Resource nvarchar(" + 255 + ") "
+ " , @Result int OUTPUT "
+ "   AS "
+ "     EXEC @Result = sp_getapplock @Resource, 'Exclusive', 'Transaction', 0 ";
            cmd.ExecuteNonQuery();
          }
        }

        /// <summary>
        /// Creates the four CURR procedures, dropping each by name just before its CREATE; the
        /// single command object is reused by changing CommandText.
        /// </summary>
        protected void CreateSPsCurr()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                DeleteSP("asp_addCurr");
                cmd.Connection = connection;

                // asp_addCurr reports through @Status: 2 when the code already exists, 1 after a
                // successful insert. fTS is omitted from the INSERT because the server fills
                // timestamp columns.
                cmd.CommandText = "CREATE PROCEDURE asp_addCurr "
            + "  @Cur nchar(" + CommonConstants.LenCurrency + ") "
+ " , @Caption nvarchar(" + 50 + ") "
+ " , @UnitName nvarchar(" + CommonConstants.LenCurrUnitCentName + ") "
+ " , @CentName nvarchar(" + CommonConstants.LenCurrUnitCentName + ") "
+ " , @Status int OUTPUT "
+ "   AS "
+ "     IF EXISTS( SELECT * FROM CURR WHERE fCUR = @Cur) "
+ "       SET @Status = 2 "
+ "     ELSE "
+ "       BEGIN "
+ "         INSERT INTO CURR(fCUR, fCAPTION, fUNITNAME, fCENTNAME) "
+ "                   VALUES(@Cur, @Caption, @UnitName, @CentName) "
+ "         SET @Status = 1 "
+ "       END ";
                cmd.ExecuteNonQuery();

                DeleteSP("asp_editCurr");
                // The update matches the caller's timestamp as well as the code. @RowCount 0 means
                // the row was deleted or changed since it was read, 1 means the edit applied.
                cmd.CommandText = "CREATE PROCEDURE asp_editCurr "
            + "  @Cur nchar(" + CommonConstants.LenCurrency + ") "
+ " , @Caption nvarchar(" + 50 + ") "
+ " , @UnitName nvarchar(" + CommonConstants.LenCurrUnitCentName + ") "
+ " , @CentName nvarchar(" + CommonConstants.LenCurrUnitCentName + ") "
+ " , @TS varbinary(" + CommonConstants.LenTimeStamp + ") "
+ " , @RowCount int OUTPUT "
+ "   AS "
+ "     UPDATE CURR "
+ "       SET fCAPTION  = @Caption "
+ "         , fUNITNAME = @UnitName "
+ "         , fCENTNAME = @CentName "
+ "     WHERE fCUR = @Cur AND fTS = @TS "
+ "     SET @RowCount = @@ROWCOUNT ";
                cmd.ExecuteNonQuery();

                DeleteSP("asp_deleteCurr");
                // The delete is guarded by the timestamp in the same way; a stale @TS leaves the
                // row and returns @RowCount 0.
                cmd.CommandText = "CREATE PROCEDURE asp_deleteCurr "
            + "  @Cur nchar(" + CommonConstants.LenCurrency + ") "
                      + " , @TS varbinary(" + CommonConstants.LenTimeStamp + ") "
                      + " , @RowCount int OUTPUT "
                      + "   AS "
                      + "     DELETE FROM CURR "
                      + "     WHERE fCUR = @Cur AND fTS = @TS "
                      + "     SET @RowCount = @@ROWCOUNT ";
                cmd.ExecuteNonQuery();

                DeleteSP("asp_EditOnlyCurrencyCode");
                // Renames a code: @Status is 2 if @NewCode is taken, otherwise 1 with @RowCount
                // telling whether the timestamped row was found. Status 1 with RowCount 0 means a
                // stale or missing old row.
                cmd.CommandText = "CREATE PROCEDURE asp_EditOnlyCurrencyCode "
            + "  @OldCode nchar(" + CommonConstants.LenCurrency + ") "
            + " , @NewCode nchar(" + CommonConstants.LenCurrency + ") "
                      + " , @TS varbinary(" + CommonConstants.LenTimeStamp + ") "
                      + " , @Status int OUTPUT , @RowCount int OUTPUT "
                      + "   AS "
                      + "     IF EXISTS( SELECT * FROM CURR WHERE fCUR = @NewCode) "
                      + "       SET @Status = 2 "
                      + "     ELSE "
                      + "       BEGIN "
                      + "         UPDATE CURR "
                      + "           SET fCUR = @NewCode "
                      + "         WHERE fCUR = @OldCode AND fTS = @TS "
                      + "         SET @RowCount = @@ROWCOUNT "
                      + "         SET @Status = 1 "
                      + "       END ";
                cmd.ExecuteNonQuery();
            }

        }

        /// <summary>
        /// Creates the CURREXCHG procedures, which key on currency plus date and use the same
        /// status and row-count conventions as the CURR ones.
        /// </summary>
        protected void CreateSPsCurrExchg()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                DeleteSP("asp_addCurrRate");
                cmd.Connection = connection;

                // Returns @Status 2 when a rate already exists for that currency and date, so the
                // unique index is not hit; otherwise it inserts and returns 1.
                cmd.CommandText = "CREATE PROCEDURE asp_addCurrRate "
            + "  @Date smalldatetime "
            + " , @Cur nchar(" + CommonConstants.LenCurrency + ") "
+ " , @Rate money "
+ " , @Base money "
+ " , @Status int OUTPUT "
+ "   AS "
+ "     IF EXISTS( SELECT * FROM CURREXCHG WHERE fCUR = @Cur AND fDATE = @Date) "
+ "       SET @Status = 2 "
+ "     ELSE "
+ "       BEGIN "
+ "         INSERT INTO CURREXCHG(fDATE, fCUR, fRATE, fBASE) "
+ "                        VALUES(@Date, @Cur, @Rate, @Base) "
+ "         SET @Status = 1 "
+ "       END ";
                cmd.ExecuteNonQuery();

                DeleteSP("asp_editCurrRate");
                // Only rate and base change; currency and date identify the row, and fTS guards
                // against concurrent edits through @RowCount.
                cmd.CommandText = "CREATE PROCEDURE asp_editCurrRate "
            + "  @Date smalldatetime "
            + " , @Cur nchar(" + CommonConstants.LenCurrency + ") "
                      + " , @Rate money "
                      + " , @Base money "
                      + " , @TS varbinary(" + CommonConstants.LenTimeStamp + ") "
                      + " , @RowCount int OUTPUT "
                      + "   AS "
                      + "     UPDATE CURREXCHG "
                      + "       SET fRATE = @Rate "
                      + "         , fBASE = @Base "
                      + "     WHERE fCUR = @Cur AND fDATE = @Date AND fTS = @TS "
                      + "     SET @RowCount = @@ROWCOUNT ";
                cmd.ExecuteNonQuery();

                DeleteSP("asp_deleteCurrRate");
                // Deletes one dated rate only when the timestamp still matches; @RowCount 0
                // reports a stale or missing row.
                cmd.CommandText = "CREATE PROCEDURE asp_deleteCurrRate "
            + "  @Date smalldatetime "
            + " , @Cur nchar(" + CommonConstants.LenCurrency + ") "
                      + " , @TS varbinary(" + CommonConstants.LenTimeStamp + ") "
                      + " , @RowCount int OUTPUT "
                      + "   AS "
                      + "     DELETE FROM CURREXCHG "
                      + "     WHERE fCUR = @Cur AND fDATE = @Date AND fTS = @TS "
                      + "     SET @RowCount = @@ROWCOUNT ";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// asp_addUserParam is an upsert: it updates fVALUE when the user and parameter pair
        /// exists, otherwise it inserts, so callers never see a duplicate-key error.
        /// </summary>
        protected void CreateSPUserParams()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                DeleteSP("asp_addUserParam");
                cmd.Connection = connection;

                cmd.CommandText = "CREATE PROCEDURE asp_addUserParam "
            + "  @UserId smallint "
            + " , @ParamId smallint "
                  + " , @Value nvarchar(" + 255 + ") "
                  + "   AS "
                  + "     IF EXISTS( SELECT fVALUE FROM USERPARAMS "
                  + "                WHERE fUSERID = @UserId AND fPARAMID = @ParamId) "
                  + "       UPDATE USERPARAMS "
                  + "       SET fVALUE = @Value "
                  + "       WHERE fUSERID = @UserId AND fPARAMID = @ParamId "
                  + "     ELSE "
                  + "       INSERT INTO USERPARAMS(fUSERID, fPARAMID, fVALUE) "
                  + "                       VALUES(@UserId, @ParamId, @Value) ";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates asp_GetDictionatyTS, which reads fTS for one fID into the output parameter.
        /// </summary>
        protected void CreateSPDictionatyTS()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                DeleteSP("asp_GetDictionatyTS");
                cmd.Connection = connection;

                // With no matching row the SELECT assigns nothing, so @TS keeps whatever value the
                // caller passed in.
                cmd.CommandText =
                          "CREATE PROCEDURE asp_GetDictionatyTS "
                         + "  @ID smallint, @TS smallint OUTPUT"
                         + "  AS "
                         + "   SELECT @TS=fTS FROM DICTIONARYTS WHERE fID = @ID ";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates asp_databaseSystemInfo, which returns name, size, free space, server name and
        /// the data file path of the current database through output parameters.
        /// </summary>
        protected void CreateSPDatabaseSystemInfo()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                DeleteSP("asp_databaseSystemInfo");
                cmd.Connection = connection;

                // In sysfiles, files with status bit 64 are summed as log and the rest as data.
                // Sizes are in 8 KB pages, so pages * 8192 / 1048576 gives MB; 1280 pages gives
                // "10.00 MB". Free space is data pages minus reserved pages, floored at 0.
                string query = "CREATE PROCEDURE asp_databaseSystemInfo "
                    + "  @databaseName nvarchar(" + CommonConstants.LenDBName + ") OUTPUT "
                    + ", @databaseSize nvarchar(18) OUTPUT "
                    + ", @unallocatedSpace nvarchar(18) OUTPUT "
                    + ", @serverName nvarchar(50) OUTPUT "
                    + ", @DBFullPath nvarchar(260) OUTPUT "
                    + "   AS "
                    + "     DECLARE "
                    + "       @dbsize bigint, "
                    + "       @logsize bigint, "
                    + "       @reservedpages bigint "
                    + "       BEGIN "
                    + "         SELECT @dbsize  = sum(convert(bigint,case when status & 64 = 0  then size else 0 end)) "
                    + "              , @logsize = sum(convert(bigint,case when status & 64 <> 0 then size else 0 end)) "
                    + "         FROM dbo.sysfiles "
                    + "         SELECT @reservedpages = sum(a.total_pages) "
                    + "                     FROM sys.partitions p "
                    + "                       INNER JOIN sys.allocation_units a "
                    + "                               ON (p.partition_id = a.container_id) "
                    + "         LEFT OUTER JOIN sys.internal_tables it ON p.object_id = it.object_id "
                    + "         SET @databaseName = db_name() "
                    + "         SET @databaseSize = ltrim(str((convert (dec (15,2),@dbsize) + convert (dec (15,2),@logsize)) "
                    + "               * 8192 / 1048576,15,2) + ' MB') "
                    + "         SET @unallocatedSpace = ltrim(str(( "
                    + "            case when @dbsize >= @reservedpages "
                    + "                  then (convert (dec (15,2),@dbsize) - convert (dec (15,2),@reservedpages))* 8192 / 1048576 "
                    + "                  else 0 "
                    + "             end),15,2) + ' MB') "
                    + "         SET @serverName = @@ServerName "
                    + "         SELECT @DBFullPath = physical_name FROM sys.master_files WHERE database_id = DB_ID(@databaseName) "
                    + "                  AND type_desc = 'ROWS' "
                    + "       END ";

                cmd.CommandText = query;
                cmd.ExecuteNonQuery();
            }
        }

        protected void CreateSPUserAccessItem()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                DeleteSP("asp_addUserAccessItem");
                cmd.Connection = connection;

                cmd.CommandText = "CREATE PROCEDURE asp_addUserAccessItem "
            + "  @UserID smallint "
            + " , @Subsystem smallint "
            + " , @AccessID smallint "
            + " , @AllowOperation bit "
            + " , @AllowView bit "
                        + "   AS "
                        + "     INSERT INTO USERACCESS(fUSERID, fSUBSYSTEM, fACCESSID, fALLOWOPERATION, fALLOWVIEW) "
                        + "                     VALUES(@UserID, @Subsystem, @AccessID, @AllowOperation, @AllowView) ";
                cmd.ExecuteNonQuery();

                DeleteSP("asp_editUserAccessItem");
                // The edit has no timestamp check; @RowCount 0 only means no row exists for that
                // user, subsystem and access id.
                cmd.CommandText = "CREATE PROCEDURE asp_editUserAccessItem "
            + "  @UserID smallint "
            + " , @Subsystem smallint "
            + " , @AccessID smallint "
            + " , @AllowOperation bit "
            + " , @AllowView bit "
                        + " , @RowCount int OUTPUT "
                        + "   AS "
                        + "     UPDATE USERACCESS "
                        + "       SET fALLOWOPERATION = @AllowOperation "
                        + "         , fALLOWVIEW = @AllowView "
                        + "     WHERE fUSERID = @UserID AND fSUBSYSTEM = @Subsystem AND fACCESSID = @AccessID "
                        + "     SET @RowCount = @@ROWCOUNT ";
                cmd.ExecuteNonQuery();

                DeleteSP("asp_deleteUserAccessItems");
                // Removes every access row of the user in one statement; a caller that replaces
                // permissions would run this before re-adding items.
                cmd.CommandText = "CREATE PROCEDURE asp_deleteUserAccessItems "
            + "  @UserID smallint "
                        + "   AS "
                        + "     DELETE FROM USERACCESS "
                        + "     WHERE fUSERID = @UserID ";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates the BANKAM procedures with the same add-status, timestamp-checked edit and
        /// delete, and code-rename patterns as the currency procedures.
        /// </summary>
        protected void CreateSPsBankAm()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                DeleteSP("asp_addBank");
                cmd.Connection = connection;

                // @Status 2 means the bank code exists; otherwise the row is inserted and @Status
                // is 1.
                cmd.CommandText = "CREATE PROCEDURE asp_addBank "
            + "  @Code nchar(" + CommonConstants.LenBank() + ") "
+ " , @Caption nvarchar(" + 255 + ") "
+ " , @IBANCODE nchar(" + CommonConstants.LenIBANCODE + ") "
+ " , @SWIFTCODE nvarchar(" + CommonConstants.LenSWIFTCODE + ") "
+ " , @Status int OUTPUT "
+ "   AS "
+ "     IF EXISTS( SELECT * FROM BANKAM WHERE fCODE = @Code) "
+ "       SET @Status = 2 "
+ "     ELSE "
+ "       BEGIN "
+ "         INSERT INTO BANKAM(fCODE, fCAPTION, fIBANCODE, fSWIFTCODE) "
+ "                     VALUES(@Code, @Caption, @IBANCODE, @SWIFTCODE) "
+ "         SET @Status = 1 "
+ "       END ";
                cmd.ExecuteNonQuery();

                DeleteSP("asp_editBank");
                cmd.CommandText = "CREATE PROCEDURE asp_editBank "
            + "  @Code nchar(" + CommonConstants.LenBank() + ") "
                      + " , @Caption nvarchar(" + 255 + ") "
                      + " , @IBANCODE nchar(" + CommonConstants.LenIBANCODE + ") "
                      + " , @SWIFTCODE nvarchar(" + CommonConstants.LenSWIFTCODE + ") "
                      + " , @TS varbinary(" + CommonConstants.LenTimeStamp + ") "
                      + " , @RowCount int OUTPUT "
                      + "   AS "
                      + "     UPDATE BANKAM "
                      + "       SET fCAPTION = @Caption "
                      + "         , fIBANCODE = @IBANCODE "
                      + "         , fSWIFTCODE = @SWIFTCODE "
                      + "     WHERE fCODE = @Code AND fTS = @TS "
                      + "     SET @RowCount = @@ROWCOUNT ";
                cmd.ExecuteNonQuery();

                DeleteSP("asp_deleteBank");
                cmd.CommandText = "CREATE PROCEDURE asp_deleteBank "
            + "  @Code nchar(" + CommonConstants.LenBank() + ") "
                      + " , @TS varbinary(" + CommonConstants.LenTimeStamp + ") "
                      + " , @RowCount int OUTPUT "
                      + "   AS "
                      + "     DELETE FROM BANKAM "
                      + "     WHERE fCODE = @Code AND fTS = @TS "
                      + "     SET @RowCount = @@ROWCOUNT ";
                cmd.ExecuteNonQuery();

                DeleteSP("asp_EditOnlyBankCode");
                // Renames a bank code: status 2 when @NewCode is taken; otherwise status 1, with
                // @RowCount 0 when @TS no longer matches the old row.
                cmd.CommandText = "CREATE PROCEDURE asp_EditOnlyBankCode "
            + "  @OldCode nchar(" + CommonConstants.LenBank() + ") "
            + " , @NewCode nchar(" + CommonConstants.LenBank() + ") "
                      + " , @TS varbinary(" + CommonConstants.LenTimeStamp + ") "
                      + " , @Status int OUTPUT , @RowCount int OUTPUT "
                      + "   AS "
                      + "     IF EXISTS( SELECT * FROM BANKAM WHERE fCODE = @NewCode) "
                      + "       SET @Status = 2 "
                      + "     ELSE "
                      + "       BEGIN "
                      + "         UPDATE BANKAM "
                      + "           SET fCODE = @NewCode "
                      + "         WHERE fCODE = @OldCode AND fTS = @TS "
                      + "         SET @RowCount = @@ROWCOUNT "
                      + "         SET @Status = 1 "
                      + "       END ";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Builds each CPACODES procedure in the reused StringBuilder, drops the old procedure,
        /// then runs the text. Clear between procedures keeps the texts from concatenating.
        /// </summary>
        public void CreateSPsCPACodes()
        {
            using (SqlCommand cmd = this.connection.CreateCommand())
            {
                StringBuilder sb = new StringBuilder();

                sb.Append("CREATE PROCEDURE asp_addCPACode \r\n");
                sb.Append(string.Format("  @Code nvarchar({0}) \r\n", CommonConstants.LenCPAClassifier));
                sb.Append(string.Format(", @Caption nvarchar({0}) \r\n", 255));
                sb.Append(",  @Type char(1) \r\n");
                sb.Append(",  @Status int OUTPUT \r\n");
                sb.Append("  AS \r\n");
                sb.Append("    IF EXISTS( SELECT * FROM CPACODES WHERE fCODE = @Code) \r\n");
                sb.Append("      SET @Status = 2 \r\n");
                sb.Append("    ELSE \r\n");
                sb.Append("      BEGIN \r\n");
                sb.Append("        INSERT INTO CPACODES(fCODE, fCAPTION, fTYPE) \r\n");
                sb.Append("                      VALUES(@Code, @Caption, @Type) \r\n");
                sb.Append("        SET @Status = 1 \r\n");
                sb.Append("      END \r\n");

                // DeleteSP runs its own command on the shared connection while cmd is still open,
                // which is fine because neither command holds a reader open.
                DeleteSP("asp_addCPACode");
                cmd.CommandText = sb.ToString();
                cmd.ExecuteNonQuery();

                sb.Clear();

                sb.Append("CREATE PROCEDURE asp_editCPACode \r\n");
                sb.Append(string.Format("  @Code nvarchar({0}) \r\n", CommonConstants.LenCPAClassifier));
                sb.Append(string.Format(", @Caption nvarchar({0}) \r\n", 255));
                sb.Append(",  @Type char(1) \r\n");
                sb.Append(string.Format(", @TS varbinary({0}) \r\n", CommonConstants.LenTimeStamp));
                sb.Append(",  @RowCount int OUTPUT \r\n");
                sb.Append("  AS \r\n");
                sb.Append("    UPDATE CPACODES \r\n");
                sb.Append("      SET fCAPTION = @Caption \r\n");
                sb.Append("        , fTYPE = @Type \r\n");
                sb.Append("    WHERE fCODE = @Code AND fTS = @TS \r\n");
                sb.Append("    SET @RowCount = @@ROWCOUNT \r\n");

                DeleteSP("asp_editCPACode");
                cmd.CommandText = sb.ToString();
                cmd.ExecuteNonQuery();

                sb.Clear();

                sb.Append("CREATE PROCEDURE asp_deleteCPACode \r\n");
                sb.Append(string.Format("  @Code nvarchar({0}) \r\n", CommonConstants.LenCPAClassifier));
                sb.Append(string.Format(", @TS varbinary({0}) \r\n", CommonConstants.LenTimeStamp));
                sb.Append(",  @RowCount int OUTPUT \r\n");
                sb.Append("  AS \r\n");
                sb.Append("    DELETE FROM CPACODES \r\n");
                sb.Append("    WHERE fCODE = @Code AND fTS = @TS \r\n");
                sb.Append("    SET @RowCount = @@ROWCOUNT \r\n");

                DeleteSP("asp_deleteCPACode");
                cmd.CommandText = sb.ToString();
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// asp_AddStringResource upserts on (fNAME, fCULTURE), updating both fSYSTEM and fVALUE
        /// when the pair exists.
        /// </summary>
        protected void CreateSPsStringResources()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                DeleteSP("asp_AddStringResource");
                cmd.Connection = connection;

                cmd.CommandText = "CREATE PROCEDURE asp_AddStringResource "
            + "  @Name nvarchar(" + CommonConstants.LenResourceName + ") "
            + " , @Culture nvarchar(" + CommonConstants.LenResourceCulture+ ") "
            + " , @System bit "
            + " , @Value nvarchar(" + CommonConstants.LenResourceValue + ") "
                      + "   AS "
                      + "     IF EXISTS( SELECT * FROM STRINGRESOURCES WHERE fNAME = @Name AND fCULTURE = @Culture) "
                      + "        UPDATE STRINGRESOURCES SET fSYSTEM = @System, fVALUE = @Value "
                      + "        WHERE fNAME = @Name AND fCULTURE = @Culture "
                      + "    ELSE "
                      + "        INSERT INTO STRINGRESOURCES(fNAME, fCULTURE, fSYSTEM, fVALUE) "
                      + "                             VALUES(@Name, @Culture, @System, @Value) ";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates asp_AddTREEDEF, an upsert by name that updates every flag when the row exists,
        /// and asp_GetTreeDefTS.
        /// </summary>
        protected void CreateSPsTREEDEF()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                DeleteSP("asp_AddTREEDEF");
                cmd.Connection = connection;

                // On insert, fEXTENSION is set to '' rather than left NULL; the update branch
                // never touches fEXTENSION, so an existing extension survives a redefinition.
                cmd.CommandText = "CREATE PROCEDURE asp_AddTREEDEF "
            + "  @Name nvarchar(" + CommonConstants.LenTreeName + ") "
            + " , @CaptionId nvarchar(" + 50 + ") "
            + " , @NodeCaptionId nvarchar(" + 50 + ") "
            + " , @CodeCaptionId nvarchar(" + 50 + ") "
            + " , @CodeLen smallint "
            + " , @CaptionLen smallint "
            + " , @System bit "
            + " , @MultiLevel bit "
            + " , @PrefixBased bit"
            + " , @DocumentBased bit"
            + " , @IsLogAvailable bit"
            + " , @IsClosedAvailable bit"
                      + " , @AttachmentsTypes tinyint "
                      + "   AS "
                      + "     IF EXISTS( SELECT * FROM TREEDEF WHERE fNAME = @Name) "
                      + "       UPDATE TREEDEF SET fCAPTIONID = @CaptionId, fNODECAPTIONID = @NodeCaptionId, fCODECAPTIONID = @CodeCaptionId "
                      + "                        , fCODELEN = @CodeLen, fCAPTIONLEN = @CaptionLen, fMULTILEVEL = @MultiLevel "
                      + "                        , fPREFIXBASED = @PrefixBased, fDOCUMENTBASED = @DocumentBased "
                      + "                        , fISLOGAVAILABLE = @IsLogAvailable, fISCLOSEDAVAILABLE = @IsClosedAvailable "
                      + "                        , fATTACHMENTSTYPES = @AttachmentsTypes "
                      + "                        , fSYSTEM = @System "
                      + "       WHERE fNAME = @Name "
                      + "     ELSE "
                      + "       INSERT INTO TREEDEF(fNAME, fCAPTIONID, fNODECAPTIONID, fCODECAPTIONID, fCODELEN, fCAPTIONLEN, fMULTILEVEL "
                      + "                         , fPREFIXBASED, fDOCUMENTBASED, fISLOGAVAILABLE, fISCLOSEDAVAILABLE, fATTACHMENTSTYPES, fSYSTEM, fEXTENSION) "
                      + "                    VALUES(@Name, @CaptionId, @NodeCaptionId, @CodeCaptionId, @CodeLen, @CaptionLen, @MultiLevel "
                      + "                         , @PrefixBased, @DocumentBased, @IsLogAvailable, @IsClosedAvailable, @AttachmentsTypes, @System, '') ";
                cmd.ExecuteNonQuery();
                DeleteSP("asp_GetTreeDefTS");
                // asp_GetTreeDefTS assigns fTS for the named tree to @TS; with no match the output
                // keeps the caller's value.
                cmd.CommandText = "CREATE PROCEDURE asp_GetTreeDefTS "
                    + "  @Name nvarchar(" + CommonConstants.LenTreeName + "), @TS smallint OUTPUT"
                    + "  AS "
                    + "     SELECT @TS = fTS FROM TREEDEF WHERE fNAME = @Name ";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates the TREES procedures. Add and edit return the node's new timestamp so the caller
        /// can edit again without rereading the row.
        /// </summary>
        protected void CreateSPsTrees()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                DeleteSP("asp_addTreeNode");
                cmd.Connection = connection;

                // The INSERT's OUTPUT clause captures the server-generated fTS into the table
                // variable, and @TS is read from it. @Status 2 reports an existing (fTREEID,
                // fCODE) with nothing inserted.
                cmd.CommandText = "CREATE PROCEDURE asp_addTreeNode "
            + "  @TreeID nvarchar(" + CommonConstants.LenTreeName + ") "
            + " , @Code nvarchar(" + CommonConstants.LenTreeCode + ") "
            + " , @Caption nvarchar(" + CommonConstants.LenTreeCaption + ") "
            + " , @Path nvarchar(" + CommonConstants.LenTreePath + ") "
            + " , @Parent nvarchar(" + CommonConstants.LenTreeCode + ") "
            + " , @Leaf bit "
            + " , @Closed bit "
            + " , @ISN uniqueidentifier "
            + " , @DocBaseISN uniqueidentifier"
            + " , @BODY nvarchar(" + CommonConstants.LenTreeBody + ")"
            + " , @TS varbinary(" + CommonConstants.LenTimeStamp + ") OUTPUT "
                      + " , @Status int OUTPUT "
                      + "   AS "
                      + "     IF EXISTS( SELECT * FROM TREES WHERE fTREEID = @TreeID AND fCODE = @Code) "
                      + "       SET @Status = 2 "
                      + "     ELSE "
                      + "       BEGIN "
                      + "         DECLARE @T table(fTS varbinary(" + CommonConstants.LenTimeStamp + "))"
                      + "         INSERT INTO TREES(fTREEID, fCODE, fCAPTION, fPATH "
                      + "                         , fPARENT, fLEAF, fCLOSED, fISN, fDOCBASEISN, fBODY) "
                      + "                    OUTPUT inserted.fTS INTO @T "
                      + "                    VALUES(@TreeID, @Code, @Caption, @Path "
                      + "                         , @Parent, @Leaf, @Closed, @ISN, @DocBaseISN, @BODY) "
                      + "         SET @TS = (SELECT fTS FROM @T) "
                      + "         SET @Status = 1 "
                      + "       END ";
                cmd.ExecuteNonQuery();

                DeleteSP("asp_editTreeNode");
                // The update matches on @TSI and captures the new timestamp into @T. When no row
                // matches, @RowCount is 0 and @TSO becomes NULL, because the subquery over the
                // empty table variable yields no value.
                cmd.CommandText = "CREATE PROCEDURE asp_editTreeNode "
            + "  @TreeID nvarchar(" + CommonConstants.LenTreeName + ") "
            + " , @Code nvarchar(" + CommonConstants.LenTreeCode + ") "
                      + " , @Caption nvarchar(" + CommonConstants.LenTreeCaption + ") "
                      + " , @Path nvarchar(" + CommonConstants.LenTreePath + ") "
                      + " , @Parent nvarchar(" + CommonConstants.LenTreeCode + ") "
                      + " , @Closed bit "
                      + " , @DocBaseISN uniqueidentifier "
                      + " , @BODY nvarchar(" + CommonConstants.LenTreeBody + ") "
                      + " , @TSI varbinary(" + CommonConstants.LenTimeStamp + ") "
                      + " , @TSO varbinary(" + CommonConstants.LenTimeStamp + ") OUTPUT "
                      + " , @RowCount int OUTPUT "
                      + "   AS "
                      + "     DECLARE @T table(fTS varbinary(" + CommonConstants.LenTimeStamp + "))"
                      + "     UPDATE TREES "
                      + "       SET fCODE = @Code "
                      + "         , fCAPTION = @Caption "
                      + "         , fPATH = @Path "
                      + "         , fPARENT = @Parent "
                      + "         , fCLOSED = @Closed "
                      + "         , fDOCBASEISN = @DocBaseISN "
                      + "         , fBODY = @BODY "
                      + "     OUTPUT inserted.fTS INTO @T "
                      + "     WHERE fTREEID = @TreeID AND fCODE = @Code AND fTS = @TSI "
                      + "     SET @RowCount = @@ROWCOUNT "
                      + "     SET @TSO = (SELECT fTS FROM @T) ";
                cmd.ExecuteNonQuery();

                DeleteSP("asp_editTreeNodeLeaf");
                // Changes fLEAF only when it differs: the NOT fLEAF = @Leaf condition means
                // @RowCount is 0 both for a stale @TSI and for a node already in the requested
                // state.
                cmd.CommandText = "CREATE PROCEDURE asp_editTreeNodeLeaf "
            + "  @TreeID nvarchar(" + CommonConstants.LenTreeName + ") "
            + " , @Code nvarchar(" + CommonConstants.LenTreeCode + ") "
                      + " , @Leaf bit "
                      + " , @TSI varbinary(" + CommonConstants.LenTimeStamp + ") "
                      + " , @RowCount int OUTPUT "
                      + "   AS "
                      + "     UPDATE TREES "
                      + "       SET fLEAF = @Leaf "
                      + "     WHERE fTREEID = @TreeID AND fCODE = @Code AND fTS = @TSI AND NOT fLEAF = @Leaf "
                      + "     SET @RowCount = @@ROWCOUNT ";
                cmd.ExecuteNonQuery();

                DeleteSP("asp_deleteTreeNode");
                // Deletes one node by tree, code and timestamp; child nodes and TREESLOG rows are
                // not touched by this procedure.
                cmd.CommandText = "CREATE PROCEDURE asp_deleteTreeNode "
                      + "  @TreeID nvarchar(" + CommonConstants.LenTreeName + ") "
                      + " , @Code nvarchar(" + CommonConstants.LenTreeCode + ") "
                      + " , @TS varbinary(" + CommonConstants.LenTimeStamp + ") "
                      + " , @RowCount int OUTPUT "
                      + "   AS "
                      + "     DELETE FROM TREES "
                      + "     WHERE fTREEID = @TreeID AND fCODE = @Code AND fTS = @TS "
                      + "     SET @RowCount = @@ROWCOUNT ";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// asp_addTreesLog inserts without fDATE, so the column default supplies it;
        /// asp_deleteTreesLog clears all history of one node.
        /// </summary>
        protected void CreateSPsTreesLog()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                DeleteSP("asp_addTreesLog");
                cmd.Connection = connection;

                cmd.CommandText = "CREATE PROCEDURE asp_addTreesLog "
            + "  @TreeID nvarchar(" + CommonConstants.LenTreeName + ") "
            + " , @Code nvarchar(" + CommonConstants.LenTreeCode + ") "
            + " , @OP tinyint "
            + " , @COMPNAME nvarchar(" + CommonConstants.LenCompName + ") "
                      + " , @COMMENT nvarchar(" + 255 + ") "
                      + " , @USERID smallint "
                      + "   AS "
                      + "     INSERT INTO TREESLOG(fTREEID, fCODE, fUSERID, fOP, fCOMMENT, fCOMPNAME) "
                      + "                   VALUES(@TreeID, @Code, @USERID, @OP, @COMMENT, @COMPNAME) ";
                cmd.ExecuteNonQuery();

                DeleteSP("asp_deleteTreesLog");
                cmd.CommandText = "CREATE PROCEDURE asp_deleteTreesLog "
                      + "  @TreeID nvarchar(" + CommonConstants.LenTreeName + ") "
                      + " , @Code nvarchar(" + CommonConstants.LenTreeCode + ") "
                      + "   AS "
                      + "     DELETE FROM TREESLOG "
                      + "     WHERE fTREEID = @TreeID AND fCODE = @Code ";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates the DATAVIEWDEF procedures: an upsert, a timestamped delete, an enabled toggle,
        /// and a default selector that works per group.
        /// </summary>
        protected void CreateSPsDATAVIEWDEF()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                DeleteSP("asp_AddDATAVIEWDEF");
                cmd.Connection = connection;

                // New rows always start with fDEFAULT 0, and the update branch leaves fDEFAULT
                // alone, so only asp_ChangeDefaultDATAVIEWDEF sets the default flag.
                cmd.CommandText = "CREATE PROCEDURE asp_AddDATAVIEWDEF "
            + "  @Name nvarchar(" + CommonConstants.LenDataViewName + ") "
            + " , @CaptionId nvarchar(" + 50 + ") "
            + " , @Group nvarchar(" + CommonConstants.LenDataViewGroup + ") "
                                + " , @System bit "
                                + " , @Enabled bit "
                                + " , @Definition nvarchar(max) "
                    + "   AS "
                    + "     IF EXISTS( SELECT * FROM DATAVIEWDEF WHERE fNAME = @Name And fGROUP = @Group) "
                    + "       UPDATE DATAVIEWDEF "
                    + "         SET fCAPTIONID = @CaptionId "
                    + "           , fSYSTEM = @System "
                    + "           , fENABLED = @Enabled "
                    + "           , fDEFINITION = @Definition "
                    + "       WHERE fNAME = @Name And fGROUP = @Group "
                    + "    ELSE "
                    + "       INSERT INTO DATAVIEWDEF(fNAME, fCAPTIONID, fGROUP, fSYSTEM, fENABLED, fDEFAULT, fDEFINITION) "
                    + "                        VALUES(@Name, @CaptionId, @Group, @System, @Enabled, 0 "
                    + "       , @Definition) ";
                cmd.ExecuteNonQuery();

                DeleteSP("asp_deleteDATAVIEWDEF");
                cmd.CommandText = "CREATE PROCEDURE asp_deleteDATAVIEWDEF "
                    + "  @Name nvarchar(" + CommonConstants.LenDataViewName + ") "
                    + " , @Group nvarchar(" + CommonConstants.LenDataViewGroup + ") "
                    + " , @TS varbinary(" + CommonConstants.LenTimeStamp + ") "
                    + " , @RowCount int OUTPUT "
                    + "   AS "
                    + "     DELETE FROM DATAVIEWDEF "
                    + "     WHERE fNAME = @Name And fGROUP = @Group AND fTS = @TS "
                    + "     SET @RowCount = @@ROWCOUNT ";
                cmd.ExecuteNonQuery();

                DeleteSP("asp_ChangeEnabledDATAVIEWDEF");
                cmd.CommandText = "CREATE PROCEDURE asp_ChangeEnabledDATAVIEWDEF "
                    + "  @Name nvarchar(" + CommonConstants.LenDataViewName + ") "
                    + " , @Group nvarchar(" + CommonConstants.LenDataViewGroup + ") "
                    + " , @Enabled bit "
                    + " , @TS varbinary(" + CommonConstants.LenTimeStamp + ") "
                    + " , @RowCount int OUTPUT "
                    + "   AS "
                    + "     UPDATE DATAVIEWDEF SET fENABLED = @Enabled "
                    + "     WHERE fNAME = @Name And fGROUP = @Group AND fTS = @TS "
                    + "     SET @RowCount = @@ROWCOUNT ";
                cmd.ExecuteNonQuery();
                
                DeleteSP("asp_ChangeDefaultDATAVIEWDEF");
                // Clears fDEFAULT for the whole group first, then sets it on the named row only
                // when @Default is 1, so each call leaves at most one default per group; passing 0
                // just clears the group.
                cmd.CommandText = "CREATE PROCEDURE asp_ChangeDefaultDATAVIEWDEF "
                    + "  @Name nvarchar(" + CommonConstants.LenDataViewName + ") "
                    + " , @Group nvarchar(" + CommonConstants.LenDataViewGroup + ") "
                    + " , @Default bit "
                    + "   AS "
                    + "     BEGIN "
                    + "       UPDATE DATAVIEWDEF SET fDEFAULT = 0 "
                    + "       WHERE fGROUP = @Group "
                    + "       IF @Default = 1 "
                    + "         UPDATE DATAVIEWDEF SET fDEFAULT = @Default "
                    + "         WHERE fNAME = @Name And fGROUP = @Group "
                    + "     END ";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates the USERREPORTS procedures: an upsert that stamps fUPDATEDATE, a timestamped
        /// delete, and an execution counter.
        /// </summary>
        protected void CreateSPsUserReports()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                DeleteSP("asp_AddUserReport");
                cmd.Connection = connection;

                // Insert sets fUPDATEDATE and fLASTEXEC to now and fEXECCOUNT to 0; an update
                // refreshes only fUPDATEDATE, so usage statistics survive a redefinition.
                cmd.CommandText = "CREATE PROCEDURE asp_AddUserReport "
            + "  @Name nvarchar(" + CommonConstants.LenUserReportName + ") "
            + " , @CaptionId nvarchar(" + 50 + ") "
            + " , @DataProvider nvarchar(" + CommonConstants.LenDataProviderName + ") "
                                + " , @System bit "
                                + " , @Definition nvarchar(max) "
                   + "   AS "
                   + "     IF EXISTS( SELECT * FROM USERREPORTS WHERE fNAME = @Name) "
                   + "       UPDATE USERREPORTS "
                   + "         SET fCAPTIONID = @CaptionId "
                   + "           , fDATAPROVIDER = @DataProvider "
                   + "           , fSYSTEM = @System "
                   + "           , fDEFINITION = @Definition "
                   + "           , fUPDATEDATE = getdate() "
                   + "       WHERE fNAME = @Name "
                   + "     ELSE "
                   + "       INSERT INTO USERREPORTS(fNAME, fCAPTIONID, fDATAPROVIDER, fSYSTEM "
                   + "                             , fUPDATEDATE, fLASTEXEC, fEXECCOUNT, fDEFINITION) "
                   + "                        VALUES(@Name, @CaptionId, @DataProvider, @System "
                   + "                             ,   getdate(), getdate(),          0, @Definition) ";
                cmd.ExecuteNonQuery();

                DeleteSP("asp_deleteUserReport");
                cmd.CommandText = "CREATE PROCEDURE asp_deleteUserReport "
                          + "  @Name nvarchar(" + CommonConstants.LenUserReportName + ") "
                          + " , @TS varbinary(" + CommonConstants.LenTimeStamp + ") "
                          + " , @RowCount int OUTPUT "
                          + "   AS "
                          + "     DELETE FROM USERREPORTS "
                          + "     WHERE fNAME = @Name AND fTS = @TS "
                          + "     SET @RowCount = @@ROWCOUNT ";
                cmd.ExecuteNonQuery();

                DeleteSP("asp_updateLastExecDateUserReport");
                // Each call stamps fLASTEXEC and adds 1 to fEXECCOUNT, for example 4 becomes 5; no
                // row changes for an unknown name.
                cmd.CommandText = "CREATE PROCEDURE asp_updateLastExecDateUserReport "
            + "  @Name nvarchar(" + CommonConstants.LenUserReportName + ") "
                      + "   AS "
                      + "     UPDATE USERREPORTS "
                      + "       SET fLASTEXEC = getdate() "
                      + "         , fEXECCOUNT = fEXECCOUNT + 1 "
                      + "     WHERE fNAME = @Name ";
                cmd.ExecuteNonQuery();

            }
        }

        /// <summary>
        /// Creates the AWP upsert and timestamp-checked delete, following the same patterns as the
        /// user reports.
        /// </summary>
        protected void CreateSPsAWPs()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                DeleteSP("asp_AddAWP");
                cmd.Connection = connection;

                cmd.CommandText = "CREATE PROCEDURE asp_AddAWP "
            + "  @Name nvarchar(" + CommonConstants.LenAWPName + ") "
            + " , @CaptionId nvarchar(" + 50 + ") "
                                + " , @System bit "
                                + " , @Definition nvarchar(max) "
                    + "   AS "
                    + "     IF EXISTS( SELECT * FROM AWP WHERE fNAME = @Name) "
                    + "       UPDATE AWP "
                    + "         SET fCAPTIONID = @CaptionId "
                    + "           , fSYSTEM = @System "
                    + "           , fDEFINITION = @Definition "
                    + "       WHERE fNAME = @Name "
                    + "     ELSE "
                    + "       INSERT INTO AWP(fNAME, fCAPTIONID, fSYSTEM, fDEFINITION) "
                    + "                VALUES(@Name, @CaptionId, @System, @Definition) ";
                cmd.ExecuteNonQuery();

                DeleteSP("asp_deleteAWP");
                cmd.CommandText = "CREATE PROCEDURE asp_deleteAWP "
                    + "  @Name nvarchar(" + CommonConstants.LenAWPName + ") "
                    + " , @TS varbinary(" + CommonConstants.LenTimeStamp + ") "
                    + " , @RowCount int OUTPUT "
                    + "   AS "
                    + "     DELETE FROM AWP "
                    + "     WHERE fNAME = @Name AND fTS = @TS "
                    + "     SET @RowCount = @@ROWCOUNT ";
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Creates the USERSCRIPTS upsert and timestamp-checked delete, following the same patterns
        /// as the AWP procedures.
        /// </summary>
        protected void CreateSPsUserScripts()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                DeleteSP("asp_AddUserScript");
                cmd.Connection = this.connection;

                cmd.CommandText = "CREATE PROCEDURE asp_AddUserScript "
                                      + "  @Name nvarchar(" + CommonConstants.LenUserScriptNameLength + ") "
                                      + " , @Caption nvarchar(" + CommonConstants.LenUserScriptCaptionLength + ") "
                                      + " , @Definition nvarchar(max) "
                                      + "   AS "
                                      + "     IF EXISTS( SELECT * FROM USERSCRIPTS WHERE fNAME = @Name) "
                                      + "       UPDATE USERSCRIPTS "
                                      + "         SET fCAPTION = @Caption "
                                      + "           , fDEFINITION = @Definition "
                                      + "       WHERE fNAME = @Name "
                                      + "     ELSE "
                                      + "       INSERT INTO USERSCRIPTS(fNAME, fCAPTION, fDEFINITION) "
                                      + "                        VALUES(@Name, @Caption, @Definition) ";
                cmd.ExecuteNonQuery();

                this.DeleteSP("asp_deleteUserScript");
                cmd.CommandText = "CREATE PROCEDURE asp_deleteUserScript "
                    + "  @Name nvarchar(" + CommonConstants.LenUserScriptNameLength + ") "
                    + " , @TS varbinary(" + CommonConstants.LenTimeStamp + ") "
                    + " , @RowCount int OUTPUT "
                    + "   AS "
                    + "     DELETE FROM USERSCRIPTS "
                    + "     WHERE fNAME = @Name AND fTS = @TS "
                    + "     SET @RowCount = @@ROWCOUNT ";
                cmd.ExecuteNonQuery();
            }

        }

        /// <summary>
        /// Migrates an older TEMPLATES table to the (fTYPE, fNAME) key; it acts only when fTYPE is
        /// missing, so calling it on an up-to-date database does nothing.
        /// </summary>
        public void ChangeTemplates_fTYPE()
        {
            using (SqlCommand cmd = new SqlCommand())
            {
                cmd.Connection = this.connection;
                // The long timeout applies to every statement below, since adding a column and
                // rebuilding the clustered index rewrite the whole table.
                cmd.CommandTimeout = CommonConstants.LongQueryTimeout;
                if (!this.ExistsColumnInTable("TEMPLATES", "fTYPE"))
                {
	                // A NOT NULL column can only be added to existing rows with a default, so
	                // every existing template receives 'D'.
	                cmd.CommandText = "alter table TEMPLATES " + Environment.NewLine
	                                + "    add fTYPE char(1) not null constraint DF_NOTNULL_TEMP default ('D')";
	                cmd.ExecuteNonQuery();
	
	                // Dropping the default right away means later inserts must supply fTYPE
	                // explicitly, as the TEMPLATES table built by CreateTableTemplates expects.
	                cmd.CommandText = "alter table TEMPLATES " + Environment.NewLine
                                + "    drop constraint DF_NOTNULL_TEMP";
	                cmd.ExecuteNonQuery();
	
	                // The old clustered index is dropped and rebuilt with fTYPE leading, so the
	                // same fNAME may now exist once per type.
	                cmd.CommandText = "DROP index PK_TEMPLATES ON TEMPLATES";
	                cmd.ExecuteNonQuery();
	
	                cmd.CommandText = "CREATE UNIQUE CLUSTERED INDEX PK_TEMPLATES ON TEMPLATES (fTYPE, fNAME)";
	                cmd.ExecuteNonQuery();
                }
            }
        }

    }
}
