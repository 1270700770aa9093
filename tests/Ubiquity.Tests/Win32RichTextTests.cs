/*
 * Setting bold, a family and a size on "bold" (start 6, length 4) in EnhancedRichTextBox affects
 * only that range: reselecting "plain" shows it neither bold nor at size 14.
 */
using System.Drawing;
using Quaratia.Ubiquity;
using Xunit;

namespace Ubiquity.Tests
{
	public class Win32RichTextTests
	{
		[Fact]
		public void SelectionMadeBoldWithAFontKeepsTheRestPlain()
		{
			EnhancedRichTextBox box = new EnhancedRichTextBox();
			box.Text = "plain bold";
			box.Select(6, 4);
			box.SelectionBold = true;
			box.SelectionFontFamilyName = "Courier New";
			box.SelectionFontSize = 14;

			Assert.True(box.SelectionBold);
			Assert.Equal(new Font("Courier New", 14).Name, box.SelectionFontFamilyName);
			Assert.Equal(14, box.SelectionFontSize);
			box.Select(0, 5);
			Assert.False(box.SelectionBold);
			Assert.NotEqual(14, box.SelectionFontSize);
		}
	}
}
