namespace PaymentSystems.ArcusClient
{
    public static class Constants
    {
        /// <summary>
        /// Answer codes of the card processing centre (ISO 8583 field 39); the numbered members are
        /// codes that share one meaning.
        /// </summary>
        public enum Arcus2ResponseCode
        {
            Accepted1 = 0,
            CallIssuer1 = 1,
            CallIssuer2 = 2,
            InvalidMerchantID = 3,
            PickUpCard = 4,
            TransactionIsNotHonored = 5,
            SystemError = 6,
            BadCard = 7,
            Accepted2 = 8,
            RequestInProgress = 9,
            Accepted3 = 10,
            Accepted4 = 11,
            InvalidTransaction = 12,
            AmountIsNotCorrect = 13,
            InvalidCard1 = 14,
            IssuerIsUnknown1 = 15,
            TryAgain = 19,
            UnknownTransaction = 25,
            WrongMessage = 30,
            IssuerIsUnknown2 = 31,
            CardExpired = 33,
            CardIsRestricted = 36,
            CallSecurity1 = 37,
            PinProcessingError1 = 38,
            ForcedPostNoAccount = 39,
            LostCard = 41,
            StolenCard = 43,
            InsufficientFunds = 51,
            InvalidAccount = 52,
            ExpiredCard = 54,
            IncorrectPin = 55,
            InvalidCard2 = 56,
            TransactionIsNotPermitted = 57,
            IsNotPermitted = 58,
            WithdrawalLimitExceeded = 61,
            AccountRestricted = 62,
            CannotProcessAmount = 64,
            LimitReached = 65,
            CallSecurity2 = 66,
            Timeout = 68,
            PinProcessingError2 = 75,
            LostOriginalTransaction = 76,
            InvalidPin = 81,
            PinProcessingError3 = 86,
            PinProcessingError4 = 88,
            IssuerIsInoperable1 = 91,
            DuplicateTransaction = 94,
            ReconcileError = 95,
            SystemMalfunction = 96,
            IssuerIsInoperable2 = 98
        }

        /// <summary>
        /// Failures of the terminal library itself, before any answer code.
        /// </summary>
        public enum Arcus2InternalException
        {
            InitializationException,
            SetException,
            GetException
        }

        /// <summary>
        /// The token address; the base address comes from the appSettings key InecoPayAddress, as in
        /// InecoPayClient.
        /// </summary>
        public struct InecoPayRequestUri
        {
            public static readonly string Authentication = (System.Configuration.ConfigurationManager.AppSettings["InecoPayAddress"] ?? "https://inecopay.am/intapi") + "/oauth/token";
        }
    }
}
