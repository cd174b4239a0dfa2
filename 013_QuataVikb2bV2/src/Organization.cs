/*
 * Data shapes for legal organizations. Organization is the result returned by the
 * BusinessUnitRoutes organization lookups, and OrganizationRequest is the filter whose properties
 * are appended as query parameters.
 */
using System;

namespace QuataVik.b2b.V2
{
    public class Organization
    {
        public int Id { get; set; }
        public string FullName { get; set; }
        public string TaxCode { get; set; }
        /// <summary>
        /// Legal and business addresses are separate full Address objects, and either may be null.
        /// </summary>
        public Address LegalAddress { get; set; }
        public Address BusinessAddress { get; set; }
        public Contact Manager { get; set; }
        public Contact Accountant { get; set; }
        public string MailAddress { get; set; }
        public string Description { get; set; }
        public bool IsVatPayer { get; set; }
        public string LegalStatus { get; set; }
        public string LegalStatusShort { get; set; }
        public StateEnum State { get; set; }
        /// <summary>
        /// A plain int kept alongside the State enum, so it can hold values outside StateEnum.
        /// </summary>
        public int StateExtended { get; set; }
        public DateTime LastValidDate { get; set; }
    }
    public class OrganizationRequest
    {
        public string Name { get; set; }
        public string TaxCode { get; set; }
        public bool IncludeAddresses { get; set; }
        /// <summary>
        /// Nullable: leaving it null is distinct from sending a limit of 0.
        /// </summary>
        public int? MaxLimit { get; set; }
    }
}
