/*
 * CleanHtml removes script, object and base elements and onclick handlers, keeping other text.
 */
using Quaratia.Ubiquity;
using Xunit;

namespace Ubiquity.Tests
{
	public class HtmlFunctionsTests
	{
		[Fact]
		public void CleanHtmlDropsScriptsObjectsHandlersAndBase()
		{
			string html = "<p onclick=\"go()\">a</p><script>x()</script><object data=1>o</object><base href=x>b";
			Assert.Equal("<p >a</p>b", HtmlFunctions.CleanHtml(html));
		}
	}
}
