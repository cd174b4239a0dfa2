using QuataVik.TaxService.Native;
using System.Runtime.InteropServices;

namespace QuataVik.TaxService
{
	/// <summary>
	/// Taxpayer lookup result, comparable to a list row, with text fields exposed to COM.
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[ComVisible(true)]
	[Guid("7ABE1799-4075-453C-AAB9-50F16C90AD40")]
	public class TINInfo
	{
		/// <summary>
		/// Taxpayers' name (juridical person's name, individual's name)
		/// </summary>
		public string Name { get; set; }
		
		/// <summary>
		/// Title (office address)
		/// </summary>
		public string Address { get; set; }
		
		/// <summary>
		/// Decoding of status type is placed in the body of this function <see cref="DecodeStatus">here</see>
		/// </summary>
		public string Status { get; set; }
		
		/// <summary>
		/// Requested TIN
		/// </summary>
		public string TIN { get; set; }

		/// <summary>
		/// Organizational form
		/// </summary>
		public string OrganizationalType { get; set; }
		
		/// <summary>
		/// Status decoding 
		/// </summary>
		public string StatusMessage { get; set; }

		/// <summary>
		/// Constructor (with no params) for generating COM-object
		/// </summary>
		public TINInfo()
		{
			// StatusMessage is not set here and remains null, unlike the other text fields.
			this.Name = "";
			this.Address = "";
			this.Status = "";
			this.TIN = "";
			this.OrganizationalType = "";
		}

		/// <summary>
		/// Internal constructor for use within the assembly
		/// </summary>
		/// <param name="client">Client object</param>
		/// <param name="row">Getting results from Tax Service</param>
		/// <param name="TIN">The TIN used in the Tax Service query</param>
		internal TINInfo(TaxServiceClient client, TaxpayerInfo row, string TIN)
		{
			// The TIN comes from the query, not the service reply, so it is whatever the caller
			// asked for.
			this.TIN = TIN;
			this.Name = row.Name;
			this.Address = row.Address;
			this.Status = row.Status;
			this.OrganizationalType = row.OrganizationalType;
			// The status is decoded from the service's Status text at construction, so changing
			// Status later does not update StatusMessage.
			this.StatusMessage = DecodeStatus(client, this.Status);
		}

		/// <summary>
		/// Decoding status description
		/// </summary>
		[ComVisible(false)]
		public static string DecodeStatus(TaxServiceClient client, string Status)
		{
			// Codes are exact two-character strings, so "1" does not match "01". Labels are always
			// Armenian whatever the client language, and any unlisted or null status returns the
			// unknown label.
			if (Status == "00")
			{
				return "Նոր գրանցված";
			}
			else if (Status == "01")
			{
				return "Գործող";
			}
			else if (Status == "02")
			{
				return "Սնանկ";
			}
			else if (Status == "10")
			{
				return "Լուծարված";
			}
			else if (Status == "12")
			{
				return "Մահացած";
			}
			else if (Status == "13")
			{
				return "Սխալմամբ տրամադրված";
			}
			else if (Status == "14")
			{
				return "Լուծարված-միաձուլված";
			}
			else if (Status == "15")
			{
				return "Լուծարված-միավորված";
			}
			else if (Status == "18")
			{
				return "Ժամանակավոր դադարեցված";
			}
			else if (Status == "19")
			{
				return "Լուծարման գործընթացում";
			}
			else if (Status == "20")
			{
				return "Հաշվառումից հանված";
			}
			else if (Status == "21")
			{
				return "Սնանկության վտանգի վարույթում գտնվող";
			}
			else
			{
				return "Անհայտ";
			}
		}
	}
}
