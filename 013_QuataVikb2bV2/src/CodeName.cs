/*
 * The code-and-name pair that Bank and Classifier inherit from.
 */
using Newtonsoft.Json;

namespace QuataVik.b2b.V2
{
    public class CodeName
    {
        public string Code { get; set; }

        public string Name { get; set; }
    }
}
