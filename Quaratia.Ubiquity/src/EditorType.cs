/*
 * Lists the editor kinds: none, HTML, or element workflow.
 */
namespace Quaratia.Ubiquity
{
	public enum EditorType
	{
		None,
		Html,
		ElementWorkflow
	}
}
