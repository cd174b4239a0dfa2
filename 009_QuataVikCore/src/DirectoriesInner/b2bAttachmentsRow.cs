/*
 * Row for one b2b attachment; a new row has ID 0 and empty strings.
 */
namespace QuataVik.Core.DirectoriesInner
{
	public class b2bAttachmentsRow
	{
		public int ID { get; set; }
		public string FileName { get; set; }
		public string Description { get; set; }
		public b2bAttachmentsRow()
			: base()
		{
			ID = 0;
			FileName = "";
			Description = "";
		}
	}	
}
