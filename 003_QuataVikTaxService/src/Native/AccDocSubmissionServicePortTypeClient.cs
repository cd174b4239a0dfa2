namespace QuataVik.TaxService.Native
{
    using System.CodeDom.Compiler;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.ServiceModel;


    [GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [DebuggerStepThroughAttribute()]
    internal class AccDocSubmissionServicePortTypeClient : ClientBase<AccDocSubmissionServicePortType>, AccDocSubmissionServicePortType
    {
        
        public AccDocSubmissionServicePortTypeClient()
        {
        }
        
        public AccDocSubmissionServicePortTypeClient(string endpointConfigurationName) : 
                base(endpointConfigurationName)
        {
        }
        
        public AccDocSubmissionServicePortTypeClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress)
        {
        }
        
        public AccDocSubmissionServicePortTypeClient(string endpointConfigurationName, EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress)
        {
        }
        
        public AccDocSubmissionServicePortTypeClient(System.ServiceModel.Channels.Binding binding, EndpointAddress remoteAddress) : 
                base(binding, remoteAddress)
        {
        }
        
        [EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
        registerSignedAccDocResponse1 AccDocSubmissionServicePortType.registerSignedAccDoc(registerSignedAccDocRequest1 request)
        {
            return base.Channel.registerSignedAccDoc(request);
        }
        
        public RegisterSignedAccDocResponse registerSignedAccDoc(RegisterSignedAccDocRequest RegisterSignedAccDocRequest)
        {
            registerSignedAccDocRequest1 inValue = new registerSignedAccDocRequest1();
            inValue.RegisterSignedAccDocRequest = RegisterSignedAccDocRequest;
            registerSignedAccDocResponse1 retVal = ((AccDocSubmissionServicePortType)(this)).registerSignedAccDoc(inValue);
            return retVal.RegisterSignedAccDocResponse;
        }
        
        [EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
        resignAccDocBySupplierResponse1 AccDocSubmissionServicePortType.resignAccDocBySupplier(resignAccDocBySupplierRequest1 request)
        {
            return base.Channel.resignAccDocBySupplier(request);
        }
        
        public ResignAccDocBySupplierResponse resignAccDocBySupplier(ResignAccDocBySupplierRequest ResignAccDocBySupplierRequest)
        {
            resignAccDocBySupplierRequest1 inValue = new resignAccDocBySupplierRequest1();
            inValue.ResignAccDocBySupplierRequest = ResignAccDocBySupplierRequest;
            resignAccDocBySupplierResponse1 retVal = ((AccDocSubmissionServicePortType)(this)).resignAccDocBySupplier(inValue);
            return retVal.ResignAccDocBySupplierResponse;
        }
        
        [EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
        checkInvalidateAccDocResponse1 AccDocSubmissionServicePortType.checkInvalidateAccDoc(checkInvalidateAccDocRequest1 request)
        {
            return base.Channel.checkInvalidateAccDoc(request);
        }
        
        public CheckInvalidateAccDocResponse checkInvalidateAccDoc(CheckInvalidateAccDocRequest CheckInvalidateAccDocRequest)
        {
            checkInvalidateAccDocRequest1 inValue = new checkInvalidateAccDocRequest1();
            inValue.CheckInvalidateAccDocRequest = CheckInvalidateAccDocRequest;
            checkInvalidateAccDocResponse1 retVal = ((AccDocSubmissionServicePortType)(this)).checkInvalidateAccDoc(inValue);
            return retVal.CheckInvalidateAccDocResponse;
        }
        
        [EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
        checkAccDocDeletePermitionResponse1 AccDocSubmissionServicePortType.checkAccDocDeletePermition(checkAccDocDeletePermitionRequest1 request)
        {
            return base.Channel.checkAccDocDeletePermition(request);
        }
        
        public CheckAccDocDeletePermitionResponse checkAccDocDeletePermition(CheckAccDocDeletePermitionRequest CheckAccDocDeletePermitionRequest)
        {
            checkAccDocDeletePermitionRequest1 inValue = new checkAccDocDeletePermitionRequest1();
            inValue.CheckAccDocDeletePermitionRequest = CheckAccDocDeletePermitionRequest;
            checkAccDocDeletePermitionResponse1 retVal = ((AccDocSubmissionServicePortType)(this)).checkAccDocDeletePermition(inValue);
            return retVal.CheckAccDocDeletePermitionResponse;
        }
        
        [EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
        invalidateAccDocResponse1 AccDocSubmissionServicePortType.invalidateAccDoc(invalidateAccDocRequest1 request)
        {
            return base.Channel.invalidateAccDoc(request);
        }
        
        public InvalidateAccDocResponse invalidateAccDoc(InvalidateAccDocRequest InvalidateAccDocRequest)
        {
            invalidateAccDocRequest1 inValue = new invalidateAccDocRequest1();
            inValue.InvalidateAccDocRequest = InvalidateAccDocRequest;
            invalidateAccDocResponse1 retVal = ((AccDocSubmissionServicePortType)(this)).invalidateAccDoc(inValue);
            return retVal.InvalidateAccDocResponse;
        }
        
        [EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
        confirmAccDocInvalidationRequestResponse1 AccDocSubmissionServicePortType.confirmAccDocInvalidationRequest(confirmAccDocInvalidationRequestRequest1 request)
        {
            return base.Channel.confirmAccDocInvalidationRequest(request);
        }
        
        public ConfirmAccDocInvalidationRequestResponse confirmAccDocInvalidationRequest(ConfirmAccDocInvalidationRequestRequest ConfirmAccDocInvalidationRequestRequest)
        {
            confirmAccDocInvalidationRequestRequest1 inValue = new confirmAccDocInvalidationRequestRequest1();
            inValue.ConfirmAccDocInvalidationRequestRequest = ConfirmAccDocInvalidationRequestRequest;
            confirmAccDocInvalidationRequestResponse1 retVal = ((AccDocSubmissionServicePortType)(this)).confirmAccDocInvalidationRequest(inValue);
            return retVal.ConfirmAccDocInvalidationRequestResponse;
        }
        
        [EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
        rejectAccDocInvalidationRequestResponse1 AccDocSubmissionServicePortType.rejectAccDocInvalidationRequest(rejectAccDocInvalidationRequestRequest1 request)
        {
            return base.Channel.rejectAccDocInvalidationRequest(request);
        }
        
        public RejectAccDocInvalidationRequestResponse rejectAccDocInvalidationRequest(RejectAccDocInvalidationRequestRequest RejectAccDocInvalidationRequestRequest)
        {
            rejectAccDocInvalidationRequestRequest1 inValue = new rejectAccDocInvalidationRequestRequest1();
            inValue.RejectAccDocInvalidationRequestRequest = RejectAccDocInvalidationRequestRequest;
            rejectAccDocInvalidationRequestResponse1 retVal = ((AccDocSubmissionServicePortType)(this)).rejectAccDocInvalidationRequest(inValue);
            return retVal.RejectAccDocInvalidationRequestResponse;
        }
        
        [EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
        deleteAccDocRequestResponse1 AccDocSubmissionServicePortType.deleteAccDocRequest(deleteAccDocRequestRequest1 request)
        {
            return base.Channel.deleteAccDocRequest(request);
        }
        
        public DeleteAccDocRequestResponse deleteAccDocRequest(DeleteAccDocRequestRequest DeleteAccDocRequestRequest)
        {
            deleteAccDocRequestRequest1 inValue = new deleteAccDocRequestRequest1();
            inValue.DeleteAccDocRequestRequest = DeleteAccDocRequestRequest;
            deleteAccDocRequestResponse1 retVal = ((AccDocSubmissionServicePortType)(this)).deleteAccDocRequest(inValue);
            return retVal.DeleteAccDocRequestResponse;
        }
        
        [EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
        checkOverdueInvalidateAccDocResponse1 AccDocSubmissionServicePortType.checkOverdueInvalidateAccDoc(checkOverdueInvalidateAccDocRequest1 request)
        {
            return base.Channel.checkOverdueInvalidateAccDoc(request);
        }
        
        public CheckOverdueInvalidateAccDocResponse checkOverdueInvalidateAccDoc(CheckOverdueInvalidateAccDocRequest CheckOverdueInvalidateAccDocRequest)
        {
            checkOverdueInvalidateAccDocRequest1 inValue = new checkOverdueInvalidateAccDocRequest1();
            inValue.CheckOverdueInvalidateAccDocRequest = CheckOverdueInvalidateAccDocRequest;
            checkOverdueInvalidateAccDocResponse1 retVal = ((AccDocSubmissionServicePortType)(this)).checkOverdueInvalidateAccDoc(inValue);
            return retVal.CheckOverdueInvalidateAccDocResponse;
        }
        
        [EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
        overdueInvalidateAccDocResponse1 AccDocSubmissionServicePortType.overdueInvalidateAccDoc(overdueInvalidateAccDocRequest1 request)
        {
            return base.Channel.overdueInvalidateAccDoc(request);
        }
        
        public OverdueInvalidateAccDocResponse overdueInvalidateAccDoc(OverdueInvalidateAccDocRequest OverdueInvalidateAccDocRequest)
        {
            overdueInvalidateAccDocRequest1 inValue = new overdueInvalidateAccDocRequest1();
            inValue.OverdueInvalidateAccDocRequest = OverdueInvalidateAccDocRequest;
            overdueInvalidateAccDocResponse1 retVal = ((AccDocSubmissionServicePortType)(this)).overdueInvalidateAccDoc(inValue);
            return retVal.OverdueInvalidateAccDocResponse;
        }
        
        [EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
        checkRevokeAccDocSignatureResponse AccDocSubmissionServicePortType.checkRevokeAccDocSignature(checkRevokeAccDocSignatureRequest1 request)
        {
            return base.Channel.checkRevokeAccDocSignature(request);
        }
        
        public CheckAccDocRevokeSingatureResponse checkRevokeAccDocSignature(CheckRevokeAccDocSignatureRequest CheckRevokeAccDocSignatureRequest)
        {
            checkRevokeAccDocSignatureRequest1 inValue = new checkRevokeAccDocSignatureRequest1();
            inValue.CheckRevokeAccDocSignatureRequest = CheckRevokeAccDocSignatureRequest;
            checkRevokeAccDocSignatureResponse retVal = ((AccDocSubmissionServicePortType)(this)).checkRevokeAccDocSignature(inValue);
            return retVal.CheckAccDocRevokeSingatureResponse;
        }
        
        [EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
        revokeAccDocSignatureResponse AccDocSubmissionServicePortType.revokeAccDocSignature(revokeAccDocSignatureRequest1 request)
        {
            return base.Channel.revokeAccDocSignature(request);
        }
        
        public RevokeAccDocSingatureResponse revokeAccDocSignature(RevokeAccDocSignatureRequest RevokeAccDocSignatureRequest)
        {
            revokeAccDocSignatureRequest1 inValue = new revokeAccDocSignatureRequest1();
            inValue.RevokeAccDocSignatureRequest = RevokeAccDocSignatureRequest;
            revokeAccDocSignatureResponse retVal = ((AccDocSubmissionServicePortType)(this)).revokeAccDocSignature(inValue);
            return retVal.RevokeAccDocSingatureResponse;
        }
    }
}
