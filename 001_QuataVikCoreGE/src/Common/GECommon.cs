/*
 * Converts waybill and invoice states and statuses between text, enums and raw integer codes, and
 * turns them into localized Resources strings for display. The Set* methods parse a string into an
 * enum. The Decode* methods take that enum, or a raw int code, and pick a resource string,
 * returning an empty string for anything unmatched. The class also checks a settlement account
 * against GEConst.TBCCode and holds one static IBOSExtension, which must be registered through
 * InitBOSExtension before BOSExtension() returns anything but null.
 */
using System;
using QuataVik.Core.GE.eInvoicingGE;
using System.Resources;
using QuataVik.Core.GE.eWayBills;
using QuataVik.Core.GE.DirectoriesInner;
using QuataVik.Core.GE;

namespace QuataVik.Core.GE.Common
{
	public static class GECommon
	{

        /// <summary>
        /// The result of Enum.TryParse is ignored, so null or unknown text yields the default 0,
        /// which is RSWayBillStates.None. Names are matched case-sensitively, and numeric strings
        /// also parse: "9" succeeds with an undefined value, which DecodeRSWayBillState then turns
        /// into an empty string.
        /// </summary>
        public static RSWayBillStates SetRSWayBillState(string WBState)
        {
            RSWayBillStates RSWayBillState;
            Enum.TryParse(WBState, out RSWayBillState);
            return RSWayBillState;
        }

        public static RSWayBillStatuses SetRSWayBillStatus(string RSWBStatus)
        {
            RSWayBillStatuses RSWayBillStatus;
            Enum.TryParse(RSWBStatus, out RSWayBillStatus);
            return RSWayBillStatus;
        }


        /// <summary>
        /// Same rule as the waybill setters: input that does not parse falls back to
        /// RSInvoiceStates.None.
        /// </summary>
        public static RSInvoiceStates SetRSInvoiceState(string InvoiceState)
        {
            RSInvoiceStates RSInvoiceState;
            Enum.TryParse(InvoiceState, out RSInvoiceState);
            return RSInvoiceState;
        }

        public static RSInvoiceStatuses SetRSInvoiceStatus(string RSInvoiceStatus)
        {
            RSInvoiceStatuses RSInvoiceState;
            Enum.TryParse(RSInvoiceStatus, out RSInvoiceState);
            return RSInvoiceState;
        }




        /// <summary>
        /// None and any value outside the four cases return an empty string, not null.
        /// </summary>
        public static string DecodeRSWayBillState(RSWayBillStates RSWayBillState)
        {
            switch (RSWayBillState)
            {
                case RSWayBillStates.DraftState:
                    return Resources.RSDraftState;

                case RSWayBillStates.ActiveState:
                    return Resources.RSActivated;

                case RSWayBillStates.ClosedState:
                    return Resources.RSClosed;

                case RSWayBillStates.CanceledState:
                    return Resources.RSCanceled;

                default:
                    return "";
            }
        }

        public static string DecodeRSWayBillStatus(RSWayBillStatuses RSWayBillStatus)
        {
            switch (RSWayBillStatus)
            {
                case RSWayBillStatuses.OnTheWay:
                    return Resources.RSOnTheWay;

                case RSWayBillStatuses.ConfirmedStatus:
                    return Resources.RSConfirmed;

                case RSWayBillStatuses.RefusedStatus:
                    return Resources.RSRefused;

                default:
                    return "";
            }
        }

        /// <summary>
        /// Takes the raw service code, not the enum. Raw 0 is draft and raw 1 is activated, while
        /// RSWayBillStates.DraftState is 1, so casting the enum to int here would shift the text by
        /// one. GEConst.RCGEWayBillsStatuses.Deleted (-1) has no case and decodes to an empty
        /// string.
        /// </summary>
        public static string DecodeRSGEWayBillStatus(int RSWayBillStatus)
        {
            switch (RSWayBillStatus)
            {
                case 0:
                    return Resources.RSDraftState;

                case 1:
                    return Resources.RSActivated;

                case 2:
                    return Resources.RSClosed;

                case -2:
                    return Resources.RSCanceled;

                default:
                    return "";
            }
        }



        public static string DecodeRSInvoiceState(RSInvoiceStates RSInvoiceState)
        {
            switch (RSInvoiceState)
            {
                case RSInvoiceStates.CreatedState:
                    return Resources.RSCreatedState;

                case RSInvoiceStates.SendedToBuyerState:
                    return Resources.RSSendedToBuyerState;

                case RSInvoiceStates.ConfirmedPlusState:
                    return Resources.RSConfirmedPlusState;

                case RSInvoiceStates.CanceledState:
                    return Resources.RSCanceled;

                case RSInvoiceStates.DeletedState:
                    return Resources.RSDeleted;

                default:
                    return "";
            }
        }

        public static string DecodeRSInvoiceStatus(RSInvoiceStatuses RSInvoiceStatus)
        {
            switch (RSInvoiceStatus)
            {
                case RSInvoiceStatuses.Received:
                    return Resources.RSReceived;

                case RSInvoiceStatuses.ConfirmedStatus:
                    return Resources.RSConfirmed;

                case RSInvoiceStatuses.RefusedStatus:
                    return Resources.RSRefused;

                default:
                    return "";
            }
        }

        /// <summary>
        /// Both 1 and 5 yield the sent-to-buyer text, and -1 yields the deleted text. Any code
        /// outside -1 to 9 returns an empty string.
        /// </summary>
        public static string DecodeRSGEInvoiceStatus(int RSInvoiceStatus)
        {
            switch (RSInvoiceStatus)
            {
                //?????????????? draft
                case 0:
                     return Resources.RSDraftState;

                //?????????? / ushualod
                case 1:
                case 5:
                    return Resources.RSSendedToBuyerState;

                //confirmed - damtkicebulia
                case 2:
                    return Resources.RSConfirmed;
                //primary - Xelshemwerelia
                case 3:
                    return Resources.RSPrimary;

                //refused - uaryofilia
                case 4:
                    return Resources.RSRefused;

                //canceled - gauqmebulia
                case 6:
                    return Resources.RSCanceled;

                //revoked - Caxevilia
                case 7:
                    return Resources.RSRevokedState;

                //confimedplus - Damtkicebulia Plus
                case 8:
                    return Resources.RSConfirmedPlusState;

                //DeletedState - waSlilia
                case -1:
                    return Resources.RSDeleted;

                //Replaced-cvlilia
                case 9:
                    return Resources.RSReplaced;

                default:
                    return "";
            }
        }


		#region TBC

        public static bool Is_TBC_Account(string SettlementAccount)
		{
			// Compares the characters at index 4 and 5, so "AB12TB3456" gives "TB" and returns
			// true. A string shorter than six characters makes Substring throw
			// ArgumentOutOfRangeException, and null throws NullReferenceException.
			return ((SettlementAccount.Substring(4, 2) == GEConst.TBCCode));
		}

		#endregion




        public static void InitBOSExtension(IBOSExtension BOSExtension)
        {
            mBOSExtension = BOSExtension;
            // The flag is set even when BOSExtension is null, so it records only that the call
            // happened. A second call replaces the stored instance.
            mInitialized = true;
        }

        public static IBOSExtension BOSExtension()
        {
            // Returns null until InitBOSExtension has run, because the field starts unassigned.
            return mBOSExtension;
        }

        public static bool IsBOSExtensionInitialized()
        {
            return mInitialized;
        }

        private static bool mInitialized = false;

        private static IBOSExtension mBOSExtension;
	}
}
