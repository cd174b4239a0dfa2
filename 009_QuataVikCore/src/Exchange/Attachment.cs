/*
 * A data-contract record for one attachment. The five members from Description to Content are
 * required and serialized in order 0 to 4. BaseDirectory has no DataMember, so the serializer
 * neither writes nor reads it.
 */
using System;
using System.Runtime.Serialization;

namespace QuataVik.Core.Exchange
{
    [DataContract(Namespace = "http://www.quatavik.am/Accountant/6.0")]
    public class Attachment
    {
        [DataMember(IsRequired = true, Order = 0)]
        [StringValidatorAttribute(50, false, TrimMode.All)]
        public string Description { get; set; }

        [DataMember(IsRequired = true, Order = 1)]
        public bool IsLink { get; set; }

        [DataMember(IsRequired = true, Order = 2)]
        [StringValidatorAttribute(256, true, TrimMode.All)]
        public string FileName { get; set; }

        [DataMember(IsRequired = true, Order = 3)]
        [StringValidatorAttribute(256, false, TrimMode.All)]
        public string Source { get; set; }

        [DataMember(IsRequired = true, Order = 4)]
        public Byte[] Content { get; set; }

        public string BaseDirectory { get; set; }
    }
}
