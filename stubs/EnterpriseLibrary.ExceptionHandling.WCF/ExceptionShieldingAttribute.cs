// Stand-in for Microsoft.Practices.EnterpriseLibrary.ExceptionHandling.WCF.ExceptionShieldingAttribute:
// a service behaviour that answers every exception an operation throws with a SOAP fault holding
// only the exception's message (no type, no stack trace); a FaultException keeps its own reason.
using System;
using System.Collections.ObjectModel;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Description;
using System.ServiceModel.Dispatcher;

namespace Microsoft.Practices.EnterpriseLibrary.ExceptionHandling.WCF
{
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Interface, AllowMultiple = false)]
    public class ExceptionShieldingAttribute : Attribute, IServiceBehavior, IErrorHandler
    {
        public void Validate(ServiceDescription serviceDescription, ServiceHostBase serviceHostBase)
        {
        }

        public void AddBindingParameters(ServiceDescription serviceDescription, ServiceHostBase serviceHostBase,
            Collection<ServiceEndpoint> endpoints, BindingParameterCollection bindingParameters)
        {
        }

        public void ApplyDispatchBehavior(ServiceDescription serviceDescription, ServiceHostBase serviceHostBase)
        {
            foreach (ChannelDispatcherBase dispatcherBase in serviceHostBase.ChannelDispatchers)
            {
                ChannelDispatcher dispatcher = dispatcherBase as ChannelDispatcher;
                if (dispatcher != null && !dispatcher.ErrorHandlers.Contains(this))
                    dispatcher.ErrorHandlers.Add(this);
            }
        }

        public bool HandleError(Exception error)
        {
            return true;
        }

        public void ProvideFault(Exception error, MessageVersion version, ref Message fault)
        {
            FaultException faultException = error as FaultException;
            // Here a plain exception's message becomes the fault reason. Enterprise Library
            // instead runs the exception through the configured exception policy and, if no fault
            // contract results, sends a generic message with a handling instance id.
            FaultReason reason = faultException != null ? faultException.Reason : new FaultReason(error.Message);
            FaultCode code = faultException != null && !string.IsNullOrEmpty(faultException.Code.Name)
                ? faultException.Code
                : FaultCode.CreateReceiverFaultCode("InternalServiceFault", "");
            MessageFault messageFault = MessageFault.CreateFault(code, reason);
            fault = Message.CreateMessage(version, messageFault, faultException != null ? faultException.Action : null);
        }
    }
}
