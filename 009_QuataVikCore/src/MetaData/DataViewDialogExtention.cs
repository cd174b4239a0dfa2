using System.Collections.Generic;

namespace QuataVik.Core.MetaData
{
	public class DataViewDialogExtention
	{

		/// <summary>
		/// Dictionary со ссылкой на DataItem
		/// </summary>
		public Dictionary<string, DataItem> DataItems { get; set; }

		/// <summary>
		/// Список в котором содержатся UI элементы
		/// </summary>
		public List<UIElement> Elements { get; set; }

		/// <summary>
		/// Ссылка на значения для диалога
		/// </summary>
		public Dictionary<string, object> Values { get; set; }

		/// <summary>
		/// Флаг имеются ли вычисляемые элементы данных
		/// </summary>
		public bool HasCalculatedDataItems
		{
			// True as soon as one item is calculated; a null dictionary counts as having none.
			get
			{
				if (DataItems == null) return false;
				foreach (DataItem dataItem in DataItems.Values)
					if (dataItem.IsCalculated) return true;
				return false;
			}
		}
	}
}
