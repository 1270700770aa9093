namespace Quaratia.Ubiquity.Drawing
{
	public partial struct DualSize
	{
		/// <summary>
		/// Constructs a size from its width and height.
		/// </summary>
		public DualSize(float width, float height)
		{
			_InnerSize = new System.Drawing.SizeF(width, height);
		}
	}
}
