// Stand-in for Microsoft Word: the Wd* enumerations of Word's object model that the specification
// report uses, with Word's values.
namespace Word
{
	public enum WdListGalleryType
	{
		wdOutlineNumberGallery = 3
	}

	public enum WdTrailingCharacter
	{
		wdTrailingSpace = 1
	}

	public enum WdListApplyTo
	{
		wdListApplyToWholeList = 0
	}

	public enum WdDefaultListBehavior
	{
		wdWord9ListBehavior = 1
	}

	public enum WdUnits
	{
		wdCharacter = 1,
		wdCell = 12
	}

	public enum WdHeaderFooterIndex
	{
		wdHeaderFooterPrimary = 1
	}

	public enum WdParagraphAlignment
	{
		wdAlignParagraphCenter = 1
	}

	public enum WdBuiltinStyle
	{
		wdStyleNormal = -1,
		wdStyleTOC1 = -20,
		wdStyleTOC2 = -21,
		wdStyleTOC3 = -22,
		wdStyleTOC4 = -23,
		wdStyleTOC5 = -24
	}

	public enum WdStyleType
	{
		wdStyleTypeParagraph = 1
	}

	public enum WdBreakType
	{
		wdPageBreak = 7
	}

	public enum WdAutoFitBehavior
	{
		wdAutoFitWindow = 2
	}

	public enum WdColor
	{
		wdColorGray20 = 0xCCCCCC
	}
}
