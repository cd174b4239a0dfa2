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
    public class EbookFilter : INotifyPropertyChanged
    {
        private int startPositionField;
        private bool startPositionFieldSpecified;
        private int countField;
        private bool countFieldSpecified;
        private string tinField;
        private System.DateTime requestDateStartField;
        private bool requestDateStartFieldSpecified;
        private System.DateTime requestDateEndField;
        private bool requestDateEndFieldSpecified;
        private int objectTypeField;
        private bool objectTypeFieldSpecified;
        private int statusField;
        private bool statusFieldSpecified;
        private SortCondition sortConditionField;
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
        [XmlElementAttribute(DataType = "date", Order = 3)]
        public System.DateTime RequestDateStart
        {
            get
            {
                return this.requestDateStartField;
            }
            set
            {
                this.requestDateStartField = value;
                RaisePropertyChanged(nameof(RequestDateStart));
            }
        }

        /// <remarks/>
        [XmlIgnoreAttribute()]
        public bool RequestDateStartSpecified
        {
            get
            {
                return this.requestDateStartFieldSpecified;
            }
            set
            {
                this.requestDateStartFieldSpecified = value;
                RaisePropertyChanged(nameof(RequestDateStartSpecified));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(DataType = "date", Order = 4)]
        public System.DateTime RequestDateEnd
        {
            get
            {
                return this.requestDateEndField;
            }
            set
            {
                this.requestDateEndField = value;
                RaisePropertyChanged(nameof(RequestDateEnd));
            }
        }

        /// <remarks/>
        [XmlIgnoreAttribute()]
        public bool RequestDateEndSpecified
        {
            get
            {
                return this.requestDateEndFieldSpecified;
            }
            set
            {
                this.requestDateEndFieldSpecified = value;
                RaisePropertyChanged(nameof(RequestDateEndSpecified));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 5)]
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
        [XmlElementAttribute(Order = 6)]
        public int Status
        {
            get
            {
                return this.statusField;
            }
            set
            {
                this.statusField = value;
                RaisePropertyChanged(nameof(Status));
            }
        }

        /// <remarks/>
        [XmlIgnoreAttribute()]
        public bool StatusSpecified
        {
            get
            {
                return this.statusFieldSpecified;
            }
            set
            {
                this.statusFieldSpecified = value;
                RaisePropertyChanged(nameof(StatusSpecified));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 7)]
        public SortCondition SortCondition
        {
            get
            {
                return this.sortConditionField;
            }
            set
            {
                this.sortConditionField = value;
                RaisePropertyChanged(nameof(SortCondition));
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

    /// <remarks/>
    [GeneratedCodeAttribute("System.Xml", "4.7.3190.0")]
    [SerializableAttribute()]
    [DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    [XmlTypeAttribute(Namespace = "http://www.taxservice.am/tp3/invoice/definitions")]
    public class SortCondition : INotifyPropertyChanged
    {
        private bool sortAscField;
        private string sortByField;
        /// <remarks/>
        [XmlElementAttribute(Order = 0)]
        public bool SortAsc
        {
            get
            {
                return this.sortAscField;
            }
            set
            {
                this.sortAscField = value;
                RaisePropertyChanged(nameof(SortAsc));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 1)]
        public string SortBy
        {
            get
            {
                return this.sortByField;
            }
            set
            {
                this.sortByField = value;
                RaisePropertyChanged(nameof(SortBy));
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
