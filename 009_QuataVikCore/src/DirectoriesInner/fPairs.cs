/*
 * Plain row classes for the pair providers, each holding a code-like key and a text column, with a
 * few extra fields. Every constructor sets its string properties to empty strings, so a row that
 * is never filled still gives a non-null key when the providers' AfterFillRows adds it to a
 * dictionary.
 */
using System;
using System.Data.SqlClient;

namespace QuataVik.Core.DirectoriesInner
{
	public class CodeCaptionPairsRow
	{
		public string Code { get; set; }
		public string Caption { get; set; }
		public CodeCaptionPairsRow()
			: base()
		{
			Code = "";
			Caption = "";
		}
	}

	public class fCodefCaptionPairsRow
	{
		public string fCode { get; set; }
		public string fCaption { get; set; }
		public fCodefCaptionPairsRow()
			: base()
		{
			fCode = "";
			fCaption = "";
		}
	}

	/// <summary>
	/// Has three columns, but CodefCodeCaptionDataProvider keys its dictionary only on Code, with
	/// Caption as the text.
	/// </summary>
	public class CodefCodeCaptionRow
	{
		public string Code { get; set; }
		public string fCode { get; set; }
		public string Caption { get; set; }
		public CodefCodeCaptionRow()
			: base()
		{
			Code = "";
			fCode = "";
			Caption = "";
		}
	}

	public class fCodefCommentPairsRow
	{
		public string fCode { get; set; }
		public string fComment { get; set; }
		public fCodefCommentPairsRow()
			: base()
		{
			fCode = "";
			fComment = "";
		}
	}

	public class fTypefCommentPairsRow
	{
		public string fType { get; set; }
		public string fComment { get; set; }
		public fTypefCommentPairsRow()
			: base()
		{
			fType = "";
			fComment = "";
		}
	}

	public class fTypefCaptionPairsRow
	{
		public string fType { get; set; }
		public string fCaption { get; set; }
		public fTypefCaptionPairsRow()
			: base()
		{
			fType = "";
			fCaption = "";
		}
	}

	public class PrintTemplatesTypesRow
	{
		public string fCode { get; set; }
		/// <summary>
		/// fType is not set in the constructor and keeps the byte default 0.
		/// </summary>
		public byte fType { get; set; }
		public string fComment { get; set; }
		public PrintTemplatesTypesRow()
			: base()
		{
			fCode = "";
			fComment = "";
		}
	}

	public class fCodefExportFormPairsRow
	{
		public string fCode { get; set; }
		public string fExportForm { get; set; }
		public fCodefExportFormPairsRow()
			: base()
		{
			fCode = "";
			fExportForm = "";
		}
	}

	/// <summary>
	/// UserID is left at 0 and Type starts as DataViewTypes.None.
	/// </summary>
	public class LayoutRow
	{
		public short UserID { get; set; }
		public string Name { get; set; }
		public string Caption { get; set; }
		public DataViewTypes Type { get; set; }
		public string Body { get; set; }
		public LayoutRow()
		{
			Name = "";
			Caption = "";
			Type = DataViewTypes.None;
			Body = "";
		}
	}
}
