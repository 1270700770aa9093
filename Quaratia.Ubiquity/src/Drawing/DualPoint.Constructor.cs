namespace Quaratia.Ubiquity.Drawing
{
	public partial struct DualPoint
	{
		/// <summary>
		/// Constructs a point from its two coordinates.
		/// </summary>
		public DualPoint(float x, float y)
		{
			_InnerPoint = new System.Drawing.PointF(x, y);
		}
	}
}
