/*
 * Bit flags that choose what a printed tree list includes and how it sizes. Each has its own bit,
 * so any set can be combined.
 */
using System;
namespace DevExpress.XtraTreeList {
	[Flags]
	public enum PrintOptionsFlags {
		None = 0,
		PrintAllNodes = 0x000001,
		PrintPageHeader = 0x000002,
		PrintReportFooter = 0x000004,
		PrintTree = 0x000008,
		PrintTreeButtons = 0x000010,
		PrintFilledTreeIndent = 0x000020,
		PrintImages = 0x000040,
		PrintPreview = 0x000080,
		PrintRowFooterSummary = 0x000100,
		PrintHorzLines = 0x000200,
		PrintVertLines = 0x000400,
		AutoWidth = 0x000800,
		AutoRowHeight = 0x001000,
		UsePrintStyles = 0x002000
	}
}
