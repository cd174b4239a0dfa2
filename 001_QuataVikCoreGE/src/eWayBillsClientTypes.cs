/*
 * Declares the client buffer-size choice and the by-ref credential callback type.
 */
using System.ServiceModel;
using QuataVik.Core.GE.eInvoicingGE;


namespace QuataVik.Core.GE
{
	public enum eWayBillsClientBufferSize
	{
		Small = 1,
		Medium = 2,
		Big = 3
	}

	public delegate void RSIdentityCallback(ref string User, ref string Password);
}
