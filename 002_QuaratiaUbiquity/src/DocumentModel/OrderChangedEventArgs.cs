using System;

namespace Quaratia.Ubiquity.DocumentModel
{
	/// <summary>
	/// Event data naming the objects whose stacking order changed.
	/// </summary>
	public class OrderChangedEventArgs : EventArgs
	{
		private DiagramObjectCollection _MovedObjects;

		public OrderChangedEventArgs(DiagramObjectCollection movedObjects)
		{
			_MovedObjects = movedObjects;
		}

		public DiagramObjectCollection MovedObjects
		{
			get
			{
				return _MovedObjects;
			}
		}
	}
}
