/*
 * Holds the currentDate value found inside the current-date reply's entity object.
 */
using System;
using System.Runtime.Serialization;

namespace PaymentSystems.InecoPayClient.Responses
{
    [DataContract]
    public class CurrentDate
    {
        [DataMember(Name = "currentDate")]
        public DateTime Date { get; set; }
    }
}
