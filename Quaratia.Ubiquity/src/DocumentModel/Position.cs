/*
 * Row and column pair of shorts, set only in the constructor; BuildQuadrant uses the row for depth
 * below the laid-out node and the column for horizontal slot.
 */
namespace Quaratia.Ubiquity.DocumentModel
{
	public struct Position 
	{
		private short _RowPosition;
		private short _ColumnPosition;
		
		
		public Position(short  rowPosition,short columnPosition)
		{
			_RowPosition = rowPosition;
			_ColumnPosition = columnPosition;
		}

		public short RowPosition
		{
			get
			{
				return _RowPosition;
			} 
		}

		public short ColumnPosition
		{
			get
			{
				return _ColumnPosition;
			}
		}
		
	}
}
