
/*
 * Lists when targets of a prototype link are displayed.
 */
using Quaratia.Ubiquity;
using Quaratia.Ubiquity.Collections;

namespace Quaratia.Ubiquity.DocumentModel
{
	public enum PrototypeLinkStyle
	{
		AlwaysDisplayTargets,
		DisplayMultipleTargetsOnly,
		NeverDisplayTargets
	}
}
