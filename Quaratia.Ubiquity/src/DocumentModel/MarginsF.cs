/*
 * A mutable value type that holds four float margins. Note the constructor's argument order: left,
 * right, top, bottom.
 */
namespace Quaratia.Ubiquity.DocumentModel
{
	public struct MarginsF
	{
		public MarginsF(float left, float right, float top, float bottom)
		{
			_Left = left;
			_Right = right;
			_Top = top;
			_Bottom = bottom;
		}

		public float Left
		{
			get { return _Left; }
			set { _Left = value; }
		}
		public float Right
		{
			get { return _Right; }
			set { _Right = value; }
		}
		public float Top
		{
			get { return _Top; }
			set { _Top = value; }
		}
		public float Bottom
		{
			get { return _Bottom; }
			set { _Bottom = value; }
		}	

		private float _Left, _Right, _Top, _Bottom;
	}
}
