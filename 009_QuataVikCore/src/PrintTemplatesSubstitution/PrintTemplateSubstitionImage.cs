/*
 * Describes one image to place in a template: a name matched as the placeholder, a picture file,
 * and its width and height. The comparer orders images with the longest name first, breaks ties by
 * name, and puts null entries and null names last.
 */
using System;

namespace QuataVik.Core.PrintTemplatesSubstitution
{
	public class PrintTemplateSubstitionImage
	{
		public string Name
		{
			get
			{
				return this._Name;
			}
		}

		private string _Name;

		public string FileName { get; set; }

		public double Width { get; set; }

		public double Height { get; set; }

		/// <summary>
		/// Name can be set only here, and the constructor is internal, so instances are created
		/// only within this assembly.
		/// </summary>
		internal PrintTemplateSubstitionImage(string name, string fileName, double width, double height)
		{
			this._Name = name;
			this.Width = width;
			this.FileName = fileName;
			this.Height = height;
		}

		internal static int CompareByNameLength(PrintTemplateSubstitionImage x, PrintTemplateSubstitionImage y)
		{
			if (x == null)
			{
				if (y == null)
				{
					return 0;
				}
				return 1;
			}
			else
			{
				if (y == null)
				{
					return -1;
				}
				if (x.Name == null)
				{
					if (y.Name == null)
					{
						return 0;
					}
					return 1;
				}
				else
				{
					if (y.Name == null)
					{
						return -1;
					}
					int result = 0 - x.Name.Length.CompareTo(y.Name.Length);
					if (result != 0)
					{
						return result;
					}
					return x.Name.CompareTo(y.Name);
				}
			}
		}
	}
}
