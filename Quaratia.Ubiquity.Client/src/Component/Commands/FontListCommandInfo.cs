/*
 * Lists the names of the font families installed on the machine as a drop-down list 130 wide, with
 * no fixed items.
 */
using System.Drawing;
using System.Drawing.Text;

namespace Quaratia.Ubiquity.Component.Commands
{
	/// <summary>
	/// A list of the installed font families.
	/// </summary>
	public class FontListCommandInfo : ListCommandInfo
	{
		public FontListCommandInfo() : base(ListCommandInfoStyle.DropDown, null, 130)
		{
		}

		public override string[] Items
		{
			get
			{
				// The names are read again on each get, so the list follows the fonts installed
				// when it is asked for.
				FontFamily[] families = new InstalledFontCollection().Families;
				string[] names = new string[families.Length];
				for (int i = 0; i < families.Length; i++)
					names[i] = families[i].Name;
				return names;
			}
		}
	}
}
