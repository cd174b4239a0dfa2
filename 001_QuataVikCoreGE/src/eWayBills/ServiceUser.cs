/*
 * Holds a service user's account data. Matched casts the key to string and compares it with
 * UserName.
 */
namespace QuataVik.Core.GE.eWayBills
{
    public class ServiceUser : IMatchedUpdateKey
    {
        public int Id { get; set; }
        public string UserName { get; set; }
        public int UNID { get; set; }
        public string IP { get; set; }
        public string Name { get; set; }

        public bool Matched(object Key)
        {
            return (string)Key == UserName;
        }
    }
}
