namespace QuataVik.TaxService.Native
{
    using System.CodeDom.Compiler;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.ServiceModel;


    [GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [DebuggerStepThroughAttribute()]
    internal class BookDeclSubmissionServicePortTypeClient : ClientBase<BookDeclSubmissionServicePortType>, BookDeclSubmissionServicePortType
    {
        
        public BookDeclSubmissionServicePortTypeClient()
        {
        }
        
        public BookDeclSubmissionServicePortTypeClient(string endpointConfigurationName) : 
                base(endpointConfigurationName)
        {
        }
        
        public BookDeclSubmissionServicePortTypeClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress)
        {
        }
        
        public BookDeclSubmissionServicePortTypeClient(string endpointConfigurationName, EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress)
        {
        }
        
        public BookDeclSubmissionServicePortTypeClient(System.ServiceModel.Channels.Binding binding, EndpointAddress remoteAddress) : 
                base(binding, remoteAddress)
        {
        }
        
        [EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
        registerSignedBookDeclResponse1 BookDeclSubmissionServicePortType.registerSignedBookDecl(registerSignedBookDeclRequest1 request)
        {
            return base.Channel.registerSignedBookDecl(request);
        }
        
        public RegisterSignedBookDeclResponse registerSignedBookDecl(RegisterSignedBookDeclRequest RegisterSignedBookDeclRequest)
        {
            registerSignedBookDeclRequest1 inValue = new registerSignedBookDeclRequest1();
            inValue.RegisterSignedBookDeclRequest = RegisterSignedBookDeclRequest;
            registerSignedBookDeclResponse1 retVal = ((BookDeclSubmissionServicePortType)(this)).registerSignedBookDecl(inValue);
            return retVal.RegisterSignedBookDeclResponse;
        }
        
        [EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
        registerInvalidationDeclResponse1 BookDeclSubmissionServicePortType.registerInvalidationDecl(registerInvalidationDeclRequest1 request)
        {
            return base.Channel.registerInvalidationDecl(request);
        }
        
        public RegisterInvalidationDeclResponse registerInvalidationDecl(RegisterInvalidationDeclRequest RegisterInvalidationDeclRequest)
        {
            registerInvalidationDeclRequest1 inValue = new registerInvalidationDeclRequest1();
            inValue.RegisterInvalidationDeclRequest = RegisterInvalidationDeclRequest;
            registerInvalidationDeclResponse1 retVal = ((BookDeclSubmissionServicePortType)(this)).registerInvalidationDecl(inValue);
            return retVal.RegisterInvalidationDeclResponse;
        }
        
        [EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
        registerOverdueDeclResponse1 BookDeclSubmissionServicePortType.registerOverdueDecl(registerOverdueDeclRequest1 request)
        {
            return base.Channel.registerOverdueDecl(request);
        }
        
        public RegisterOverdueDeclResponse registerOverdueDecl(RegisterOverdueDeclRequest RegisterOverdueDeclRequest)
        {
            registerOverdueDeclRequest1 inValue = new registerOverdueDeclRequest1();
            inValue.RegisterOverdueDeclRequest = RegisterOverdueDeclRequest;
            registerOverdueDeclResponse1 retVal = ((BookDeclSubmissionServicePortType)(this)).registerOverdueDecl(inValue);
            return retVal.RegisterOverdueDeclResponse;
        }
    }
}
