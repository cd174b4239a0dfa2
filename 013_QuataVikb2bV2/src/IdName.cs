/*
 * The id-and-name pair that Unit inherits and Product uses for its Actor.
 */
namespace QuataVik.b2b.V2
{
    public class IdName
    {
        public int Id { get; set; }

        public string Name { get; set; }
    }
}
