/*
 * Defines the state, status and correction-type enums, each backed by short and each with None =
 * 0. That zero is what the Set* methods in GECommon return when Enum.TryParse fails, and what
 * their Decode* counterparts turn into an empty string.
 */
using System.Resources;

namespace QuataVik.Core.GE.Common
{
    public enum RSWayBillStates : short
    {
        None = 0,
        DraftState = 1,
        ActiveState = 2,
        ClosedState = 3,
        CanceledState = 4
    }

    public enum RSWayBillStatuses : short
    {
        None = 0,
        OnTheWay = 1,
        ConfirmedStatus = 2,
        RefusedStatus = 3
    }


    public enum RSInvoiceStates : short
    {
        None = 0,
        CreatedState = 1,
        SendedToBuyerState = 2,
        ConfirmedPlusState = 3,
        CanceledState = 4,
        DeletedState = 5
    }

    public enum RSInvoiceStatuses : short
    {
        None = 0,
        Received = 1,
        ConfirmedStatus = 2,
        RefusedStatus = 3,
    }

    public enum RSInvoiceCorrectionTypes : short
    {
        None = 0,
        CanceledGatheringOperation = 1,
        ChangedGatheringOperation = 2,
        ChangedPrices = 3,
        ReturnedGoods = 4
    }

}
