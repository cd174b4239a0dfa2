using System.Collections.Generic;

namespace PaymentSystems
{
    /// <summary>
    /// A request that is sent as form fields: ToDictionary gives the field names and values.
    /// </summary>
    public interface IDictionary
    {
        Dictionary<string, string> ToDictionary();
    }
}
