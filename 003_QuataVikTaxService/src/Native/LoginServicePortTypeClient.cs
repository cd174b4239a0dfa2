namespace QuataVik.TaxService.Native {
    
    
    // Client of http://ews.taxservice.am:80/taxsystem-fe-ws/taxpayer/loginService, written from TaxServiceClient's calls.
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    internal class LoginServicePortTypeClient : System.ServiceModel.ClientBase<LoginServicePortType>, LoginServicePortType {
        
        public LoginServicePortTypeClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        loginResponse1 LoginServicePortType.login(loginRequest1 request) {
            return base.Channel.login(request);
        }
        
        public LoginResponse login(LoginRequest LoginRequest) {
            loginRequest1 inValue = new loginRequest1();
            inValue.LoginRequest = LoginRequest;
            loginResponse1 retVal = ((LoginServicePortType)(this)).login(inValue);
            return retVal.LoginResponse;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        logoutResponse1 LoginServicePortType.logout(logoutRequest1 request) {
            return base.Channel.logout(request);
        }
        
        public GenericResponse logout(LogoutRequest LogoutRequest) {
            logoutRequest1 inValue = new logoutRequest1();
            inValue.LogoutRequest = LogoutRequest;
            logoutResponse1 retVal = ((LoginServicePortType)(this)).logout(inValue);
            return retVal.LogoutResponse;
        }
    }
}
