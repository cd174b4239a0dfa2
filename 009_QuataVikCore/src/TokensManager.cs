/*
 * Keeps one token and account e-mail per application type in the TOKENS table, keyed by fAPP, over
 * a caller-supplied connection that must be open. Token reads the pair, Store writes it by
 * updating first and inserting only when no row matched, and Delete removes it.
 */
using System.Data;
using System.Data.SqlClient;

public class TokensManager
{
  private SqlConnection Connection;

  public TokensManager(SqlConnection Connection)
  {
    this.Connection = Connection;
  }

  /// <summary>
  /// Returns the token and sets AccountEmail through ref. When no row has this fAPP, both come back
  /// as empty strings; otherwise only the first row read is used.
  /// </summary>
  public string Token(short TokenType, ref string AccountEmail)
  {
    string token = null;
    using (SqlCommand sqlCommand = new SqlCommand())
    {
      sqlCommand.Connection = this.Connection;
      sqlCommand.CommandText = "SELECT fTOKEN, fACCOUNTEMAIL FROM TOKENS WHERE fAPP = @APP";
      sqlCommand.Parameters.Add("@APP", SqlDbType.SmallInt).Value = TokenType;
      using (SqlDataReader sqlDataReader = sqlCommand.ExecuteReader())
      {
        if (sqlDataReader.Read())
        {
          token = sqlDataReader.GetString(sqlDataReader.GetOrdinal("fTOKEN"));
          AccountEmail = sqlDataReader.GetString(sqlDataReader.GetOrdinal("fACCOUNTEMAIL"));
        }
        else
        {
          token = "";
          AccountEmail = "";
        }
      }
    }
    return token;
  }

  public void Store(short TokenType, string Token, string AccountEmail)
  {
    using (SqlCommand sqlCommand = new SqlCommand())
    {
      sqlCommand.Connection = this.Connection;
      sqlCommand.CommandText = "UPDATE TOKENS SET fTOKEN = @TOKEN, fACCOUNTEMAIL = @ACCOUNTEMAIL WHERE fAPP = @APP";
      sqlCommand.Parameters.Add("@APP", SqlDbType.SmallInt).Value = TokenType;
      sqlCommand.Parameters.Add("@TOKEN", SqlDbType.NVarChar).Value = Token;
      sqlCommand.Parameters.Add("@ACCOUNTEMAIL", SqlDbType.NVarChar).Value = AccountEmail;
      // ExecuteNonQuery reports zero affected rows when no row has this fAPP, and that triggers
      // the insert with the same three parameters.
      if (sqlCommand.ExecuteNonQuery() == 0)
      {
        sqlCommand.CommandText = "INSERT INTO TOKENS(fAPP, fTOKEN, fACCOUNTEMAIL) VALUES(@APP, @TOKEN, @ACCOUNTEMAIL)";
        sqlCommand.ExecuteNonQuery();
      }
    }
  }

  public void Delete(short TokenType)
  {
    using (SqlCommand sqlCommand = new SqlCommand())
    {
      sqlCommand.Connection = this.Connection;
      sqlCommand.CommandText = "DELETE FROM TOKENS WHERE fAPP = @APP";
      sqlCommand.Parameters.Add("@APP", SqlDbType.SmallInt).Value = TokenType;
      sqlCommand.ExecuteNonQuery();
    }
  }
}
