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
    public class ObjectType : INotifyPropertyChanged
    {
        private long oinField;
        private int objTypeField;
        private string objTypeNameField;
        private string objNameField;
        private long typeObjIdField;
        private string typeObjNameField;
        private string marzIdField;
        private string marzNameField;
        private string regionIdField;
        private string regionNameField;
        private string cityField;
        private string streetField;
        private string houseNoField;
        private string aptNoField;
        private string telField;
        private string vehicleTypeField;
        private string vehicleNumberField;
        /// <remarks/>
        [XmlElementAttribute(Order = 0)]
        public long Oin
        {
            get
            {
                return this.oinField;
            }
            set
            {
                this.oinField = value;
                RaisePropertyChanged(nameof(Oin));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 1)]
        public int ObjType
        {
            get
            {
                return this.objTypeField;
            }
            set
            {
                this.objTypeField = value;
                RaisePropertyChanged(nameof(ObjType));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 2)]
        public string ObjTypeName
        {
            get
            {
                return this.objTypeNameField;
            }
            set
            {
                this.objTypeNameField = value;
                RaisePropertyChanged(nameof(ObjTypeName));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 3)]
        public string ObjName
        {
            get
            {
                return this.objNameField;
            }
            set
            {
                this.objNameField = value;
                RaisePropertyChanged(nameof(ObjName));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 4)]
        public long TypeObjId
        {
            get
            {
                return this.typeObjIdField;
            }
            set
            {
                this.typeObjIdField = value;
                RaisePropertyChanged(nameof(TypeObjId));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 5)]
        public string TypeObjName
        {
            get
            {
                return this.typeObjNameField;
            }
            set
            {
                this.typeObjNameField = value;
                RaisePropertyChanged(nameof(TypeObjName));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 6)]
        public string MarzId
        {
            get
            {
                return this.marzIdField;
            }
            set
            {
                this.marzIdField = value;
                RaisePropertyChanged(nameof(MarzId));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 7)]
        public string MarzName
        {
            get
            {
                return this.marzNameField;
            }
            set
            {
                this.marzNameField = value;
                RaisePropertyChanged(nameof(MarzName));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 8)]
        public string RegionId
        {
            get
            {
                return this.regionIdField;
            }
            set
            {
                this.regionIdField = value;
                RaisePropertyChanged(nameof(RegionId));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 9)]
        public string RegionName
        {
            get
            {
                return this.regionNameField;
            }
            set
            {
                this.regionNameField = value;
                RaisePropertyChanged(nameof(RegionName));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 10)]
        public string City
        {
            get
            {
                return this.cityField;
            }
            set
            {
                this.cityField = value;
                RaisePropertyChanged(nameof(City));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 11)]
        public string Street
        {
            get
            {
                return this.streetField;
            }
            set
            {
                this.streetField = value;
                RaisePropertyChanged(nameof(Street));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 12)]
        public string HouseNo
        {
            get
            {
                return this.houseNoField;
            }
            set
            {
                this.houseNoField = value;
                RaisePropertyChanged(nameof(HouseNo));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 13)]
        public string AptNo
        {
            get
            {
                return this.aptNoField;
            }
            set
            {
                this.aptNoField = value;
                RaisePropertyChanged(nameof(AptNo));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 14)]
        public string Tel
        {
            get
            {
                return this.telField;
            }
            set
            {
                this.telField = value;
                RaisePropertyChanged(nameof(Tel));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 15)]
        public string VehicleType
        {
            get
            {
                return this.vehicleTypeField;
            }
            set
            {
                this.vehicleTypeField = value;
                RaisePropertyChanged(nameof(VehicleType));
            }
        }

        /// <remarks/>
        [XmlElementAttribute(Order = 16)]
        public string VehicleNumber
        {
            get
            {
                return this.vehicleNumberField;
            }
            set
            {
                this.vehicleNumberField = value;
                RaisePropertyChanged(nameof(VehicleNumber));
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
