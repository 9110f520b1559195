/*
 * Chooses a report's output format; XML is zero, the value with no bits set.
 */
using System;

namespace Cylerio.XMark.TuneUp {
	[Flags()]
	public enum ReportFlags {
		FormatXML = 0,
		FormatTXT = 1
	}
}
