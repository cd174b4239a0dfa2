/*
 * Internal interface, internal by default without a modifier, exposing one readable and settable
 * DateTime property.
 */
using System;
namespace DevExpress.Xpf.Spreadsheet.Internal {
	interface IDateTimeProvider {
		DateTime DateTime { get; set; }
	}
}
