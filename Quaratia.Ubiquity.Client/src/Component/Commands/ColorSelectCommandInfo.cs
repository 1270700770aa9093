using System.Drawing;

namespace Quaratia.Ubiquity.Component.Commands
{
	/// <summary>
	/// A colour chosen from the colour palette. With allowAuto its "Auto" gives Color.Empty; with
	/// allowOther its "Other" gives a free choice of colour.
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
