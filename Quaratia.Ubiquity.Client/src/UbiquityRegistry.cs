/*
 * Keeps window, grid and display settings as strings under the current user's Ubiquity key, and
 * also exposes a machine-wide key. Every property reopens its key through a getter that walks the
 * subkey chain again on each access, so no handle is kept between calls. Setters write ToString
 * output and getters parse it back, so both halves of a property must keep one format.
 */
using System;
using Microsoft.Win32;
using System.Drawing;
using Quaratia.Ubiquity.DocumentModel;

namespace Quaratia.Ubiquity.Client
{
	/// <summary>
	/// Reads and writes the editor settings as strings under SOFTWARE\Quaratia\Ubiquity; each
	/// getter falls back to a fixed default when its value is absent.
	/// </summary>
	public class UbiquityRegistry
	{		
		/// <summary>
		/// Opens the same path under HKEY_LOCAL_MACHINE. CreateSubKey opens each level for writing
		/// and creates it when absent, so just reading this property can create keys.
		/// </summary>
		public static RegistryKey UbiquityRegistryKey 
		{
			get
			{
				RegistryKey rkSoftware = Registry.LocalMachine.CreateSubKey("SOFTWARE");
				RegistryKey rkQuaratia = rkSoftware.CreateSubKey("Quaratia");
				return rkQuaratia.CreateSubKey("Ubiquity");
			}
		}

		
		/// <summary>
		/// Per-user key behind every setting below; each access returns a newly opened RegistryKey.
		/// </summary>
		public static RegistryKey UbiquityUserRegistryKey 
		{
			get
			{
				RegistryKey rkSoftware = Registry.CurrentUser.CreateSubKey("SOFTWARE");
				RegistryKey rkQuaratia = rkSoftware.CreateSubKey("Quaratia");
				return rkQuaratia.CreateSubKey("Ubiquity");
			}
		}				
		
		
		
		public static SizeF GridSize
		{
			get
			{				
				float gw = 0.125f;
				float gh = 0.125f;

				// Only gridwidth is checked. If it exists but gridheight does not, the null cast
				// reaches float.Parse, which throws ArgumentNullException.
				if(UbiquityUserRegistryKey.GetValue("gridwidth")!=null)
				{
					// float.Parse and the setter's ToString both use the current culture, so a
					// value saved under one decimal separator may read differently under another.
					gw = float.Parse((string)UbiquityUserRegistryKey.GetValue("gridwidth"));
					gh = float.Parse((string)UbiquityUserRegistryKey.GetValue("gridheight"));
				}

				return new SizeF(gw, gh);
			}
			set
			{
				UbiquityUserRegistryKey.SetValue("gridwidth", value.Width.ToString());
				UbiquityUserRegistryKey.SetValue("gridheight", value.Height.ToString());
			}
		}		
		
		
		public static bool SnapToGrid
		{
			get
			{
				// A bool's ToString gives "True" or "False". Any stored text other than exactly
				// "False", such as "false" or "0", reads as true.
				if(UbiquityUserRegistryKey.GetValue("snaptogrid")!=null)
					return !((string)UbiquityUserRegistryKey.GetValue("snaptogrid")).Equals("False");
				else
					return true;					
			}
			set
			{
				UbiquityUserRegistryKey.SetValue("snaptogrid", value.ToString());
			}
		}
		
		
		public static GridStyle GridStyle
		{
			get
			{				
				// The enum member's name is stored, and Enum.Parse throws ArgumentException for a
				// name that GridStyle does not define.
				if(UbiquityUserRegistryKey.GetValue("gridstyle")!=null)
					return (GridStyle)Enum.Parse(typeof(GridStyle), (string)UbiquityUserRegistryKey.GetValue("gridstyle"));
				else
					return GridStyle.None;					
			}
			set
			{
				UbiquityUserRegistryKey.SetValue("gridstyle", value.ToString());
			}
		}
		
		
		public static bool Maximized
		{
			get
			{
				if(UbiquityUserRegistryKey.GetValue("max")!=null)
					return !((string)UbiquityUserRegistryKey.GetValue("max")).Equals("False");
				else
					return false;					
			}
			set
			{
				UbiquityUserRegistryKey.SetValue("max", value.ToString());
			}
		}
		
		
		public static Rectangle Position
		{
			get
			{				
				int x = 0;
				int y = 0;
				int width = 800;
				int height = 600;

				// The presence of "x" alone gates all four reads, so a missing y, width or height
				// makes int.Parse throw. With nothing saved, the window is 800 by 600 at the
				// origin.
				if(UbiquityUserRegistryKey.GetValue("x")!=null)
				{
					x = int.Parse((string)UbiquityUserRegistryKey.GetValue("x"));
					y = int.Parse((string)UbiquityUserRegistryKey.GetValue("y"));
					width = int.Parse((string)UbiquityUserRegistryKey.GetValue("width"));
					height = int.Parse((string)UbiquityUserRegistryKey.GetValue("height"));
				}

				return new Rectangle(x, y, width, height);
			}
			set
			{
				UbiquityUserRegistryKey.SetValue("x", value.X.ToString());
				UbiquityUserRegistryKey.SetValue("y", value.Y.ToString());
				UbiquityUserRegistryKey.SetValue("width", value.Width.ToString());
				UbiquityUserRegistryKey.SetValue("height", value.Height.ToString());
			}
		}
		
		
		
		
		
		public static bool ShowHelpOnLaunch
		{
			get
			{
				// Uses the same exact-"False" test as SnapToGrid, so help is shown while nothing
				// has been saved.
				if(UbiquityUserRegistryKey.GetValue("showhelp")!=null)
					return !((string)UbiquityUserRegistryKey.GetValue("showhelp")).Equals("False");
				else
					return true;					
			}
			set
			{
				UbiquityUserRegistryKey.SetValue("showhelp", value.ToString());
			}
		}
		
		
		
		public static bool MaskReferences
		{
			get
			{				
				if(UbiquityUserRegistryKey.GetValue("maskref")!=null)
					return !((string)UbiquityUserRegistryKey.GetValue("maskref")).Equals("False");
				else
					return true;					
			}
			set
			{
				UbiquityUserRegistryKey.SetValue("maskref", value.ToString());
			}
		}
		
		
		
		public static bool MaskTemplates
		{
			get
			{				
				if(UbiquityUserRegistryKey.GetValue("masktemp")!=null)
					return !((string)UbiquityUserRegistryKey.GetValue("masktemp")).Equals("False");
				else
					return true;					
			}
			set
			{
				UbiquityUserRegistryKey.SetValue("masktemp", value.ToString());
			}
		}
		
		
		
		
		
		public static bool ShowFootnotes
		{
			get
			{
				if(UbiquityUserRegistryKey.GetValue("showfoot")!=null)
					return !((string)UbiquityUserRegistryKey.GetValue("showfoot")).Equals("False");
				else
					return true;					
			}
			set
			{
				UbiquityUserRegistryKey.SetValue("showfoot", value.ToString());
			}
		}
		
		
		
		
		
		/// <summary>
		/// Every member is static, so an instance holds no state.
		/// </summary>
		public UbiquityRegistry()
		{
		}
	}
}
