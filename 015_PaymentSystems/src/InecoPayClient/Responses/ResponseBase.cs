/*
 * Common part of every reply type here; IsSuccess is true when errorList is missing or empty, and
 * ReadResponse throws otherwise.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace PaymentSystems.InecoPayClient.Responses
{
    [DataContract]
    public class ResponseBase
    {
        [DataMember(Name = "errorList")]
        public List<string> ErrorList { get; set; }

        public bool IsSuccess => ErrorList == null || ErrorList.Count == 0;
    }
}
