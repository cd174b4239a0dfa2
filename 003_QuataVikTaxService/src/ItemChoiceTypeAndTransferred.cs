using System;

namespace QuataVik.TaxService
{
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.6.1055.0")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.taxservice.am/tp3/invoice/definitions", IncludeInSchema=false)]
    [System.Runtime.InteropServices.ComVisible(true)]
    [System.Runtime.InteropServices.Guid("49A96A7F-2798-42A1-9DE8-9E66C5493BCA")]
    public enum ItemChoiceType {
        
        Passport,
        
        TIN,
    }

    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void Transferred(int Count, ref bool cancel);
}
