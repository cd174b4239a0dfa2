namespace PaymentSystems.Properties
{
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class Resources
    {
        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal Resources()
        {
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if ((resourceMan == null))
                {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("PaymentSystems.Properties.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture
        {
            get
            {
                return resourceCulture;
            }
            set
            {
                resourceCulture = value;
            }
        }

        internal static string Accepted
        {
            get
            {
                return ResourceManager.GetString("Accepted", resourceCulture);
            }
        }

        internal static string AccountRestricted
        {
            get
            {
                return ResourceManager.GetString("AccountRestricted", resourceCulture);
            }
        }

        internal static string AmountIsNotCorrect
        {
            get
            {
                return ResourceManager.GetString("AmountIsNotCorrect", resourceCulture);
            }
        }

        internal static string BadCard
        {
            get
            {
                return ResourceManager.GetString("BadCard", resourceCulture);
            }
        }

        internal static string CallIssuer
        {
            get
            {
                return ResourceManager.GetString("CallIssuer", resourceCulture);
            }
        }

        internal static string CallSecurity
        {
            get
            {
                return ResourceManager.GetString("CallSecurity", resourceCulture);
            }
        }

        internal static string CannotProcessAmount
        {
            get
            {
                return ResourceManager.GetString("CannotProcessAmount", resourceCulture);
            }
        }

        internal static string CardExpired
        {
            get
            {
                return ResourceManager.GetString("CardExpired", resourceCulture);
            }
        }

        internal static string CardIsRestricted
        {
            get
            {
                return ResourceManager.GetString("CardIsRestricted", resourceCulture);
            }
        }

        internal static string DuplicateTransaction
        {
            get
            {
                return ResourceManager.GetString("DuplicateTransaction", resourceCulture);
            }
        }

        internal static string ExpiredCard
        {
            get
            {
                return ResourceManager.GetString("ExpiredCard", resourceCulture);
            }
        }

        internal static string ForcedPostNoAccount
        {
            get
            {
                return ResourceManager.GetString("ForcedPostNoAccount", resourceCulture);
            }
        }

        internal static string GetException
        {
            get
            {
                return ResourceManager.GetString("GetException", resourceCulture);
            }
        }

        internal static string IncorrectPin
        {
            get
            {
                return ResourceManager.GetString("IncorrectPin", resourceCulture);
            }
        }

        internal static string InitializationException
        {
            get
            {
                return ResourceManager.GetString("InitializationException", resourceCulture);
            }
        }

        internal static string InsufficientFunds
        {
            get
            {
                return ResourceManager.GetString("InsufficientFunds", resourceCulture);
            }
        }

        internal static string InvalidAccount
        {
            get
            {
                return ResourceManager.GetString("InvalidAccount", resourceCulture);
            }
        }

        internal static string InvalidCard
        {
            get
            {
                return ResourceManager.GetString("InvalidCard", resourceCulture);
            }
        }

        internal static string InvalidMerchantID
        {
            get
            {
                return ResourceManager.GetString("InvalidMerchantID", resourceCulture);
            }
        }

        internal static string InvalidPin
        {
            get
            {
                return ResourceManager.GetString("InvalidPin", resourceCulture);
            }
        }

        internal static string InvalidTransaction
        {
            get
            {
                return ResourceManager.GetString("InvalidTransaction", resourceCulture);
            }
        }

        internal static string IsNotPermitted
        {
            get
            {
                return ResourceManager.GetString("IsNotPermitted", resourceCulture);
            }
        }

        internal static string IssuerIsInoperable
        {
            get
            {
                return ResourceManager.GetString("IssuerIsInoperable", resourceCulture);
            }
        }

        internal static string IssuerIsUnknown
        {
            get
            {
                return ResourceManager.GetString("IssuerIsUnknown", resourceCulture);
            }
        }

        internal static string LimitReached
        {
            get
            {
                return ResourceManager.GetString("LimitReached", resourceCulture);
            }
        }

        internal static string LostCard
        {
            get
            {
                return ResourceManager.GetString("LostCard", resourceCulture);
            }
        }

        internal static string LostOriginalTransaction
        {
            get
            {
                return ResourceManager.GetString("LostOriginalTransaction", resourceCulture);
            }
        }

        internal static string PickUpCard
        {
            get
            {
                return ResourceManager.GetString("PickUpCard", resourceCulture);
            }
        }

        internal static string PinProcessingError
        {
            get
            {
                return ResourceManager.GetString("PinProcessingError", resourceCulture);
            }
        }

        internal static string ReconcileError
        {
            get
            {
                return ResourceManager.GetString("ReconcileError", resourceCulture);
            }
        }

        internal static string RequestInProgress
        {
            get
            {
                return ResourceManager.GetString("RequestInProgress", resourceCulture);
            }
        }

        internal static string SetException
        {
            get
            {
                return ResourceManager.GetString("SetException", resourceCulture);
            }
        }

        internal static string StolenCard
        {
            get
            {
                return ResourceManager.GetString("StolenCard", resourceCulture);
            }
        }

        internal static string SystemError
        {
            get
            {
                return ResourceManager.GetString("SystemError", resourceCulture);
            }
        }

        internal static string SystemMalfunction
        {
            get
            {
                return ResourceManager.GetString("SystemMalfunction", resourceCulture);
            }
        }

        internal static string Timeout
        {
            get
            {
                return ResourceManager.GetString("Timeout", resourceCulture);
            }
        }

        internal static string TransactionIsNotHonored
        {
            get
            {
                return ResourceManager.GetString("TransactionIsNotHonored", resourceCulture);
            }
        }

        internal static string TransactionIsNotPermitted
        {
            get
            {
                return ResourceManager.GetString("TransactionIsNotPermitted", resourceCulture);
            }
        }

        internal static string TryAgain
        {
            get
            {
                return ResourceManager.GetString("TryAgain", resourceCulture);
            }
        }

        internal static string UnknownError
        {
            get
            {
                return ResourceManager.GetString("UnknownError", resourceCulture);
            }
        }

        internal static string UnknownTransaction
        {
            get
            {
                return ResourceManager.GetString("UnknownTransaction", resourceCulture);
            }
        }

        internal static string WithdrawalLimitExceeded
        {
            get
            {
                return ResourceManager.GetString("WithdrawalLimitExceeded", resourceCulture);
            }
        }

        internal static string WrongMessage
        {
            get
            {
                return ResourceManager.GetString("WrongMessage", resourceCulture);
            }
        }
    }
}
