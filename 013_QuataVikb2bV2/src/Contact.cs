/*
 * A contact person's name, phone and position, together with the access level assigned to them.
 */
using Newtonsoft.Json;

namespace QuataVik.b2b.V2
{
    public class Contact
    {
        public string Name { get; set; }

        public string PhoneNumber { get; set; }

        public string Position { get; set; }

        public AccessLevel AccessLevel { get; set; }
    }
}
