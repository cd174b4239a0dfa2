/*
 * Reads and writes the RSLogin and per-user RSUser string parameters through the base class's
 * string parameter methods, each keyed by its own ID, 500 or 502.
 */
using System;
using QuataVik.Core;

public class RSParamManager : ParamManagerBase
{
    private const short RSLoginID = 500;

    private const short RSUserID = 502;

    public RSParamManager(QuataVik.Core.BusinessObjectsServerBase BOS, bool IsEmergencyMode) : base(BOS, IsEmergencyMode)
    {
    }

    public String RSLogin
    {
        get
        {
            // -1 is the default user id, also used by get_RSUser.
            return GetStringParam(RSLoginID, -1);
        }
        set
        {
            SetStringParam(RSLoginID, value, -1, true);
        }
    }

    public String get_RSUser(short UserID = -1)
    {
        return GetStringParam(RSUserID, UserID);
    }

    /// <summary>
    /// Stores under ID 502 for the given UserID, the same place that get_RSUser reads from.
    /// </summary>
    public void set_RSUser(String value, short UserID = -1)
    {
        SetStringParam(RSUserID, value, UserID, true);
    }
}
