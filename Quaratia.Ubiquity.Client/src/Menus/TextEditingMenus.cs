/*
 * Builds the text formatting commands (font, size, style, alignment, lists, colors, border),
 * registers them with Resources and places them on a "Formatting" toolbar. It then keeps them in
 * two-way step with the client's TextEditController. A command value change runs a handler that
 * writes into the controller, and a controller change event runs a handler that writes the new
 * value back into the command with SetValue. The constructor can only wire the command side,
 * because the controller side and the enabled state need a bound Client and happen in
 * OnClientBound. UpdateCapabilities turns each command on or off from the client's capability
 * flags.
 */
using System;
using System.Drawing;
using System.Drawing.Text;
using System.Globalization;

using Quaratia.Ubiquity.Client;
using Quaratia.Ubiquity.Component;
using Quaratia.Ubiquity.Component.Commands;

namespace Quaratia.Ubiquity.Client.Menus
{
	/// <summary>
	/// Support of text editing.
	/// </summary>
	public class TextEditingMenus : ComponentBase
	{
		/// <summary>
		/// Entries for the font size drop-down. A chosen entry comes back as the command value and
		/// is parsed with float.Parse, so "12" becomes 12f.
		/// </summary>
		private static string[] _FontSizes = {
										"8", "9", "10", "11", "12", "14", "16", "18", "20", "28", "36" , "48",
										"72" };

        /// <summary>
        /// One palette shared by the font, fill and border color commands, so editing it changes
        /// all three pickers.
        /// </summary>
        private static Color[] _Colors = new Color[] {
                                            Color.Yellow, Color.Green, Color.Cyan, Color.Fuchsia, Color.Blue, Color.Red, Color.Navy, Color.Teal,
                                            Color.DarkGreen, Color.Purple, Color.Maroon, Color.DarkGoldenrod, Color.DarkGray, Color.Gray, Color.Black };

        /// <summary>
        /// Display text for the border width drop-down. It is parallel to _BorderWidthsValues, so
        /// entry i here is shown for value i there.
        /// </summary>
        private static string[] _BorderWidthsText = {
                                                        "None", "Hairline", "0.5", "1", "1.5", "2", "3", "4", "5" };
        /// <summary>
        /// Values sent for each border width entry and parsed with the invariant culture: "None"
        /// maps to "-1", "Hairline" to "0" and "1.5" to "1.5". Controller_BorderWidthChanged turns
        /// the width back into one of these strings.
        /// </summary>
        private static string[] _BorderWidthsValues = {
                                                        "-1", "0", "0.5", "1", "1.5", "2", "3", "4", "5" };
		
        /// <summary>
        /// The three toolbar arrays are parallel: entry i of each describes the same slot, so an
        /// item added or moved here must be added or moved at the same position in
        /// _TEXT_MENU_ITEM_COMMAND_NAMES and _TEXT_MENU_ITEM_ICON_INDICES. "-" marks a
        /// separator.
        /// </summary>
        private static string[] _TEXT_MENU_ITEM_NAMES = 
		{
                "Font Name",
                "Font Size",
                "-",
                "Bold",
                "Italic",
				"Underline",
				"-",
				"Align Left",
				"Align Center",
				"Align Right",
                "-",
                "Bulleted List",
                "-",
				"Text Color",
                "Fill Color",
                "Border Color",
                "Border Width"
		};

		/// <summary>
		/// Each non-separator entry must equal the name passed to one of the Command fields below.
		/// CreateToolBar receives these names together with Resources.Commands, and the commands
		/// are registered under those names.
		/// </summary>
		private static string[] _TEXT_MENU_ITEM_COMMAND_NAMES = 
		{
				"FontName",
				"FontSize",
				"-",
				"Bold",
				"Italic",
				"Underline",
				"-",
				"AlignHorizontalLeft",
				"AlignHorizontalCenter",
				"AlignHorizontalRight",
                "-",
				"BulletedList",
                "-",
				"FontColor",
				"FillColor", 
				"BorderColor",
				"BorderWidth"
		};
        
        /// <summary>
        /// Indices into ImageListContainer.TextEditImageList. -1 is used for the separators and for
        /// the font name, font size and border width slots.
        /// </summary>
        private static int[] _TEXT_MENU_ITEM_ICON_INDICES = 
		{ 
				-1,			/* "Font Name", */
				-1,			/* "Font Size", */
				-1,			/* "-", */
				 0,			/* "Bold", */
				 1,			/* "Italic", */			
				 2,			/* "Underline", */		
				-1,			/* "-", */
				 3,			/* "Align Left", */
				 4,			/* "Align Center", */		
				 5,			/* "Align Right", */
                -1,         /* "-", */
                 6,			/* "Bulleted List", */			
                -1,         /* "-", */
				 8,			/* "Text Color", */
				 9,			/* "Fill Color", */	
                13,         /* "Border Color", */
                -1          /* "Border width", */
		}; 

        /// <summary>
        /// Filled in the constructor and handed to Resources.AddCommands. It includes the vertical
        /// alignment and numbered list commands, which have no slot in the toolbar arrays above.
        /// </summary>
        private Command[] _Commands;
        private Command _FontNameCommand =
            new Command("FontName", new FontListCommandInfo());
        /// <summary>
        /// A drop-down list built from _FontSizes. Its value is text, which
        /// FontSizeCommand_ValueChanged parses into a number.
        /// </summary>
        private Command _FontSizeCommand =
            new Command("FontSize", new ListCommandInfo(
                                        ListCommandInfoStyle.DropDown,
                                        TextEditingMenus._FontSizes, 45));
        /// <summary>
        /// Check commands start unchecked, and their values are cast to bool by the command
        /// handlers below.
        /// </summary>
        private Command _BoldCommand =
            new Command("Bold", new CheckCommandInfo(false));
        private Command _ItalicCommand =
            new Command("Italic", new CheckCommandInfo(false));
        private Command _UnderlineCommand =
            new Command("Underline", new CheckCommandInfo(false));
        private Command _AlignHorizontalLeftCommand =
            new Command("AlignHorizontalLeft", new CheckCommandInfo(false));
        private Command _AlignHorizontalCenterCommand =
            new Command("AlignHorizontalCenter", new CheckCommandInfo(false));
        private Command _AlignHorizontalRightCommand =
            new Command("AlignHorizontalRight", new CheckCommandInfo(false));
        private Command _BulletedListCommand =
            new Command("BulletedList", new CheckCommandInfo(false));
        private Command _NumberedListCommand =
            new Command("NumberedList", new CheckCommandInfo(false));
        /// <summary>
        /// Font color passes false as the second argument, while fill and border color pass true.
        /// All three share the _Colors palette.
        /// </summary>
        private Command _FontColorCommand =
            new Command("FontColor", new ColorSelectCommandInfo(
                                        TextEditingMenus._Colors, false, true));
        private Command _FillColorCommand =
            new Command("FillColor", new ColorSelectCommandInfo(TextEditingMenus._Colors, 
                true, true));
        private Command _AlignVerticalTopCommand =
            new Command("AlignVerticalTop", new CheckCommandInfo(false));
        private Command _AlignVerticalMiddleCommand =
            new Command("AlignVerticalMiddle", new CheckCommandInfo(false));
        private Command _AlignVerticalBottomCommand =
            new Command("AlignVerticalBottom", new CheckCommandInfo(false));
        private Command _BorderColorCommand =
            new Command("BorderColor", new ColorSelectCommandInfo(TextEditingMenus._Colors, 
                true, true));
        /// <summary>
        /// Uses separate display and value arrays, so the value that arrives in
        /// BorderWidthCommand_ValueChanged is the numeric string, not the visible text.
        /// </summary>
        private Command _BorderWidthCommand =
            new Command("BorderWidth", new ListValueCommandInfo(
                                        ListCommandInfoStyle.DropDown,
                                        _BorderWidthsText, _BorderWidthsValues, 70));
        /// <summary>
        /// Default constructor
        /// </summary>
        public TextEditingMenus() : base()
        {
            // Add the Commands for text editing back to the Commands of the app
            _Commands = new Command[]{
                _FontNameCommand,
                _FontSizeCommand,
                _BoldCommand,
                _ItalicCommand,
                _UnderlineCommand,
                _AlignHorizontalLeftCommand,
                _AlignHorizontalCenterCommand,
                _AlignHorizontalRightCommand,
                _AlignVerticalBottomCommand,
                _AlignVerticalMiddleCommand,
                _AlignVerticalTopCommand,
                _BulletedListCommand,
                _NumberedListCommand,
                _FontColorCommand,
                _FillColorCommand,
                _BorderColorCommand,
                _BorderWidthCommand,
            };
            // Hooks every command to its controller setter. Those handlers read
            // Client.TextEditController, so they depend on the component being bound to a client
            // by the time a command value changes.
            AttachEventsToCommands();
            // Add it to the resources
            Resources.AddCommands(_Commands);
            // Create the Text Editing ToolBar and add it to the Application
            ToolBar tb = ToolBar.CreateToolBar("Formatting",
                TextEditingMenus._TEXT_MENU_ITEM_NAMES, Resources.Commands,
                TextEditingMenus._TEXT_MENU_ITEM_COMMAND_NAMES,
                        TextEditingMenus._TEXT_MENU_ITEM_ICON_INDICES,
                            ImageListContainer.TextEditImageList);
            // Places the toolbar in the dock grid before it is registered with Resources.
            tb.DockRow = 2;
            tb.DockCol = 0;
            Resources.AddToolBar(tb);            
        }


        /// <summary>
        /// Subscribes one handler to each of the 17 commands in _Commands. Each handler reads the
        /// command's current Info.Value and writes it into the controller.
        /// </summary>
        private void AttachEventsToCommands()
        {
            _FontNameCommand.Info.ValueChanged += 
                new EventHandler(FontNameCommand_ValueChanged);
            _FontSizeCommand.Info.ValueChanged += 
                new EventHandler(FontSizeCommand_ValueChanged);
            _BoldCommand.Info.ValueChanged += 
                new EventHandler(BoldCommand_ValueChanged);
            _ItalicCommand.Info.ValueChanged += 
                new EventHandler(ItalicCommand_ValueChanged);
            _UnderlineCommand.Info.ValueChanged += 
                new EventHandler(UnderlineCommand_ValueChanged);
            _AlignHorizontalLeftCommand.Info.ValueChanged += 
                new EventHandler(AlignHorizontalLeftCommand_ValueChanged);
            _AlignHorizontalCenterCommand.Info.ValueChanged += 
                new EventHandler(AlignHorizontalCenterCommand_ValueChanged);
            _AlignHorizontalRightCommand.Info.ValueChanged += 
                new EventHandler(AlignHorizontalRightCommand_ValueChanged);
            _AlignVerticalTopCommand.Info.ValueChanged += 
                new EventHandler(AlignVerticalTopCommand_ValueChanged);
            _AlignVerticalMiddleCommand.Info.ValueChanged += 
                new EventHandler(AlignVerticalMiddleCommand_ValueChanged);
            _AlignVerticalBottomCommand.Info.ValueChanged += 
                new EventHandler(AlignVerticalBottomCommand_ValueChanged);
            _BulletedListCommand.Info.ValueChanged += 
                new EventHandler(BulletedListCommand_ValueChanged);
            _NumberedListCommand.Info.ValueChanged += 
                new EventHandler(NumberedListCommand_ValueChanged);
            _FontColorCommand.Info.ValueChanged += 
                new EventHandler(FontColorCommand_ValueChanged);
            _FillColorCommand.Info.ValueChanged += 
                new EventHandler(FillColorCommand_ValueChanged);
            _BorderColorCommand.Info.ValueChanged += 
                new EventHandler(BorderColorCommand_ValueChanged);
            _BorderWidthCommand.Info.ValueChanged += 
                new EventHandler(BorderWidthCommand_ValueChanged);
        }

        
        /// <summary>
        /// Mirrors the controller side: each property change event on the controller updates the
        /// matching command. The subscription goes to the controller instance that Client returns
        /// at bind time, so OnClientBound must run it only after Client is set.
        /// </summary>
        private void AttachTextControllerEvents()
        {
            TextEditController tec = Client.TextEditController;
            tec.BulletedListChanged += 
                new EventHandler(Controller_BulletedListChanged);
            tec.FontFamilyNameChanged += 
                new EventHandler(Controller_FontFamilyNameChanged);
            tec.FontSizeChanged += new EventHandler(Controller_FontSizeChanged);
            tec.BoldChanged += new EventHandler(Controller_BoldChanged);
            tec.ItalicChanged += new EventHandler(Controller_ItalicChanged);
            tec.UnderlineChanged += new EventHandler(Controller_UnderlineChanged);
            tec.FillColorChanged += new EventHandler(Controller_FillColorChanged);
            tec.HorizontalAlignmentChanged += 
                new EventHandler(Controller_HorizontalAlignmentChanged);
            tec.NumberedListChanged += 
                new EventHandler(Controller_NumberedListChanged);
            tec.FontColorChanged += new EventHandler(Controller_FontColorChanged);
            tec.VerticalAlignmentChanged += 
                new EventHandler(Controller_VerticalAlignmentChanged);
            tec.BorderColorChanged += new EventHandler(Controller_BorderColorChanged);
            tec.BorderWidthChanged += new EventHandler(Controller_BorderWidthChanged);
        }

        /// <summary>
        /// Turns each command on when its flag is set in the client's capabilities. A null Client
        /// yields None, which disables every command. For example, caps of Bold | Italic enables
        /// only the bold and italic commands and disables the other fifteen.
        /// </summary>
        private void UpdateCapabilities()
        {
            TextEditCapabilities caps = Client == null 
                ? TextEditCapabilities.None : Client.TextEditCapabilities;
            // Opening any text edit capability should update the caps
            _BoldCommand.Enabled = 
                (caps & TextEditCapabilities.Bold) > 0;
            _FontNameCommand.Enabled = 
                (caps & TextEditCapabilities.FontFamily) > 0;
            _FontSizeCommand.Enabled = 
                (caps & TextEditCapabilities.FontSize) > 0;
            _ItalicCommand.Enabled = 
                (caps & TextEditCapabilities.Italic) > 0;
            _UnderlineCommand.Enabled = 
                (caps & TextEditCapabilities.Underline) > 0;
            _BulletedListCommand.Enabled = 
                (caps & TextEditCapabilities.BulletedList) > 0;
            _NumberedListCommand.Enabled = 
                (caps & TextEditCapabilities.NumberedList) > 0;
            _FontColorCommand.Enabled = 
                (caps & TextEditCapabilities.FontColor) > 0;
            _FillColorCommand.Enabled = 
                (caps & TextEditCapabilities.FillColor) > 0;
            _AlignHorizontalLeftCommand.Enabled =
                (caps & TextEditCapabilities.HorizontalAlignLeft) > 0;
            _AlignHorizontalCenterCommand.Enabled =
                (caps & TextEditCapabilities.HorizontalAlignCenter) > 0;
            _AlignHorizontalRightCommand.Enabled =
                (caps & TextEditCapabilities.HorizontalAlignRight) > 0;
            _AlignVerticalTopCommand.Enabled =
                (caps & TextEditCapabilities.VerticalAlignTop) > 0;
            _AlignVerticalMiddleCommand.Enabled =
                (caps & TextEditCapabilities.VerticalAlignMiddle) > 0;
            _AlignVerticalBottomCommand.Enabled =
                (caps & TextEditCapabilities.VerticalAlignBottom) > 0;
            _BorderColorCommand.Enabled =
                (caps & TextEditCapabilities.BorderColor) > 0;
            _BorderWidthCommand.Enabled =
                (caps & TextEditCapabilities.BorderWidth) > 0;
        }

        /// <summary>
        /// Order matters here: controller events are attached first, then capability changes are
        /// subscribed, and then UpdateCapabilities sets the initial enabled state, because no
        /// capability event may fire for the state that already exists.
        /// </summary>
        protected override void OnClientBound(EventArgs e)
        {
            AttachTextControllerEvents();
            Client.TextEditCapabilitiesChanged += 
                new EventHandler(Client_TextEditCapabilitiesChanged);
            UpdateCapabilities();
            base.OnClientBound(e);
        }
        #region Handlers for the TextEditController events
        /// <summary>
        /// Recomputes all enabled flags from scratch rather than applying a difference.
        /// </summary>
        private void Client_TextEditCapabilitiesChanged(object sender, EventArgs e)
        {
            UpdateCapabilities();
        }

        private void Controller_BulletedListChanged(object sender, EventArgs e)
        {
            _BulletedListCommand.Info.SetValue(Client.TextEditController.BulletedList);
        }
        private void Controller_FontFamilyNameChanged(object sender, EventArgs e)
        {
            TextEditController te = Client.TextEditController;
            _FontNameCommand.Info.SetValue(te.FontFamilyName);
        }
        /// <summary>
        /// A size that is not positive is shown as empty text rather than as 0 or a negative
        /// number. A size of 11 is passed on as 11.
        /// </summary>
        private void Controller_FontSizeChanged(object sender, EventArgs e)
        {
            TextEditController te = Client.TextEditController;
            if (te.FontSize > 0)
                _FontSizeCommand.Info.SetValue(te.FontSize);
            else
                _FontSizeCommand.Info.SetValue("");
        }
        private void Controller_BoldChanged(object sender, EventArgs e)
        {
            TextEditController te = Client.TextEditController;
            _BoldCommand.Info.SetValue(te.Bold);
        }
        private void Controller_ItalicChanged(object sender, EventArgs e)
        {
            TextEditController te = Client.TextEditController;
            _ItalicCommand.Info.SetValue(te.Italic);
        }
        private void Controller_UnderlineChanged(object sender, EventArgs e)
        {
            TextEditController te = Client.TextEditController;
            _UnderlineCommand.Info.SetValue(te.Underline);
        }
        private void Controller_FillColorChanged(object sender, EventArgs e)
        {
            TextEditController te = Client.TextEditController;
            _FillColorCommand.Info.SetValue(te.FillColor);
        }
        /// <summary>
        /// Spreads one alignment value over three check commands so that at most one is checked.
        /// Near checks Align Left and clears the other two, Center checks Align Center, and Far
        /// checks Align Right.
        /// </summary>
        private void Controller_HorizontalAlignmentChanged(object sender, EventArgs e)
        {
            StringAlignment a = Client.TextEditController.HorizontalAlignment;
            _AlignHorizontalLeftCommand.Info.SetValue(a == StringAlignment.Near);
            _AlignHorizontalCenterCommand.Info.SetValue(a == StringAlignment.Center);
            _AlignHorizontalRightCommand.Info.SetValue(a == StringAlignment.Far);
        }
        private void Controller_NumberedListChanged(object sender, EventArgs e)
        {
        }
        private void Controller_FontColorChanged(object sender, EventArgs e)
        {
            TextEditController te = Client.TextEditController;
            _FontColorCommand.Info.SetValue(te.FontColor);
        }
        /// <summary>
        /// Works like the horizontal case: Near checks top, Center checks middle and Far checks
        /// bottom.
        /// </summary>
        private void Controller_VerticalAlignmentChanged(object sender, EventArgs e)
        {
            StringAlignment a = Client.TextEditController.VerticalAlignment;
            _AlignVerticalTopCommand.Info.SetValue(a == StringAlignment.Near);
            _AlignVerticalMiddleCommand.Info.SetValue(a == StringAlignment.Center);
            _AlignVerticalBottomCommand.Info.SetValue(a == StringAlignment.Far);
        }
        private void Controller_BorderColorChanged(object sender, EventArgs e)
        {
            TextEditController te = Client.TextEditController;
            _BorderColorCommand.Info.SetValue(te.BorderColor);
        }
        /// <summary>
        /// Uses invariant formatting so the text matches an entry of _BorderWidthsValues whatever
        /// the user's locale. 0.5f becomes "0.5", and -1f becomes "-1", which is the "None" entry.
        /// </summary>
        private void Controller_BorderWidthChanged(object sender, EventArgs e)
        {
            TextEditController te = Client.TextEditController;
            _BorderWidthCommand.Info.SetValue(te.BorderWidth.ToString(CultureInfo.InvariantCulture));
        }
        #endregion

        #region Handlers for commands update the TextEditController
        /// <summary>
        /// The font list value is passed to the controller as its string form.
        /// </summary>
        private void FontNameCommand_ValueChanged(object sender, EventArgs e)
        {
            TextEditController te = Client.TextEditController;
            te.FontFamilyName = _FontNameCommand.Info.Value.ToString();
        }
        /// <summary>
        /// Parses with the current culture. Text that does not parse, such as "abc" typed into the
        /// drop-down, is swallowed by the empty catch, and the controller keeps its previous size.
        /// </summary>
        private void FontSizeCommand_ValueChanged(object sender, EventArgs e)
        {
            TextEditController te = Client.TextEditController;
            try
            {
                te.FontSize = float.Parse(_FontSizeCommand.Info.Value.ToString());
            }
            catch
            {}
        }
        /// <summary>
        /// The bool cast requires the check command to hold a bool value. Italic, underline and the
        /// list handlers follow the same pattern.
        /// </summary>
        private void BoldCommand_ValueChanged(object sender, EventArgs e)
        {
            TextEditController te = Client.TextEditController;
            te.Bold = (bool)_BoldCommand.Info.Value;
        }
        private void ItalicCommand_ValueChanged(object sender, EventArgs e)
        {
            TextEditController te = Client.TextEditController;
            te.Italic = (bool)_ItalicCommand.Info.Value;
        }
        private void UnderlineCommand_ValueChanged(object sender, EventArgs e)
        {
            TextEditController te = Client.TextEditController;
            te.Underline = (bool)_UnderlineCommand.Info.Value;
        }
        /// <summary>
        /// Acts only when the button becomes checked. Unchecking it leaves the controller's
        /// alignment as it was. The same holds for the other five alignment handlers.
        /// </summary>
        private void AlignHorizontalLeftCommand_ValueChanged(object sender, EventArgs e)
        {
            TextEditController te = Client.TextEditController;
            if ((bool)_AlignHorizontalLeftCommand.Info.Value)
                te.HorizontalAlignment = StringAlignment.Near;
        }
        private void AlignHorizontalCenterCommand_ValueChanged(object sender, EventArgs e)
        {
            TextEditController te = Client.TextEditController;
            if ((bool)_AlignHorizontalCenterCommand.Info.Value)
                te.HorizontalAlignment = StringAlignment.Center;
        }
        private void AlignHorizontalRightCommand_ValueChanged(object sender, EventArgs e)
        {
            TextEditController te = Client.TextEditController;
            if ((bool)_AlignHorizontalRightCommand.Info.Value)
                te.HorizontalAlignment = StringAlignment.Far;
        }
        private void AlignVerticalTopCommand_ValueChanged(object sender, EventArgs e)
        {
            TextEditController te = Client.TextEditController;
            if ((bool)_AlignVerticalTopCommand.Info.Value)
                te.VerticalAlignment = StringAlignment.Near;
        }
        private void AlignVerticalMiddleCommand_ValueChanged(object sender, EventArgs e)
        {
            TextEditController te = Client.TextEditController;
            if ((bool)_AlignVerticalMiddleCommand.Info.Value)
                te.VerticalAlignment = StringAlignment.Center;
        }
        private void AlignVerticalBottomCommand_ValueChanged(object sender, EventArgs e)
        {
            TextEditController te = Client.TextEditController;
            if ((bool)_AlignVerticalBottomCommand.Info.Value)
                te.VerticalAlignment = StringAlignment.Far;
        }
        private void BulletedListCommand_ValueChanged(object sender, EventArgs e)
        {
            TextEditController tec = Client.TextEditController;
            tec.BulletedList = (bool)_BulletedListCommand.Info.Value;
        }
        private void NumberedListCommand_ValueChanged(object sender, EventArgs e)
        {
            TextEditController tec = Client.TextEditController;
            tec.NumberedList = (bool)_NumberedListCommand.Info.Value;
        }
        /// <summary>
        /// The cast requires the color command's value to be a Color. The fill and border color
        /// handlers depend on the same thing.
        /// </summary>
        private void FontColorCommand_ValueChanged(object sender, EventArgs e)
        {
            TextEditController tec = Client.TextEditController;
            tec.FontColor = (Color)_FontColorCommand.Info.Value;
        }
        private void FillColorCommand_ValueChanged(object sender, EventArgs e)
        {
            TextEditController tec = Client.TextEditController;
            tec.FillColor = (Color)_FillColorCommand.Info.Value;
        }
        private void BorderColorCommand_ValueChanged(object sender, EventArgs e)
        {
            TextEditController tec = Client.TextEditController;
            tec.BorderColor = (Color)_BorderColorCommand.Info.Value;
        }
        /// <summary>
        /// Parses the value string, not the display text, with the invariant culture. Choosing
        /// "Hairline" sends "0", which gives 0f, and "None" gives -1f. Unlike the font size
        /// handler, this one has no try/catch.
        /// </summary>
        private void BorderWidthCommand_ValueChanged(object sender, EventArgs e)
        {
            TextEditController tec = Client.TextEditController;
            tec.BorderWidth = float.Parse(_BorderWidthCommand.Info.Value.ToString(), CultureInfo.InvariantCulture);
        }
        #endregion
    }
}
