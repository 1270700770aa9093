using System.Drawing;

namespace Quaratia.Ubiquity.Component.Commands
{
	/// <summary>
	/// A colour chosen from a palette. With allowAuto the palette offers "Auto" (Color.Empty); with
	/// allowOther it offers "Other", a free choice of colour.
	/// </summary>
	public class ColorSelectCommandInfo : CommandInfo
	{
		private Color[] _Colors;
		private bool _AllowAuto;
		private bool _AllowOther;

		public ColorSelectCommandInfo(Color[] colors, bool allowAuto, bool allowOther) : base(Color.Empty)
		{
			_Colors = colors;
			_AllowAuto = allowAuto;
			_AllowOther = allowOther;
		}

		public Color[] Colors
		{
			get
			{
				return _Colors;
			}
		}

		public bool AllowAuto
		{
			get
			{
				return _AllowAuto;
			}
		}

		public bool AllowOther
		{
			get
			{
				return _AllowOther;
			}
		}
	}
}
