using Quaratia.Ubiquity.RichText;
using Xunit;

namespace Ubiquity.Tests
{
	public class RtfToHtmlTests
	{
		[Fact]
		public void BoldRtfBecomesStrongHtml()
		{
			string rtf = "{\\rtf1\\ansi\\ansicpg1252\\deff0{\\fonttbl{\\f0\\fswiss Arial;}}\\pard\\f0\\fs20 plain \\b bold\\b0\\par\r\n}";
			string options = "";
			string html = new RtfToHtml().rtf2html3(ref rtf, ref options);

			Assert.Contains("plain <strong>bold</strong>", html);
		}
	}
}
