using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.Xml.Serialization;
using System.ComponentModel;

namespace QuataVik.TaxService.Native
{

    /// <remarks/>
    [GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [SerializableAttribute()]
    [DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    [XmlTypeAttribute(AnonymousType = true, Namespace = "http://www.taxservice.am/tp3/invoice/definitions")]
    public class LoginRequest : INotifyPropertyChanged
    {
        private string tinField;
        private string loginField;
        private string passwordField;
        /// <remarks/>
        [XmlAttributeAttribute()]
        public string Tin
        {
            get
            {
                return this.tinField;
            }
            set
            {
                this.tinField = value;
                RaisePropertyChanged(nameof(Tin));
            }
        }

        /// <remarks/>
        [XmlAttributeAttribute()]
        public string Login
        {
            get
            {
                return this.loginField;
            }
            set
            {
                this.loginField = value;
                RaisePropertyChanged(nameof(Login));
            }
        }

        /// <remarks/>
        [XmlAttributeAttribute()]
        public string Password
        {
            get
            {
                return this.passwordField;
            }
            set
            {
                this.passwordField = value;
                RaisePropertyChanged(nameof(Password));
            }
        }
        public new event PropertyChangedEventHandler PropertyChanged;
        protected void RaisePropertyChanged(string propertyName)
        {
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
