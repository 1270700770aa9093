using System;

namespace Quaratia.Ubiquity.DocumentModel
{
	/// <summary>
	/// Event data of a change in the stacking order of diagram objects.
	/// </summary>
	public class OrderChangedEventArgs : EventArgs
	{
		public OrderChangedEventArgs(DiagramObjectCollection movedObjects)
		{
		}
	}
}
