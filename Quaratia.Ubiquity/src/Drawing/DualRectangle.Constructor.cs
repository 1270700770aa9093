namespace Quaratia.Ubiquity.Drawing
{
	public partial struct DualRectangle
	{
		/// <summary>
		/// Constructs a rectangle from its location and size.
		/// </summary>
		public DualRectangle(float x, float y, float width, float height)
		{
			_InnerLocation = new DualPoint(x, y);
			_InnerSize = new DualSize(width, height);
		}
	}
}
