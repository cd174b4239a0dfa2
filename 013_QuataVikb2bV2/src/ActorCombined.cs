/*
 * Holds one business actor's details as the service returns them. Its dates are read with the
 * client's UTC setting, and the logo comes as raw bytes.
 */
using System;

namespace QuataVik.b2b.V2
{
    public class ActorCombined
    {
        public int Id { get; set; }
        public DateTime CreationDate { get; set; }
        public string Name { get; set; }
        public string FullName { get; set; }
        public string TaxCode { get; set; }
        public byte[] Logo { get; set; }
        public Address BusinessAddress { get; set; }
        public string Description { get; set; }
        /// <summary>
        /// This is null when the service sends no update date.
        /// </summary>
        public DateTime? LastUpdateDate { get; set; }
        /// <summary>
        /// An actor can list several mail addresses.
        /// </summary>
        public string[] MailAddresses { get; set; }
        public string Website { get; set; }
        public string PhoneNumber { get; set; }
    }
}
