/*
 * Holds one DATABASES entry filled by the databases provider. Matched compares a string key with
 * Name, and TS starts as an 8-byte array so the reader can copy the row timestamp into it.
 */
using System.Data.SqlClient;

namespace QuataVik.Core.Directories {
public class DatabasesRow: IMatchedUpdateKey {

    private string mName;
    private string mCaption;
    private string mServerName;
    
    public string Name
    {
        get { return mName; }
        set { mName = value; }
    }

    public string Caption
    {
        get { return mCaption; }
        set { mCaption = value; }
    }

    public string ServerName
    {
      get { return mServerName; }
      set { mServerName = value; }
    }

    public bool Matched(object key) {
        return (string)key == Name;
    }

    public byte[] TS = new byte[8];
    public DatabasesRow()
    {
        Name = "";
        Caption = "";
        ServerName = "";
    }
}
}
