using System;
using QuataVik.Core.MetaData;

namespace QuataVik.Core.MetaData
{
	/// <summary>
	/// Data view linked list line
	/// </summary>
	public class DataViewExtensionRow : IMatchedUpdateKey
	{
		/// <summary>
		/// Name
		/// </summary>
		public String Name { get; set; }
		/// <summary>
		/// String resources identifiers title
		/// </summary>
		public String CaptionId { get; set; }
		/// <summary>
		/// Title
		/// </summary>
		public String Caption { get; set; }
		/// <summary>
		/// Group name
		/// </summary>
		public String Group { get; set; }
		/// <summary>
		/// Group Name
		/// </summary>
		public String GroupName { get; set; }
		/// <summary>
		/// Whether system
		/// </summary>
		public Boolean System { get; set; }
		/// <summary>
		/// Whether activated
		/// </summary>
		public bool Enabled { get; set; }
		/// <summary>
		/// Whether it is default
		/// </summary>
		public bool Default { get; set; }
		/// <summary>
		/// Whether jump window
		/// </summary>
		public bool DropDown { get; set; }
		/// <summary>
		/// Binary time line column
		/// </summary>
		public byte[] TS = new byte[8];

		/// <summary>
		/// Key used to locate a row by group and name for targeted refresh.
		/// </summary>
		public class RowKey
		{
			/// <summary>
			/// Group name
			/// </summary>
			public String Group { get; set; }
			/// <summary>
			/// Name
			/// </summary>
			public String Name { get; set; }
			public RowKey(String Group, String Name)
			{
				this.Group = Group;
				this.Name = Name;
			}
		}
		/// <summary>
		/// key must be a RowKey; any other type throws InvalidCastException. Comparison is ordinal
		/// and case-sensitive.
		/// </summary>
		public bool Matched(object key)
		{
			RowKey K = (RowKey)key;
			return K.Group == Group && K.Name == Name;
		}
	}
}
