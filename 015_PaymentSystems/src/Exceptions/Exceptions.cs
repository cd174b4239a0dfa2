/*
 * Defines the exceptions the payment clients throw. Each provider type prefixes its message with
 * the provider name and passes the text to PaymentSystemException, which can also format HTTP
 * status failures. Arcus2Exception turns an internal-error kind or a response code into text from
 * the project's resources, and falls back to UnknownError for any value its switches do not name.
 * The provider types have no access modifier, so they are internal. Code outside this assembly can
 * therefore catch them only as PaymentSystemException or Exception.
 */
using System;
using System.Collections.Generic;

namespace PaymentSystems.Exceptions
{
	/// <summary>
	/// Arcus2 Exception
	/// </summary>
	class Arcus2Exception : PaymentSystemException
	{
		/// <summary>
		/// Prefixes the given text, so "timeout" becomes "Arcus2 Error: timeout".
		/// </summary>
		public Arcus2Exception(string message) : base($"Arcus2 Error: {message}")
		{
		}

		/// <summary>
		/// The internal-error kind picks a resource string through GetInternalExceptionMessage
		/// before the base constructor gets the prefixed text.
		/// </summary>
		public Arcus2Exception(ArcusClient.Constants.Arcus2InternalException exceptionType) : base($"Arcus2 Error: {GetInternalExceptionMessage(exceptionType)}")
		{
		}

		/// <summary>
		/// The message shows the code's underlying integer followed by its resource text. A value
		/// with no case, such as an arbitrary integer cast to the enum, still shows its number,
		/// paired with the UnknownError text.
		/// </summary>
		public Arcus2Exception(ArcusClient.Constants.Arcus2ResponseCode responseCode) : base($"Arcus2 Error code {(int)responseCode}: {GetErrorMessageByResponseCode(responseCode)}")
		{
		}

		/// <summary>
		/// Maps each of the three named internal-error kinds to its own resource string and maps
		/// everything else to UnknownError.
		/// </summary>
		private static string GetInternalExceptionMessage(ArcusClient.Constants.Arcus2InternalException exceptionType)
		{
			switch (exceptionType)
			{
				case ArcusClient.Constants.Arcus2InternalException.InitializationException:
					return Properties.Resources.InitializationException;
				case ArcusClient.Constants.Arcus2InternalException.SetException:
					return Properties.Resources.SetException;
				case ArcusClient.Constants.Arcus2InternalException.GetException:
					return Properties.Resources.GetException;
				default:
					return Properties.Resources.UnknownError;
			}
		}

		/// <summary>
		/// Several codes share one text, so the text alone cannot tell them apart, while the number
		/// printed by the constructor can.
		/// </summary>
		private static string GetErrorMessageByResponseCode(ArcusClient.Constants.Arcus2ResponseCode responseCode)
		{
			switch (responseCode)
			{
				// All four accepted codes give the same Accepted text.
				case ArcusClient.Constants.Arcus2ResponseCode.Accepted1:
				case ArcusClient.Constants.Arcus2ResponseCode.Accepted2:
				case ArcusClient.Constants.Arcus2ResponseCode.Accepted3:
				case ArcusClient.Constants.Arcus2ResponseCode.Accepted4:
					return Properties.Resources.Accepted;
				case ArcusClient.Constants.Arcus2ResponseCode.AccountRestricted:
					return Properties.Resources.AccountRestricted;
				case ArcusClient.Constants.Arcus2ResponseCode.AmountIsNotCorrect:
					return Properties.Resources.AmountIsNotCorrect;
				case ArcusClient.Constants.Arcus2ResponseCode.BadCard:
					return Properties.Resources.BadCard;
				case ArcusClient.Constants.Arcus2ResponseCode.CallIssuer1:
				case ArcusClient.Constants.Arcus2ResponseCode.CallIssuer2:
					return Properties.Resources.CallIssuer;
				case ArcusClient.Constants.Arcus2ResponseCode.CallSecurity1:
				case ArcusClient.Constants.Arcus2ResponseCode.CallSecurity2:
					return Properties.Resources.CallSecurity;
				case ArcusClient.Constants.Arcus2ResponseCode.CannotProcessAmount:
					return Properties.Resources.CannotProcessAmount;
				case ArcusClient.Constants.Arcus2ResponseCode.CardExpired:
					return Properties.Resources.CardExpired;
				case ArcusClient.Constants.Arcus2ResponseCode.CardIsRestricted:
					return Properties.Resources.CardIsRestricted;
				case ArcusClient.Constants.Arcus2ResponseCode.DuplicateTransaction:
					return Properties.Resources.DuplicateTransaction;
				case ArcusClient.Constants.Arcus2ResponseCode.ExpiredCard:
					return Properties.Resources.ExpiredCard;
				case ArcusClient.Constants.Arcus2ResponseCode.ForcedPostNoAccount:
					return Properties.Resources.ForcedPostNoAccount;
				case ArcusClient.Constants.Arcus2ResponseCode.IncorrectPin:
					return Properties.Resources.IncorrectPin;
				case ArcusClient.Constants.Arcus2ResponseCode.InsufficientFunds:
					return Properties.Resources.InsufficientFunds;
				case ArcusClient.Constants.Arcus2ResponseCode.InvalidAccount:
					return Properties.Resources.InvalidAccount;
				case ArcusClient.Constants.Arcus2ResponseCode.InvalidCard1:
				case ArcusClient.Constants.Arcus2ResponseCode.InvalidCard2:
					return Properties.Resources.InvalidCard;
				case ArcusClient.Constants.Arcus2ResponseCode.InvalidMerchantID:
					return Properties.Resources.InvalidMerchantID;
				case ArcusClient.Constants.Arcus2ResponseCode.InvalidPin:
					return Properties.Resources.InvalidPin;
				case ArcusClient.Constants.Arcus2ResponseCode.InvalidTransaction:
					return Properties.Resources.InvalidTransaction;
				case ArcusClient.Constants.Arcus2ResponseCode.IsNotPermitted:
					return Properties.Resources.IsNotPermitted;
				case ArcusClient.Constants.Arcus2ResponseCode.IssuerIsInoperable1:
				case ArcusClient.Constants.Arcus2ResponseCode.IssuerIsInoperable2:
					return Properties.Resources.IssuerIsInoperable;
				case ArcusClient.Constants.Arcus2ResponseCode.IssuerIsUnknown1:
				case ArcusClient.Constants.Arcus2ResponseCode.IssuerIsUnknown2:
					return Properties.Resources.IssuerIsUnknown;
				case ArcusClient.Constants.Arcus2ResponseCode.LimitReached:
					return Properties.Resources.LimitReached;
				case ArcusClient.Constants.Arcus2ResponseCode.LostCard:
					return Properties.Resources.LostCard;
				case ArcusClient.Constants.Arcus2ResponseCode.LostOriginalTransaction:
					return Properties.Resources.LostOriginalTransaction;
				case ArcusClient.Constants.Arcus2ResponseCode.PickUpCard:
					return Properties.Resources.PickUpCard;
				// Case order inside a group does not matter; all four PIN processing codes give
				// the same text.
				case ArcusClient.Constants.Arcus2ResponseCode.PinProcessingError2:
				case ArcusClient.Constants.Arcus2ResponseCode.PinProcessingError3:
				case ArcusClient.Constants.Arcus2ResponseCode.PinProcessingError4:
				case ArcusClient.Constants.Arcus2ResponseCode.PinProcessingError1:
					return Properties.Resources.PinProcessingError;
				case ArcusClient.Constants.Arcus2ResponseCode.ReconcileError:
					return Properties.Resources.ReconcileError;
				case ArcusClient.Constants.Arcus2ResponseCode.RequestInProgress:
					return Properties.Resources.RequestInProgress;
				case ArcusClient.Constants.Arcus2ResponseCode.StolenCard:
					return Properties.Resources.StolenCard;
				case ArcusClient.Constants.Arcus2ResponseCode.SystemError:
					return Properties.Resources.SystemError;
				case ArcusClient.Constants.Arcus2ResponseCode.SystemMalfunction:
					return Properties.Resources.SystemMalfunction;
				case ArcusClient.Constants.Arcus2ResponseCode.Timeout:
					return Properties.Resources.Timeout;
				case ArcusClient.Constants.Arcus2ResponseCode.TransactionIsNotHonored:
					return Properties.Resources.TransactionIsNotHonored;
				case ArcusClient.Constants.Arcus2ResponseCode.TransactionIsNotPermitted:
					return Properties.Resources.TransactionIsNotPermitted;
				case ArcusClient.Constants.Arcus2ResponseCode.TryAgain:
					return Properties.Resources.TryAgain;
				case ArcusClient.Constants.Arcus2ResponseCode.UnknownTransaction:
					return Properties.Resources.UnknownTransaction;
				case ArcusClient.Constants.Arcus2ResponseCode.WithdrawalLimitExceeded:
					return Properties.Resources.WithdrawalLimitExceeded;
				case ArcusClient.Constants.Arcus2ResponseCode.WrongMessage:
					return Properties.Resources.WrongMessage;
				// Any code not listed above, including numbers outside the enum, falls back to
				// UnknownError.
				default:
					return Properties.Resources.UnknownError;
			}
		}
	}

    /// <summary>
	/// EasyPay Exception
	/// </summary>
	class EasyPayException : PaymentSystemException
    {
		public EasyPayException(string message) : base($"EasyPay Error: {message}")
        {
        }
    }

	/// <summary>
	/// Idram Exception
	/// </summary>
	class IdramException : PaymentSystemException
	{
		/// <summary>
		/// IdramClient throws this with the service's message when a reply reports failure, which
		/// gives "Idram Error: " followed by that message.
		/// </summary>
		public IdramException(string message) : base($"Idram Error: {message}")
		{
		}
	}

	/// <summary>
	/// InecoPay Exception
	/// </summary>
	class InecoPayException : PaymentSystemException
    {
		/// <summary>
		/// Joins the errors with a comma and a space, so ["A", "B"] gives "InecoPay Error: A, B".
		/// An empty list leaves only the prefix, and a null list throws before the base constructor
		/// runs.
		/// </summary>
		public InecoPayException(List<string> errorList) : base($"InecoPay Error: {String.Join(", ", errorList.ToArray())}")
		{ 
		}
		/// <summary>
		/// Wraps a single error text with the same prefix as the list form.
		/// </summary>
		public InecoPayException(string errorMassage) : base($"InecoPay Error: {errorMassage}")
        {
        }

		public InecoPayException() : base("InecoPay Error: Unauthorized")
		{
		}
    }

	/// <summary>
	/// PayX Exception
	/// </summary>
	class PayXException : PaymentSystemException
	{
		/// <summary>
		/// Carries the service's own message from a reply whose success flag is not 1.
		/// </summary>
		public PayXException(string message) : base($"PayX Error: {message}")
		{
		}
	}

	/// <summary>
	/// Telcell Exception
	/// </summary>
	class TelcellException : PaymentSystemException
	{
		/// <summary>
		/// Carries the whole reply, which starts with the service's error code.
		/// </summary>
		public TelcellException(string message) : base($"Telcell Error: {message}")
		{
		}
	}

	/// <summary>
	/// Payment System Exception
	/// </summary>
	public class PaymentSystemException : Exception
    {
		/// <summary>
		/// Takes the finished text as it is; the provider types pass their prefixed messages
		/// through here.
		/// </summary>
		public PaymentSystemException(string message) : base(message)
		{
		}

        /// <summary>
        /// Formats an HTTP failure, so 404 with "Not Found" gives "HTTP Error 404 : Not Found".
        /// IdramClient passes in the status code and reason phrase of a failed response.
        /// </summary>
        public PaymentSystemException(int code, string message) : base($"HTTP Error {code} : {message}")
		{
		}
	}
}
