/*
 * Declares handler signatures for item, background and header clicks in a library, and the
 * LibraryType enum, whose zero default is HTML rather than None.
 */
namespace Quaratia.Ubiquity.Client.Common
{
	public delegate void LibraryItemClickEventHandler(object sender, LibraryItemClickEventArgs e);
	public delegate void LibraryBackgroundClickEventHandler(object sender, LibraryClickEventArgs e);
	public delegate void LibraryHeaderClickEventHandler(object sender, LibraryClickEventArgs e);
	public enum LibraryType{ HTML, Workflow, Reference, Template, None }
}
