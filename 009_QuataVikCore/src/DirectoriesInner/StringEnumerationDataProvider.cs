/*
 * Lists the static members of a StringEnumeration type as Code/Caption rows and as a
 * Code-to-Caption dictionary, using settings read from that type's DataProviderSupportAttribute.
 * The constructor takes ValueMemberLength and a resource caption from the attribute. FillData
 * reflects over the type's shared fields, optionally filtered by a caller list, and AfterFillRows
 * rebuilds the dictionary from Rows.
 */
using System;
using System.Collections.Generic;
namespace QuataVik.Core.DirectoriesInner
{
	public class StringEnumerationDataProvider<TStringEnumeration> : DataProviderBase<StringEnumerationDataProvider<TStringEnumeration>.DataRow, BusinessObjectsServerBase> where TStringEnumeration : StringEnumeration<TStringEnumeration>
	{
		public class DataRow
		{
			public string Code { get; set; }
			public string Caption { get; set; }
		}
		public short ValueMemberLength { get; set; }
		public string Caption { get; set; }
		public StringEnumerationDataProvider(BusinessObjectsServerBase bos) : base(bos)
		{
			// A type without DataProviderSupportAttribute is rejected here with ASException,
			// before any rows exist.
			DataProviderSupportAttribute Attr = (DataProviderSupportAttribute)Attribute.GetCustomAttribute(typeof(TStringEnumeration), typeof(DataProviderSupportAttribute));
			if (Attr == null) {
				throw new ASException($"The type {typeof(TStringEnumeration).FullName} not supported by provider");
			}
			ValueMemberLength = Attr.ValueMemberLength;
			Caption = BusinessObjectsServerBase.GetStringResource(Attr.CaptionResource);
		}
		List<TStringEnumeration> mElements;
		public StringEnumerationDataProvider(BusinessObjectsServerBase bos, List<TStringEnumeration> elements) : this(bos)
		{
			mElements = elements;
		}
		public override bool IsSSQLBased
		{
			get { return false; }
		}
		public override bool EnableKeyValuesDictionary
		{
			get { return true; }
		}
		protected override void FillData(RowProcessedCallback callback, ref byte[] ts)
		{
			TStringEnumeration item;
			foreach (var fi in StringEnumeration<TStringEnumeration>.Enum.GetSharedFieldsInfo()) {
				item = (TStringEnumeration)fi.GetValue(null);
				// A null or empty element list lets every field through; otherwise membership is
				// decided by the list's Contains.
				if (mElements == null || mElements.Count == 0 || mElements.Contains(item)) {
					// Assigning item to the string Code relies on a conversion from the
					// enumeration type to string.
					var r = new DataRow { Code = item };
					// Fields without ResourceNameAttribute get an empty caption rather than null.
					if (fi.IsDefined(typeof(ResourceNameAttribute), false)) {
						r.Caption = BusinessObjectsServerBase.GetStringResource(((ResourceNameAttribute)(fi.GetCustomAttributes(typeof(ResourceNameAttribute), false)[0])).ResourceName);
					} else {
						r.Caption = "";
					}
					AddRow(r);
				}
			}
		}
		protected override void AfterFillRows(RowProcessedCallback callback)
		{
			mKeyValuesDict = new Dictionary<string, string>();
			foreach (var r in Rows) {
				mKeyValuesDict.Add(r.Code, r.Caption);
			}
		}
	}
}
