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
    [XmlTypeAttribute(Namespace = "http://www.taxservice.am/tp3/invoice/definitions")]
    public class ObjectFilter : INotifyPropertyChanged
    {
        private int startPositionField;
        private bool startPositionFieldSpecified;
        private int countField;
        private bool countFieldSpecified;
        private int objectTypeField;
        private bool objectTypeFieldSpecified;
        private string tinField;
        /// <remarks/>
        [XmlElementAttribute(Order = 0)]
        public int StartPosition
        {
            get
            {
                return this.startPositionField;
            }
            set
            {
                this.startPositionField = value;
                RaisePropertyChanged(nameof(StartPosition));
            }
        }

        /// <remarks/>
        [XmlIgnoreAttribute()]
        public bool StartPositionSpecified
        {
            get
            {
                return this.startPositionFieldSpecified;
            }
            set
            {
                this.startPositionFieldSpecified = value;
                RaisePropertyChanged(nameof(StartPositionSpecified));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 1)]
        public int Count
        {
            get
            {
                return this.countField;
            }
            set
            {
                this.countField = value;
                RaisePropertyChanged(nameof(Count));
            }
        }

        /// <remarks/>
        [XmlIgnoreAttribute()]
        public bool CountSpecified
        {
            get
            {
                return this.countFieldSpecified;
            }
            set
            {
                this.countFieldSpecified = value;
                RaisePropertyChanged(nameof(CountSpecified));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 2)]
        public int ObjectType
        {
            get
            {
                return this.objectTypeField;
            }
            set
            {
                this.objectTypeField = value;
                RaisePropertyChanged(nameof(ObjectType));
            }
        }

        /// <remarks/>
        [XmlIgnoreAttribute()]
        public bool ObjectTypeSpecified
        {
            get
            {
                return this.objectTypeFieldSpecified;
            }
            set
            {
                this.objectTypeFieldSpecified = value;
                RaisePropertyChanged(nameof(ObjectTypeSpecified));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 3)]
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
