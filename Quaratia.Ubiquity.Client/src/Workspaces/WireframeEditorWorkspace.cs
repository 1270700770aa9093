/*
 * Hosts a diagram editor control as a workspace for pages, references and templates, and wires its
 * events to the client's menus, property sheet, status bar and undo stack. The constructor creates
 * named commands whose info objects raise ValueChanged into handlers here, then builds main and
 * context menus that look those commands up by name, so commands must exist before menus. When the
 * client is bound, the workspace subscribes to client events and to the shared text edit
 * controller. Selection changes flow from the editor into a property table that sets the
 * controller's displayed text and shape values, and controller changes flow back as undoable edits
 * on every selected object. Command enabled states are recomputed from a selection count in which
 * a group counts as one.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Imaging;
using System.Diagnostics;
using System.Windows.Forms;
using System.Web;

using Quaratia.Ubiquity;
using Quaratia.Ubiquity.Component;
using Quaratia.Ubiquity.Client.Common;
using Quaratia.Ubiquity.Client.Common.DiagramEditor;
using Quaratia.Ubiquity.Component.Commands;
using Quaratia.Ubiquity.Component.Dialogs;
using Quaratia.Ubiquity.Drawing;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.Edit;
using Quaratia.Ubiquity.DocumentModel.Objects;

using Menu = Quaratia.Ubiquity.Component.Menu;
using MenuItem = Quaratia.Ubiquity.Component.MenuItem;
using ContextMenu = Quaratia.Ubiquity.Component.ContextMenu;

namespace Quaratia.Ubiquity.Client.Workspaces
{
	/// <summary>
	/// The base WorkspaceBase supplies the Resources that hold the commands and menus built below,
	/// and the Client used for context menus, the property sheet, the status bar and the undo
	/// stack.
	/// </summary>
	public class WireframeEditorWorkspace : Quaratia.Ubiquity.Component.WorkspaceBase
	{
		/// <summary>
		/// Each menu is described by three parallel arrays: display names, command names looked up
		/// in Resources.Commands, and icon indices. Entry i of each array describes the same item,
		/// so adding or removing an item means editing all three arrays at the same position.
		/// </summary>
		private static string[] _WIREFRAME_MENU_ITEM_NAMES = 
			new string[] { "&Grid", "&Print", "Show &Footnotes", "Mask &References", "Mask &Templates" };
		/// <summary>
		/// These names must match names registered in InitializeCommands, because the menu builders
		/// resolve each item through Resources.Commands.
		/// </summary>
		private static string[] _WIREFRAME_MENU_ITEM_COMMAND_NAMES =
			new string[] { "GridDialog", "PrintDialog", "ToggleFootnotes", "MaskReferences", "MaskTemplates" };
		/// <summary>
		/// Only the print item gets an icon here, and this array is read against BaseMenuImageList
		/// rather than the wireframe image list used by every other menu in this class.
		/// </summary>
		private static int[] _WIREFRAME_MENU_ITEM_ICON_INDICES =
			new int[] { (int)MenuImageListContainer.MenuIconIndex.NoIcon,
						(int)MenuImageListContainer.MenuIconIndex.Printer,
						(int)MenuImageListContainer.MenuIconIndex.NoIcon,
						(int)MenuImageListContainer.MenuIconIndex.NoIcon,
						(int)MenuImageListContainer.MenuIconIndex.NoIcon };

		private static string[] _ORDER_MENU_ITEM_NAMES =
			new string[] { "Bring to Fron&t", "Send to Bac&k", "Bring &Forward", "Send &Backward" };
		private static string[] _ORDER_MENU_ITEM_COMMAND_NAMES =
			new string[] { "BringToFront", "SendToBack", "BringForward", "SendBackward" };
		private static int[] _ORDER_MENU_ITEM_ICON_INDICES =
			new int[] { (int)MenuImageListContainer.MenuIconIndex.BringToFront,
						(int)MenuImageListContainer.MenuIconIndex.SendToBack,
						(int)MenuImageListContainer.MenuIconIndex.BringForward,
						(int)MenuImageListContainer.MenuIconIndex.SendBackward };

		private static string[] _GROUP_MENU_ITEM_NAMES =
			new string[] { "&Group", "&Ungroup" };
		private static string[] _GROUP_MENU_ITEM_COMMAND_NAMES =
			new string[] { "Group", "Ungroup" };
		private static int[] _GROUP_MENU_ITEM_ICON_INDICES =
			new int[] { (int)MenuImageListContainer.MenuIconIndex.Group,
						(int)MenuImageListContainer.MenuIconIndex.Ungroup, };
		
		/// <summary>
		/// The "-" entry is paired with an empty command name and NoIcon in the sibling arrays,
		/// which keeps all three arrays at seven entries; it sits between the three horizontal
		/// alignments and the three vertical ones.
		/// </summary>
		private static string[] _ALIGN_MENU_ITEM_NAMES =
			new string[] { "Align &Left", "Align &Center", "Align &Right",
							"-",
							"Align &Top", "Align &Middle", "Align &Bottom" };
		private static string[] _ALIGN_MENU_ITEM_COMMAND_NAMES =
			new string[] { "AlignHorzLeft", "AlignHorzMiddle", "AlignHorzRight",
							"",
							"AlignVertTop", "AlignVertMiddle", "AlignVertBottom" };
		private static int[] _ALIGN_MENU_ITEM_ICON_INDICES =
			new int[] { (int)MenuImageListContainer.MenuIconIndex.AlignLeft,
						(int)MenuImageListContainer.MenuIconIndex.AlignHorzMiddle,
						(int)MenuImageListContainer.MenuIconIndex.AlignRight,
						(int)MenuImageListContainer.MenuIconIndex.NoIcon,
						(int)MenuImageListContainer.MenuIconIndex.AlignUp,
						(int)MenuImageListContainer.MenuIconIndex.AlignVertMiddle,
						(int)MenuImageListContainer.MenuIconIndex.AlignDown};

		private static string[] _DISTRIBUTE_MENU_ITEM_NAMES =
			new string[] { "Distribute &Horizontally", "Distribute &Vertically" };
		private static string[] _DISTRIBUTE_MENU_ITEM_COMMAND_NAMES =
			new string[] { "DistributeHorizontally", "DistributeVertically" };
		private static int[] _DISTRIBUTE_MENU_ITEM_ICON_INDICES =
			new int[] { (int)MenuImageListContainer.MenuIconIndex.Distribute,
						(int)MenuImageListContainer.MenuIconIndex.DistributeVert };

		/// <summary>
		/// The object context menu starts with the diagram clipboard commands, then the annotation
		/// and link commands; InitializeMenus appends the grouping, order, align and distribute
		/// submenus after these entries.
		/// </summary>
		private static string[] _DIAGRAM_OBJECT_ITEM_NAMES =
			new string[] { "Cu&t", "&Copy", "&Paste", "-", 
							"Add &Annotation", "&Remove Annotation", "Add &Link", "Remove Lin&k", "-" };
		private static string[] _DIAGRAM_OBJECT_ITEM_COMMAND_NAMES =
			new string[] { "DiagramObjectCut", "DiagramObjectCopy", "DiagramObjectPaste", "", 
							"AddAnnotation", "RemoveAnnotation", "AddLink", "RemoveLink", "" };
		private static int[] _DIAGRAM_OBJECT_MENU_ITEM_ICON_INDICES =
			new int[] { (int)MenuImageListContainer.MenuIconIndex.Cut,
						(int)MenuImageListContainer.MenuIconIndex.Copy,
						(int)MenuImageListContainer.MenuIconIndex.Paste,
						(int)MenuImageListContainer.MenuIconIndex.NoIcon,
						(int)MenuImageListContainer.MenuIconIndex.AddAnn,
						(int)MenuImageListContainer.MenuIconIndex.NoIcon,
						(int)MenuImageListContainer.MenuIconIndex.AddLink,
						(int)MenuImageListContainer.MenuIconIndex.NoIcon,
						(int)MenuImageListContainer.MenuIconIndex.NoIcon };
		
		/// <summary>
		/// The main Object menu repeats the annotation and link entries of the context menu without
		/// the clipboard items, and gets the same four submenus appended.
		/// </summary>
		private static string[] _MAIN_DIAGRAM_OBJECT_ITEM_NAMES =
			new string[] { "Add &Annotation", "&Remove Annotation", "Add &Link", "Remove Lin&k", "-" };
		private static string[] _MAIN_DIAGRAM_OBJECT_ITEM_COMMAND_NAMES =
			new string[] { "AddAnnotation", "RemoveAnnotation", "AddLink", "RemoveLink", "" };
		private static int[] _MAIN_DIAGRAM_OBJECT_MENU_ITEM_ICON_INDICES =
			new int[] { (int)MenuImageListContainer.MenuIconIndex.AddAnn,
						(int)MenuImageListContainer.MenuIconIndex.NoIcon,
						(int)MenuImageListContainer.MenuIconIndex.AddLink,
						(int)MenuImageListContainer.MenuIconIndex.NoIcon,
						(int)MenuImageListContainer.MenuIconIndex.NoIcon };

		/// <summary>
		/// These entries act on the inline rich text box rather than on diagram objects, and are
		/// shown from RichTextEditor_MouseUp on a right click inside that box.
		/// </summary>
		private static string[] _RICH_TEXT_EDIT_ITEM_NAMES =
			new string[] { "Cu&t", "&Copy", "&Paste" };
		private static string[] _RICH_TEXT_EDIT_ITEM_COMMAND_NAMES =
			new string[] { "RichTextCut", "RichTextCopy", "RichTextPaste" };
		private static int[] _RICH_TEXT_EDIT_ITEM_ICON_INDICES =
			new int[] { (int)MenuImageListContainer.MenuIconIndex.Cut,
						(int)MenuImageListContainer.MenuIconIndex.Copy,
						(int)MenuImageListContainer.MenuIconIndex.Paste };

		/// <summary>
		/// Offered by a right click on empty canvas, where pasting is the only action listed.
		/// </summary>
		private static string[] _DIAGRAM_EDIT_ITEM_NAMES =
			new string[] { "&Paste" };
		private static string[] _DIAGRAM_EDIT_ITEM_COMMAND_NAMES =
			new string[] { "DiagramObjectPaste" };
		private static int[] _DIAGRAM_MENU_ITEM_ICON_INDICES =
			new int[] { (int)MenuImageListContainer.MenuIconIndex.Paste };

		/// <summary>
		/// The single diagram editor control, docked to fill the workspace; nearly every command
		/// handler here forwards to it.
		/// </summary>
		private DiagramEditor _Editor;

		/// <summary>
		/// The page, reference or template being edited, kept so its NameChanged handler can be
		/// removed and reference sizes updated when the client switches to another object.
		/// </summary>
		private PageFragment _CurrentPage = null;
		/// <summary>
		/// The object under the last mouse action, or the sole selected object after a selection
		/// change; the annotation and link commands act on it, and null means no single object is
		/// targeted.
		/// </summary>
		private DiagramObject _CurrentDiagramObject = null;
		
		private DiagramObjectCollection _OldSelection = null;

		/// <summary>
		/// Lets OnEnter reset the main form's active control on the first entry only.
		/// </summary>
		private bool _FirstEnter = true;
		
		/// <summary>
		/// Order matters here: editor events are wired and the control added, then the commands are
		/// created, then the menus resolve those commands by name, and only after both can command
		/// states be read or set.
		/// </summary>
		public WireframeEditorWorkspace()
		{
			_Editor = new DiagramEditor();
			_Editor.BackColor = Color.White;
			_Editor.Dock = DockStyle.Fill;
			// Editor events feed the workspace: mouse actions and selection changes drive command
			// states and the property sheet, canvas edits go to the undo stack, and template
			// changes and pointer moves update the caption and the status bar.
			_Editor.DiagramObjectAction +=
				new DiagramObjectEventHandler(Editor_DiagramObjectAction);
			_Editor.CurrentEditorChanged +=
				new EventHandler(Editor_CurrentEditorChanged);
			_Editor.DragFinished +=
				new EventHandler(Editor_DragFinished);
			_Editor.SelectionChanged +=
				new EventHandler(Editor_SelectionChanged);
			_Editor.ReferencesRefreshRequested +=
				new EventHandler(_Editor_ReferencesRefreshRequested);
			_Editor.TextEditCapabilitiesChanged +=
				new EventHandler(Editor_TextEditCapabilitiesChanged);
			_Editor.CanvasMouseMove +=
				new CanvasMouseEventHandler(Editor_CanvasMouseMove);
			_Editor.ActiveTemplateChanged +=
				new EventHandler(Editor_ActiveTemplateChanged);
			_Editor.DiagramEdit +=
				new DocumentEditEventHandler(Editor_DiagramEdit);

			Controls.Add(_Editor);

			// upon construction of the workspace we need to create the menu
			// strip that goes at the top of this workspace. 
			// The menu strip will have multiple menu items under it.
			// Some of the menu items will have sub-items.
			// The menus will be groups of commands. They will get their event
			// handling and execution code through the component they belong to.
			// This current component is the WireframeEditorWorkspace component,
			// so we will set up the menus here.
			InitializeCommands();
			InitializeMenus();

			// Page setup, zoom, print preview and print are enabled once here, independent of the
			// selection; UpdateObjectsCommands never changes them.
			Resources.GetCommandFromName("PageSetupDialog").Enabled = true;
			Resources.GetCommandFromName(@"ZoomDialog").Enabled = true;
			Resources.GetCommandFromName(@"PrintPreviewDialog").Enabled = true;
			Resources.GetCommandFromName(@"PrintDialog").Enabled = true;
			// The three check commands start from the editor's current flags, so their checked
			// state matches what the canvas shows before the user first toggles them.
			Resources.GetCommandFromName(@"ToggleFootnotes").Info.SetValue(_Editor.ShowFootnotes);
			Resources.GetCommandFromName(@"MaskReferences").Info.SetValue(_Editor.MaskReferences);
			Resources.GetCommandFromName(@"MaskTemplates").Info.SetValue(_Editor.MaskTemplates);

			// there are commands to be updated for the object menu
			// this is an initialize call
			UpdateObjectsCommands();
		}


		/// <summary>
		/// The focus, leave and enter overrides write trace lines through Debug.WriteLine, which is
		/// kept only in builds with the DEBUG symbol defined, and otherwise keep the base
		/// behaviour.
		/// </summary>
		protected override void OnGotFocus(EventArgs e)
		{
			System.Diagnostics.Debug.WriteLine(@"workspacefocus");
			base.OnGotFocus (e);
		}

		protected override void OnLostFocus(EventArgs e)
		{
			System.Diagnostics.Debug.WriteLine(@"workspacelostfocus");
			base.OnLostFocus (e);
		}

		

		protected override void OnLeave(EventArgs e)
		{
			System.Diagnostics.Debug.WriteLine(@"workspaceleave");
			base.OnLeave (e);
		}

		protected override void OnEnter(EventArgs e)
		{
			System.Diagnostics.Debug.WriteLine(@"workspaceenter");
			base.OnEnter (e);

			// The flag is cleared after the first entry, so later entries leave the form's active
			// control as it is.
			if(_FirstEnter)
			{
				// clear the active control of the main form
				// so that menu shortcuts work properly
				Client.Form.ActiveControl = null;
				_FirstEnter = false;
			}
		}







		/// <summary>
		/// We must define all of the commands that we will be 
		/// using in this workspace.
		/// </summary>
		private void InitializeCommands()
		{
			// Setup the commands that this component supports
			string[] commandNames = new String[]
			{
				// name the new command objects

				// Library
				"PageSetupDialog",
				"GridDialog",
			
				"ZoomDialog",
				"PrintPreviewDialog",
				"PrintDialog",

				// Wireframe
				"AddAnnotation",
				"AddLink",
				"RemoveAnnotation",
				"RemoveLink",


				"RichTextCut",
				"RichTextCopy",
				"RichTextPaste",
			
				"DiagramObjectCut",
				"DiagramObjectCopy",
				"DiagramObjectPaste",

				// Link Experiment
				"LinkRichText",

				// Ordering
				"BringToFront",
				"SendToBack",
				"BringForward",
				"SendBackward",

				// Grouping
				"Group",
				"Ungroup",

				// Align
				"Align",
				"AlignHorzLeft",
				"AlignHorzMiddle",
				"AlignHorzRight",
				"AlignVertTop",
				"AlignVertMiddle",
				"AlignVertBottom",

				//Diagram
				"ToggleFootnotes",
				"DistributeHorizontally",
				"DistributeVertically",

				//Library maintain
				"MaskReferences", 
				"MaskTemplates",

			};

			// Define the action implementation for each command
			EventHandler[] handlers = new EventHandler[]
			{
				//Library
				new EventHandler(OpenPageSetupDialog),
				new EventHandler(OpenGridDialog),
				new EventHandler(OpenZoomDialog),
				new EventHandler(OpenPrintPreviewDialog),
				new EventHandler(OpenPrintDialog),

				// Wireframe
				new EventHandler(DiagramObject_AddAnnotation),
				new EventHandler(DiagramObject_AddLink),
				new EventHandler(DiagramObject_RemoveAnnotation),
				new EventHandler(DiagramObject_RemoveLink),
				new EventHandler(RichTextEditor_Cut),
				new EventHandler(RichTextEditor_Copy),
				new EventHandler(RichTextEditor_Paste),
			
				new EventHandler(DiagramObject_Cut),
				new EventHandler(DiagramObject_Copy),
				new EventHandler(DiagramObject_Paste),

				// Link Experiment
				new EventHandler(RichTextEditor_Link),

				new EventHandler(DiagramObject_BringToFront),
				new EventHandler(DiagramObject_SendToBack),
				new EventHandler(DiagramObject_BringForward),
				new EventHandler(DiagramObject_SendBackward),

				new EventHandler(DiagramObject_Group),
				new EventHandler(DiagramObject_Ungroup),

				new EventHandler(DiagramObject_Align),
				new EventHandler(DiagramObject_AlignHorzLeft),
				new EventHandler(DiagramObject_AlignHorzMiddle),
				new EventHandler(DiagramObject_AlignHorzRight),
				new EventHandler(DiagramObject_AlignVertTop),
				new EventHandler(DiagramObject_AlignVertMiddle),
				new EventHandler(DiagramObject_AlignVertBottom),

				new EventHandler(this.Diagram_ToggleFootnotes),
				new EventHandler(this.DiagramObject_DistributeHorizontally),
				new EventHandler(this.DiagramObject_DistributeVertically),
				new EventHandler(Diagram_ToggleMaskReferences),
				new EventHandler(Diagram_ToggleMaskTemplates),
			};

			// define the info that goes with each command;
			// this controls the actual display of the command in context
			CommandInfo[] commandInfo = new CommandInfo[]
			{
				//Library
				new ButtonCommandInfo(),
				new ButtonCommandInfo(),
				new ButtonCommandInfo(),
				new ButtonCommandInfo(),
				new ButtonCommandInfo(),

				// Wireframe
				new ButtonCommandInfo(),
				new ButtonCommandInfo(),
				new ButtonCommandInfo(),
				new ButtonCommandInfo(),
				new ButtonCommandInfo(),
				new ButtonCommandInfo(),
				new ButtonCommandInfo(),

				new ButtonCommandInfo(),
				new ButtonCommandInfo(),
				new ButtonCommandInfo(),

				// Link Experiment
				new ButtonCommandInfo(),

				// Ordering
				new ButtonCommandInfo(),
				new ButtonCommandInfo(),
				new ButtonCommandInfo(),
				new ButtonCommandInfo(),

				// Grouping
				new ButtonCommandInfo(),
				new ButtonCommandInfo(),

				//Align
				new ButtonCommandInfo(),
				new ButtonCommandInfo(),
				new ButtonCommandInfo(),
				new ButtonCommandInfo(),
				new ButtonCommandInfo(),
				new ButtonCommandInfo(),
				new ButtonCommandInfo(),

				//Diagram
				new CheckCommandInfo(),
				new ButtonCommandInfo(),
				new ButtonCommandInfo(),
				new CheckCommandInfo(),
				new CheckCommandInfo(),
			};

			// subscribe to each commands implementation event
			for(int i = 0; i < handlers.Length; i++)
			{
				// The names, handlers and infos are parallel by index, 34 entries each, and this
				// loop runs over handlers.Length, so an entry added to one array but not the
				// others would wire the wrong handler or run past the end of commandInfo. A
				// command runs when its info raises ValueChanged; for the three CheckCommandInfo
				// toggles, the handler reads the new bool from the info passed as sender.
				commandInfo[i].ValueChanged += handlers[i];
			}

			// add newly created commands to the list of available commands
			this.Resources.AddCommands(Command.CreateCommands(commandNames, commandInfo));

		}

		/// <summary>
		/// This is the third thing we do when creating a new workspace;
		/// It creates the menus and sets them up with the new commands defined above;
		/// Note that the menus are still just data structures; there is no UI component
		/// to them at this point.
		/// Note also that there are two main things we are doing here: implementing the
		/// main menu display (AppMenu), and implementing the context menu display (ContextMenu)
		/// Conceptually, they are the same, they are both just menus over a common data
		/// structure. However, the same menu needs to be used for both purposes. To do this, 
		/// we have two menu strucures that both go over the same data structure.
		/// </summary>
		private void InitializeMenus()
		{
			// The main Wireframe menu is built from the first set of parallel arrays and
			// registered at once.
			Menu wireframeMenu = Menu.CreateMenu(@"&Wireframe", 3, _WIREFRAME_MENU_ITEM_NAMES, 
													Resources.Commands, _WIREFRAME_MENU_ITEM_COMMAND_NAMES,
													ImageListContainer.BaseMenuImageList, _WIREFRAME_MENU_ITEM_ICON_INDICES);
			Resources.AddMenu(wireframeMenu);
			// The Object menu is built here but registered only after its four submenus have been
			// appended, near the end of this method.
			Menu objectMenu = Menu.CreateMenu(@"&Object", 4, _MAIN_DIAGRAM_OBJECT_ITEM_NAMES,
													Resources.Commands, _MAIN_DIAGRAM_OBJECT_ITEM_COMMAND_NAMES,
													ImageListContainer.WireframeMenuImageList, _MAIN_DIAGRAM_OBJECT_MENU_ITEM_ICON_INDICES);
			Menu groupingMenu = Menu.CreateMenu(@"&Grouping", _GROUP_MENU_ITEM_NAMES, 
													Resources.Commands, _GROUP_MENU_ITEM_COMMAND_NAMES,
													ImageListContainer.WireframeMenuImageList, _GROUP_MENU_ITEM_ICON_INDICES);
			Resources.AddMenu(groupingMenu);
			// Each submenu is registered as a menu of its own but hidden from the main menu bar,
			// so it shows up only nested under Object and inside the object context menu.
			groupingMenu.ShowInMainMenu = false;

			Menu orderingMenu = Menu.CreateMenu(@"&Order", _ORDER_MENU_ITEM_NAMES, 
													Resources.Commands, _ORDER_MENU_ITEM_COMMAND_NAMES,
													ImageListContainer.WireframeMenuImageList, _ORDER_MENU_ITEM_ICON_INDICES);
			Resources.AddMenu(orderingMenu);
			orderingMenu.ShowInMainMenu = false;

			Menu alignMenu = Menu.CreateMenu(@"Al&ign", _ALIGN_MENU_ITEM_NAMES, 
											Resources.Commands, _ALIGN_MENU_ITEM_COMMAND_NAMES,
											ImageListContainer.WireframeMenuImageList, _ALIGN_MENU_ITEM_ICON_INDICES);
			Resources.AddMenu(alignMenu);
			alignMenu.ShowInMainMenu = false;

			Menu distribiuteMenu = Menu.CreateMenu(@"&Distribute", _DISTRIBUTE_MENU_ITEM_NAMES,
											Resources.Commands, _DISTRIBUTE_MENU_ITEM_COMMAND_NAMES,
											ImageListContainer.WireframeMenuImageList, _DISTRIBUTE_MENU_ITEM_ICON_INDICES);
			Resources.AddMenu(distribiuteMenu);
			distribiuteMenu.ShowInMainMenu = false;

			// The same submenu instances are appended to both the Object menu and the object
			// context menu, so their items stay bound to the same commands in both places.
			objectMenu.AddMenuItem(groupingMenu);
			objectMenu.AddMenuItem(orderingMenu);
			objectMenu.AddMenuItem(alignMenu);
			objectMenu.AddMenuItem(distribiuteMenu);

			Resources.AddMenu(objectMenu);

			// Context menus are registered under names, and Editor_DiagramObjectAction and
			// RichTextEditor_MouseUp open them by these exact strings, so renaming one here
			// requires changing the matching call.
			ContextMenu diagramObjectContextMenu = ContextMenu.CreateContextMenu(@"Objects",
													_DIAGRAM_OBJECT_ITEM_NAMES, Resources.Commands, _DIAGRAM_OBJECT_ITEM_COMMAND_NAMES,
													ImageListContainer.WireframeMenuImageList, _DIAGRAM_OBJECT_MENU_ITEM_ICON_INDICES);
			Resources.AddContextMenu(diagramObjectContextMenu);
			diagramObjectContextMenu.AddMenuItem(groupingMenu);
			diagramObjectContextMenu.AddMenuItem(orderingMenu);
			diagramObjectContextMenu.AddMenuItem(alignMenu);
			diagramObjectContextMenu.AddMenuItem(distribiuteMenu);
			
			ContextMenu richTextContextMenu = ContextMenu.CreateContextMenu(@"RichTextEditor",
													_RICH_TEXT_EDIT_ITEM_NAMES, Resources.Commands, _RICH_TEXT_EDIT_ITEM_COMMAND_NAMES,
													ImageListContainer.WireframeMenuImageList, _RICH_TEXT_EDIT_ITEM_ICON_INDICES);
			Resources.AddContextMenu(richTextContextMenu);

			ContextMenu diagramContextMenu = ContextMenu.CreateContextMenu(@"Diagram", 
													_DIAGRAM_EDIT_ITEM_NAMES, Resources.Commands, _DIAGRAM_EDIT_ITEM_COMMAND_NAMES,
													ImageListContainer.WireframeMenuImageList, _DIAGRAM_MENU_ITEM_ICON_INDICES);
			Resources.AddContextMenu(diagramContextMenu);
		}

		/// <summary>
		/// Client events and the shared text edit controller are bound here rather than in the
		/// constructor, because these steps use Client; the controller handed to the editor is the
		/// same one whose change events BindTextControllerEvents subscribes to.
		/// </summary>
		protected override void OnClientBound(EventArgs e)
		{
			Client.OuterObjectChanged += new EventHandler(Client_OuterObjectChanged);
			Client.WorkspaceFocused += new EventHandler(Client_WorkspaceFocused);
			Client.ClearEditorsRequested += new EventHandler(Client_ClearEditorsRequested);
			Client.BeforeDialogShown += new EventHandler(Client_BeforeDialogShown);
			Client.AfterDialogShown += new EventHandler(Client_AfterDialogShown);
			_Editor.TextEditController = Client.TextEditController;

			BindTextControllerEvents();
			base.OnClientBound (e);
		}

		/// <summary>
		/// Builds the title from the outer object's type: a page shows its name and its active
		/// template or None, a reference or a template shows only its name, and any other object
		/// gives an empty string.
		/// </summary>
		public override string Caption
		{
			get
			{
				string captionStr = "";
				if (Client.OuterObject is Page)
				{
					Page page = (Page)Client.OuterObject;
					captionStr = "Page: " + page.Name;
					if (page.Diagram.ActiveTemplate != null && !String.IsNullOrEmpty(page.Diagram.ActiveTemplate.Name))
						captionStr += "          Applied Template: " + page.Diagram.ActiveTemplate.Name;
					else
						captionStr += "          Applied Template: None";
				}
				else if (Client.OuterObject is Reference)
				{
					Reference reference = (Reference)Client.OuterObject;
					captionStr = "Reference: " + reference.Name;
				}
				else if (Client.OuterObject is Template)
				{
					Template template = (Template)Client.OuterObject;
					captionStr = "Template: " + template.Name;
				}

				return captionStr;
			}
		}

		public override string[] EditorTypeNames
		{
			get
			{
				// The three type names this workspace declares it can edit, one each for pages,
				// references and templates, matching the three branches of Caption.
				return new string[3] { @"Quaratia:Page", @"Quaratia:Reference", @"Quaratia:Template" };
			}
		}

		private void Client_WorkspaceFocused(object sender, EventArgs e)
		{
		}
		
		/// <summary>
		/// Runs when the client switches objects. The previous object is cleaned up first: a
		/// reference has its object sizes updated, and the NameChanged handler is removed, which
		/// works with a fresh delegate because delegates compare equal by target and method. A null
		/// outer object empties the editor, while an editable one becomes the current page, its
		/// diagram goes into the editor and its renames drive the caption.
		/// </summary>
		public void Client_OuterObjectChanged(object sender, EventArgs ea)
		{
			if(_CurrentPage is Reference)
				ReferenceDiagramObject.UpdateSizes((Reference) _CurrentPage);

			if(_CurrentPage != null)
				_CurrentPage.NameChanged -= new EventHandler(CurrentPage_NameChanged);

			if(Client.OuterObject == null)
			{
				_Editor.Diagram = null;
				OnCaptionChanged(ea);
			}
			else if(CanEditObject(Client.OuterObject))
			{
				_CurrentPage = (PageFragment)Client.OuterObject;
				_Editor.Diagram = _CurrentPage.Diagram;
				_CurrentPage.NameChanged += new EventHandler(CurrentPage_NameChanged);

				OnCaptionChanged(ea);
			}
		}

        
		private void Client_BeforeDialogShown(object sender, EventArgs e)
		{
		}
		
		private void Client_AfterDialogShown(object sender, EventArgs e)
		{
		}
		
		private void OpenPageSetupDialog(object sender, EventArgs e)
		{
		}

		/// <summary>
		/// The editor's grid style, size and snap setting are copied into the dialog and written
		/// back only on OK, so cancelling leaves the grid as it was.
		/// </summary>
		private void OpenGridDialog(object sender, EventArgs e)
		{
			WireframeEditorGridDialog dialog = new WireframeEditorGridDialog();
			dialog.GridStyle = _Editor.GridStyle;
			dialog.GridSize = _Editor.GridSize;
			dialog.Snap = _Editor.SnapToGrid;
			if(dialog.ShowDialog () == DialogResult.OK)
			{
				_Editor.GridStyle = dialog.GridStyle;
				_Editor.GridSize = dialog.GridSize;
				_Editor.SnapToGrid = dialog.Snap;
			}
		}

		private void OpenZoomDialog(object sender, EventArgs e)
		{
		}

		private void OpenPrintPreviewDialog(object sender, EventArgs e)
		{
		}

		/// <summary>
		/// The print dialog receives the current page's whole diagram; the selection plays no part.
		/// </summary>
		private void OpenPrintDialog(object sender, EventArgs e)
		{
			// open the common print diagram dialog
			PrintDiagramDialog dialog = new PrintDiagramDialog();
            dialog.Diagram = _CurrentPage.Diagram;
			dialog.ShowDialog();
		}


		/// <summary>
		/// For the selected objects, count the groups and objects separately
		/// the total count should equal the count of objects in the selected objects collection
		/// This method can be used to determine if the group or ungroup commands are available
		/// </summary>
		/// <returns></returns>
		private int CountObjectsOrGroupsSelected()
		{
			// Counts selection units: each ungrouped object counts one, and each group counts once
			// however many of its members are selected. The group key is the last element of the
			// object's ObjectsToGroupId list, and the list of seen keys stops double counting. For
			// example, A and B in one group plus ungrouped C give 2, while selecting only A and B
			// gives 1.
			int objectCount = 0;
			ArrayList alreadyCountedID = new ArrayList();
			ArrayList objectGroup;
			Guid groupID;
			foreach(DiagramObject dObj in _Editor.SelectedObjects)
			{
				// An object with no entry, or an entry that is not an ArrayList, is treated as
				// ungrouped and counted on its own.
				objectGroup = _Editor.Diagram.ObjectsToGroupId[dObj] as ArrayList;
				if(objectGroup != null)
				{
					// we have encountered the assigned group where dObj is in it
					// if this groupId (left out of ArrayList object) has not
					// been counted already, count it
					groupID = (Guid) objectGroup[objectGroup.Count - 1];
					if(!alreadyCountedID.Contains(groupID))
					{
						objectCount++;
						alreadyCountedID.Add(groupID);
					}

				}
				else
				{
					objectCount++;
				}
			}
			return objectCount;
		}

		/// <summary>
		/// Recomputes command states after each selection, grouping, annotation or link change,
		/// using the unit count above. Ordering needs at least one unit, alignment and grouping at
		/// least two, and distribution at least three.
		/// </summary>
		private void UpdateObjectsCommands()
		{
			// this first statement determines if any objects on the page are selected
			int selectedObjectOrGroupCount = CountObjectsOrGroupsSelected();
			// The Allow flags are set only once a client is bound, since the constructor calls
			// this method before OnClientBound runs.
			if(Client != null)
			{
				AllowCutCopy = (selectedObjectOrGroupCount > 0);
				AllowDelete = (selectedObjectOrGroupCount > 0);
				AllowSelectAll = true;
				AllowPaste = true;
			}

			// With a targeted object, Ungroup follows whether that object has a group entry, and
			// the annotation and link commands come in opposite pairs from its state, so exactly
			// one of Add and Remove is enabled for each.
			if( _CurrentDiagramObject != null)
			{
				Resources.GetCommandFromName(@"Group").Enabled = (selectedObjectOrGroupCount > 1);
				Resources.GetCommandFromName(@"Ungroup").Enabled = 
					(_Editor.Diagram.ObjectsToGroupId[_CurrentDiagramObject] != null);

				Resources.GetCommandFromName(@"AddAnnotation").Enabled = 
					((_CurrentDiagramObject.Annotation == null));

				Resources.GetCommandFromName(@"RemoveAnnotation").Enabled = 
					((_CurrentDiagramObject.Annotation != null));

				Resources.GetCommandFromName(@"AddLink").Enabled = 
					(!_CurrentDiagramObject.HasLinks(false));

				Resources.GetCommandFromName(@"RemoveLink").Enabled = 
					(_CurrentDiagramObject.HasLinks(false));

				Resources.GetCommandFromName(@"BringToFront").Enabled = 
					(selectedObjectOrGroupCount > 0);

				Resources.GetCommandFromName(@"SendToBack").Enabled = 
					(selectedObjectOrGroupCount > 0);

				Resources.GetCommandFromName(@"BringForward").Enabled = 
					(selectedObjectOrGroupCount > 0);

				Resources.GetCommandFromName(@"SendBackward").Enabled = 
					(selectedObjectOrGroupCount > 0);

				Resources.GetCommandFromName(@"AlignHorzLeft").Enabled = 
					(selectedObjectOrGroupCount > 1);

				Resources.GetCommandFromName(@"AlignHorzMiddle").Enabled = 
					(selectedObjectOrGroupCount > 1);

				Resources.GetCommandFromName(@"AlignHorzRight").Enabled = 
					(selectedObjectOrGroupCount > 1);

				Resources.GetCommandFromName(@"AlignVertTop").Enabled = 
					(selectedObjectOrGroupCount > 1);
				
				Resources.GetCommandFromName(@"AlignVertMiddle").Enabled = 
					(selectedObjectOrGroupCount > 1);

				Resources.GetCommandFromName(@"AlignVertBottom").Enabled = 
					(selectedObjectOrGroupCount > 1);

				Resources.GetCommandFromName(@"DistributeHorizontally").Enabled = 
					(selectedObjectOrGroupCount > 2);

				Resources.GetCommandFromName(@"DistributeVertically").Enabled = 
					(selectedObjectOrGroupCount > 2);
			}
			else
			{
				// Without a targeted object, all annotation and link commands are off, and Ungroup
				// is on only when the selection counts as exactly one unit, for example one whole
				// group.
				Resources.GetCommandFromName(@"Group").Enabled = (selectedObjectOrGroupCount > 1);
				Resources.GetCommandFromName(@"Ungroup").Enabled = (selectedObjectOrGroupCount == 1);

				Resources.GetCommandFromName(@"AddAnnotation").Enabled = false;

				Resources.GetCommandFromName(@"RemoveAnnotation").Enabled = false;

				Resources.GetCommandFromName(@"AddLink").Enabled = false;

				Resources.GetCommandFromName(@"RemoveLink").Enabled = false;

				Resources.GetCommandFromName(@"BringToFront").Enabled = (selectedObjectOrGroupCount > 0);

				Resources.GetCommandFromName(@"SendToBack").Enabled = (selectedObjectOrGroupCount > 0);

				Resources.GetCommandFromName(@"BringForward").Enabled = (selectedObjectOrGroupCount > 0);

				Resources.GetCommandFromName(@"SendBackward").Enabled = (selectedObjectOrGroupCount > 0);

				Resources.GetCommandFromName(@"AlignHorzLeft").Enabled = (selectedObjectOrGroupCount > 1);

				Resources.GetCommandFromName(@"AlignHorzMiddle").Enabled = (selectedObjectOrGroupCount > 1);

				Resources.GetCommandFromName(@"AlignHorzRight").Enabled = (selectedObjectOrGroupCount > 1);

				Resources.GetCommandFromName(@"AlignVertTop").Enabled = (selectedObjectOrGroupCount > 1);
				
				Resources.GetCommandFromName(@"AlignVertMiddle").Enabled = (selectedObjectOrGroupCount > 1);

				Resources.GetCommandFromName(@"AlignVertBottom").Enabled = (selectedObjectOrGroupCount > 1);

				Resources.GetCommandFromName(@"DistributeHorizontally").Enabled = (selectedObjectOrGroupCount > 2);

				Resources.GetCommandFromName(@"DistributeVertically").Enabled = (selectedObjectOrGroupCount > 2);
			}
		}

		/// <summary>
		/// Fired by the editor on a mouse action. The object under the pointer, null for empty
		/// canvas, becomes the current object and the commands are refreshed before any context
		/// menu opens, so the menu shows states for that object. Afterwards the property sheet gets
		/// the object only when it is the sole selected object; a click on empty canvas or within a
		/// multiple selection clears the inner object.
		/// </summary>
		private void Editor_DiagramObjectAction(object sender, DiagramObjectEventArgs e)
		{
			_CurrentDiagramObject = e.DiagramObject;
			UpdateObjectsCommands();
			
			// A right click opens the Objects or the Diagram context menu depending on whether an
			// object was hit.
			if (e.MouseButtons == MouseButtons.Right)
			{
				if( _CurrentDiagramObject != null)
				{
					Client.ShowContextMenu(this, @"Objects", (PointF)e.Location);
				}
				else
				{
					Client.ShowContextMenu(this, @"Diagram", (PointF)e.Location);
				}
			}

			// if there is only one object and it is the object
			// that is selected on a single click, then we should update the Property Sheet
			// which responds to inner objects
			DiagramObjectCollection selectedObjects = _Editor.SelectedObjects;
			
			// may select empty space, in which case creating a DiagramObjectCollection of size 0
			if (e.DiagramObject != null && selectedObjects.Count == 1 && selectedObjects.Contains(e.DiagramObject))
				Client.SetInnerObject(e.DiagramObject);
			else
				Client.SetInnerObject(null);
		}

		private void Editor_CurrentEditorChanged(object sender, EventArgs e)
		{
			// Each time the editor switches its inline editor, a rich text box gets a MouseUp
			// handler, so right clicks inside it open the RichTextEditor context menu instead of
			// the diagram menus.
			ControlledRichTextBox richTextEditor = _Editor.CurrentEditor as ControlledRichTextBox;
			if (richTextEditor != null)
				richTextEditor.MouseUp += new MouseEventHandler(RichTextEditor_MouseUp);
		}

		private void Editor_DragFinished(object sender, EventArgs e)
		{
		}

		private void RichTextEditor_MouseUp(object sender, MouseEventArgs e)
		{
			if (e.Button == MouseButtons.Right)
			{
				RichTextBox richTextEditor = sender as RichTextBox;

				// The click point is converted from the text box's client coordinates to screen
				// coordinates with PointToScreen before the menu is shown.
				Client.ShowContextMenu(this, @"RichTextEditor", 
					richTextEditor.PointToScreen(new Point(e.X, e.Y )));
			}
		}

		private void DiagramObject_AddAnnotation(object sender, EventArgs e)
		{
			// Reference objects are refused with a message box before the editor is called.
			// Otherwise the annotation is added, the property sheet is refreshed with the same
			// object, and the commands are recomputed so Add turns off and Remove turns on.
			if(_CurrentDiagramObject is ReferenceDiagramObject)
			{
				System.Windows.Forms.MessageBox.Show("References cannot be annotated or linked.");
				return;
			}

			_Editor.AddAnnotation(_CurrentDiagramObject);
			Client.SetInnerObject(_CurrentDiagramObject);
			UpdateObjectsCommands();
		}

		private void DiagramObject_RemoveAnnotation(object sender, EventArgs e)
		{
			_Editor.RemoveAnnotation(_CurrentDiagramObject);
			Client.SetInnerObject(_CurrentDiagramObject);
			UpdateObjectsCommands();
		}

		private void DiagramObject_AddLink(object sender, EventArgs e)
		{
			if(_CurrentDiagramObject is ReferenceDiagramObject)
			{
				System.Windows.Forms.MessageBox.Show("References cannot be annotated or linked.");
				return;
			}

			// The link is added only when the object has none yet, matching the AddLink enable
			// rule, but the property sheet and commands are refreshed in both cases.
			if (!_CurrentDiagramObject.HasLinks(false))
				_Editor.AddLink(_CurrentDiagramObject);
			Client.SetInnerObject(_CurrentDiagramObject);
			UpdateObjectsCommands();
		}

		private void DiagramObject_RemoveLink(object sender, EventArgs e)
		{
			_Editor.RemoveLink(_CurrentDiagramObject);
			Client.SetInnerObject(_CurrentDiagramObject);
			UpdateObjectsCommands();
		}

		/// <summary>
		/// The four ordering handlers act on the editor's current selection, not on the current
		/// object.
		/// </summary>
		private void DiagramObject_BringToFront(object sender, EventArgs e)
		{
			_Editor.BringObjectsToFront();
		}

		private void DiagramObject_SendToBack(object sender, EventArgs e)
		{
			_Editor.SendObjectsToBack();
		}

		private void DiagramObject_BringForward(object sender, EventArgs e)
		{
			_Editor.BringForward();
		}

		private void DiagramObject_SendBackward(object sender, EventArgs e)
		{
			_Editor.SendBackward();
		}

		private void DiagramObject_Group(object sender, EventArgs e)
		{
			// Grouping changes the unit count, so the commands are recomputed right away; grouping
			// three objects turns a count of 3 into 1, which disables alignment and distribution.
			_Editor.Group();
			UpdateObjectsCommands();
		}

		private void DiagramObject_Ungroup(object sender, EventArgs e)
		{
			_Editor.UnGroup();
			UpdateObjectsCommands();
		}

		/// <summary>
		/// Opens the alignment dialog only with more than one selected object and returns without
		/// change when neither axis has an alignment. The first argument to AlignSelectedObjects is
		/// the vertical alignment and the second the horizontal one, the same order the single-axis
		/// handlers below use with None for the other axis.
		/// </summary>
		private void DiagramObject_Align(object sender, EventArgs e)
		{
			if (_Editor.SelectedObjects.Count > 1)
			{
				AlignObjectsDialog dialog = new AlignObjectsDialog();
				if (dialog.ShowDialog() == DialogResult.OK)
				{
					if (dialog.VerticalAlignment == ObjectAlignment.None && dialog.HorizontalAlignment == ObjectAlignment.None)
						return;
					_Editor.AlignSelectedObjects(dialog.VerticalAlignment, dialog.HorizontalAlignment);
				}
			}
		}

		/// <summary>
		/// These guards count raw selected objects rather than units as UpdateObjectsCommands does,
		/// so two members of one group pass here.
		/// </summary>
		private void DiagramObject_AlignHorzLeft(object sender, EventArgs e)
		{
			if( _Editor.SelectedObjects.Count > 1 )
				_Editor.AlignSelectedObjects( ObjectAlignment.None, ObjectAlignment.Left );
		}

		private void DiagramObject_AlignHorzMiddle(object sender, EventArgs e)
		{
			if( _Editor.SelectedObjects.Count > 1 )
				_Editor.AlignSelectedObjects( ObjectAlignment.None, ObjectAlignment.Middle );
		}

		private void DiagramObject_AlignHorzRight(object sender, EventArgs e)
		{
			if( _Editor.SelectedObjects.Count > 1 )
				_Editor.AlignSelectedObjects( ObjectAlignment.None, ObjectAlignment.Right );
		}

		private void DiagramObject_AlignVertTop(object sender, EventArgs e)
		{
			if( _Editor.SelectedObjects.Count > 1 )
				_Editor.AlignSelectedObjects( ObjectAlignment.Top, ObjectAlignment.None );
		}

		private void DiagramObject_AlignVertMiddle(object sender, EventArgs e)
		{
			if( _Editor.SelectedObjects.Count > 1 )
				_Editor.AlignSelectedObjects( ObjectAlignment.Middle, ObjectAlignment.None );
		}

		private void DiagramObject_AlignVertBottom(object sender, EventArgs e)
		{
			if( _Editor.SelectedObjects.Count > 1 )
				_Editor.AlignSelectedObjects( ObjectAlignment.Bottom, ObjectAlignment.None );
		}

		private void DiagramObject_DistributeHorizontally(object sender, EventArgs e)
		{
			// Distribution needs more than two selected objects, again counted without regard to
			// groups.
			if (_Editor.SelectedObjects.Count > 2)
				_Editor.DistributeSelectedObjects(ObjectDistribution.Horizontally);
		}

		private void DiagramObject_DistributeVertically(object sender, EventArgs e)
		{
			if (_Editor.SelectedObjects.Count > 2)
				_Editor.DistributeSelectedObjects(ObjectDistribution.Vertically);
		}

		private void DiagramObject_Cut(object sender, EventArgs e)
		{
			_Editor.Cut();
		}

		private void DiagramObject_Copy(object sender, EventArgs e)
		{
			_Editor.Copy();
		}

		private void DiagramObject_Paste(object sender, EventArgs e)
		{
			_Editor.Paste();
		}

		private void RichTextEditor_Cut(object sender, EventArgs e)
		{
			// The three rich text handlers work on the editor's current inline editor, and are
			// reached from the RichTextEditor context menu or from the Cut, Copy and Paste
			// overrides when that editor is a ControlledRichTextBox.
			ControlledRichTextBox richTextEditor = _Editor.CurrentEditor as ControlledRichTextBox;
			richTextEditor.Cut();
		}

		private void RichTextEditor_Copy(object sender, EventArgs e)
		{
			ControlledRichTextBox richTextEditor = _Editor.CurrentEditor as ControlledRichTextBox;
			richTextEditor.Copy();
		}

		private void RichTextEditor_Paste(object sender, EventArgs e)
		{
			ControlledRichTextBox richTextEditor = _Editor.CurrentEditor as ControlledRichTextBox;
			// Pasting requests the plain text clipboard format, then every tab in the whole box is
			// replaced by five spaces, so "a<tab>b" becomes "a     b"; assigning Text rewrites the
			// box's entire content, not only the pasted part.
			richTextEditor.Paste(DataFormats.GetFormat(DataFormats.Text));
			richTextEditor.Text = richTextEditor.Text.Replace("\t", @"     ");
		}

		private void RichTextEditor_Link(object sender, EventArgs e)
		{
			ControlledRichTextBox richTextEditor = _Editor.CurrentEditor as ControlledRichTextBox;
		}

		private void CurrentPage_NameChanged(object sender, EventArgs e)
		{
			// A rename updates the caption and re-sets the property sheet's inner object so it
			// shows current data, then the diagram's annotation and link list is rebuilt.
			OnCaptionChanged(EventArgs.Empty);
			Client.SetInnerObject(Client.InnerObject);

			// update will reset anything corrupt
			_Editor.Diagram.UpdateAnnLinkList();
		}
		
		/// <summary>
		/// Stores a value in the Hashtable.  If the value does not exist, then it is added to the Hashtable.
		/// If it does exist, then a check is made to see if the current object has the same value.  If it does,
		/// the hashtable is not modified, otherwise, a new empty object is added as the hashtable value for the
		/// specified key.
		/// </summary>
		private void UpdateObjectPropertyTable(DiagramObject obj, Hashtable t)
		{
			// The table is keyed by TextEditCapabilities flags and collects one value per property
			// across the selection. A fresh object() marks a property on which objects differ; a
			// plain object equals only itself, so once marked a key stays marked for the rest of
			// the loop. For example, Bold true and then Bold false stores the marker, which
			// SetTextProperties skips because it is not a bool.
			if (!t.ContainsKey(TextEditCapabilities.FontFamily))
				t[TextEditCapabilities.FontFamily] = obj.FontName;
			else
			{
				object val = t[TextEditCapabilities.FontFamily];
				if (!val.Equals(obj.FontName))
					t[TextEditCapabilities.FontFamily] = new object();
			}

			if (!t.ContainsKey(TextEditCapabilities.FontSize))
				t[TextEditCapabilities.FontSize] = obj.FontSize;
			else
			{
				object val = t[TextEditCapabilities.FontSize];
				if (!val.Equals(obj.FontSize))
					t[TextEditCapabilities.FontSize] = new object();
			}

			if (!t.ContainsKey(TextEditCapabilities.Bold))
				t[TextEditCapabilities.Bold] = obj.Bold;
			else
			{
				object val = t[TextEditCapabilities.Bold];
				if (!val.Equals(obj.Bold))
					t[TextEditCapabilities.Bold] = new object();
			}

			if (!t.ContainsKey(TextEditCapabilities.Italic))
				t[TextEditCapabilities.Italic] = obj.Italic;
			else
			{
				object val = t[TextEditCapabilities.Italic];
				if (!val.Equals(obj.Italic))
					t[TextEditCapabilities.Italic] = new object();
			}

			if (!t.ContainsKey(TextEditCapabilities.Underline))
				t[TextEditCapabilities.Underline] = obj.Underline;
			else
			{
				object val = t[TextEditCapabilities.Underline];
				if (!val.Equals(obj.Underline))
					t[TextEditCapabilities.Underline] = new object();
			}

			if (!t.ContainsKey(TextEditCapabilities.BorderColor))
				t[TextEditCapabilities.BorderColor] = obj.BorderColor;
			else
			{
				object val = t[TextEditCapabilities.BorderColor];
				if (!val.Equals(obj.BorderColor))
					t[TextEditCapabilities.BorderColor] = new object();
			}

			if (!t.ContainsKey(TextEditCapabilities.BorderWidth))
				t[TextEditCapabilities.BorderWidth] = obj.BorderWidth;
			else
			{
				object val = t[TextEditCapabilities.BorderWidth];
				if (!val.Equals(obj.BorderWidth))
					t[TextEditCapabilities.BorderWidth] = new object();
			}

			if (!t.ContainsKey(TextEditCapabilities.FillColor))
				t[TextEditCapabilities.FillColor] = obj.FillColor;
			else
			{
				object val = t[TextEditCapabilities.FillColor];
				if (!val.Equals(obj.FillColor))
					t[TextEditCapabilities.FillColor] = new object();
			}

			// The FontColor key holds the object's ForeColor; ContainsChanges and the controller
			// handler use the name ForeColor for the same value.
			if (!t.ContainsKey(TextEditCapabilities.FontColor))
				t[TextEditCapabilities.FontColor] = obj.ForeColor;
			else
			{
				object val = t[TextEditCapabilities.FontColor];
				if (!val.Equals(obj.ForeColor))
					t[TextEditCapabilities.FontColor] = new object();
			}

			if (!t.ContainsKey(TextEditCapabilities.AllVerticalAlign))
				t[TextEditCapabilities.AllVerticalAlign] = obj.VerticalAlignment;
			else
			{
				object val = t[TextEditCapabilities.AllVerticalAlign];
				if (!val.Equals(obj.VerticalAlignment))
					t[TextEditCapabilities.AllVerticalAlign] = new object();
			}

			if (!t.ContainsKey(TextEditCapabilities.AllHorizontalAlign))
				t[TextEditCapabilities.AllHorizontalAlign] = obj.HorizontalAlignment;
			else
			{
				object val = t[TextEditCapabilities.AllHorizontalAlign];
				if (!val.Equals(obj.HorizontalAlignment))
					t[TextEditCapabilities.AllHorizontalAlign] = new object();
			}
		}

		/// <summary>
		/// Applies the Hashtable values to the text controller.  The TextEditCapabilities parameter
		/// specifies which values should be applied.
		/// </summary>
		private void SetTextProperties(Hashtable t, TextEditCapabilities cap)
		{
			// Each property is pushed to the shared controller only when its flag is in cap and
			// the table holds a value of the expected type. A missing key reads as null and the
			// mixed marker is no string, float, bool or Color, so both leave the controller's
			// current value in place.
			TextEditController ctrl = Client.TextEditController;
			if((cap & TextEditCapabilities.FontFamily) > 0 &&
				t[TextEditCapabilities.FontFamily] is string) 
			{
				ctrl.FontFamilyName = (string)t[TextEditCapabilities.FontFamily];
			}
			if((cap & TextEditCapabilities.FontSize) > 0 &&
				t[TextEditCapabilities.FontSize] is float)
			{
				ctrl.FontSize = (float)t[TextEditCapabilities.FontSize];
			}
			if((cap & TextEditCapabilities.Bold) > 0 &&
				t[TextEditCapabilities.Bold] is bool) 
			{
				ctrl.Bold = (bool)t[TextEditCapabilities.Bold];
			}
			if((cap & TextEditCapabilities.Italic) > 0 &&
				t[TextEditCapabilities.Italic] is bool)
			{
				ctrl.Italic = (bool)t[TextEditCapabilities.Italic];
			}
			if((cap & TextEditCapabilities.Underline) > 0 &&
				t[TextEditCapabilities.Underline] is bool)
			{
				ctrl.Underline = (bool)t[TextEditCapabilities.Underline];
			}
			if((cap & TextEditCapabilities.BorderColor) > 0 &&
				t[TextEditCapabilities.BorderColor] is Color)
			{
				ctrl.BorderColor = (Color)t[TextEditCapabilities.BorderColor];
			}
			if((cap & TextEditCapabilities.BorderWidth) > 0 &&
				t[TextEditCapabilities.BorderWidth] is float)
			{
				ctrl.BorderWidth = (float)t[TextEditCapabilities.BorderWidth];
			}
			if((cap & TextEditCapabilities.FillColor) > 0 &&
				t[TextEditCapabilities.FillColor] is Color) 
			{
				ctrl.FillColor = (Color)t[TextEditCapabilities.FillColor];
			}
			if((cap & TextEditCapabilities.FontColor) > 0 &&
				t[TextEditCapabilities.FontColor] is Color)
			{
				ctrl.FontColor = (Color)t[TextEditCapabilities.FontColor];
			
			}
			// Each alignment is applied only when its capability is on, like the other properties.
			if(t[TextEditCapabilities.AllVerticalAlign] is StringAlignment)
			{
				// Vertically, Near pairs with the top capability, Center with middle and Far with
				// bottom.
				StringAlignment align = (StringAlignment)t[TextEditCapabilities.AllVerticalAlign];
				if(align == StringAlignment.Near && 
					(cap & TextEditCapabilities.VerticalAlignTop) > 0 && 
					align == StringAlignment.Near)

					ctrl.VerticalAlignment = align;
				if(align == StringAlignment.Center && 
					(cap & TextEditCapabilities.VerticalAlignMiddle) > 0 &&
					align == StringAlignment.Center)

					ctrl.VerticalAlignment = align;
				if(align == StringAlignment.Far && 
					(cap & TextEditCapabilities.VerticalAlignBottom) > 0 &&
					align == StringAlignment.Far)

					ctrl.VerticalAlignment = align;
			}

			if(t[TextEditCapabilities.AllHorizontalAlign] is StringAlignment)
			{
				// Horizontally, Near pairs with the left capability, Center with center and Far
				// with right.
				StringAlignment align = (StringAlignment)t[TextEditCapabilities.AllHorizontalAlign];
				if(align == StringAlignment.Near && 
					(cap & TextEditCapabilities.HorizontalAlignLeft) > 0 &&
					align == StringAlignment.Near)

					ctrl.HorizontalAlignment = align;
				if(align == StringAlignment.Center && 
					(cap & TextEditCapabilities.HorizontalAlignCenter) > 0 &&
					align == StringAlignment.Center)

					ctrl.HorizontalAlignment = align;
				if(align == StringAlignment.Far && 
					(cap & TextEditCapabilities.HorizontalAlignRight) > 0 &&
					align == StringAlignment.Far)

					ctrl.HorizontalAlignment = align;
			}
		}

		/// <summary>
		/// Handles updating the Property Sheet when the DiagramObjects selected on the canvas is changed.
		/// </summary>
		private void Editor_SelectionChanged(object sender, EventArgs e)
		{
			// don't touch OldSelection, need a copy not a reference
			DiagramObjectCollection selecteds = _Editor.SelectedObjects;
			// start with every capability and narrow it down per selected object
			TextEditCapabilities textEditCapabilities = TextEditCapabilities.All;

			Hashtable properties = new Hashtable();
			foreach (DiagramObject o in selecteds)
			{
				// ANDing keeps only what every selected object supports: an object allowing Bold
				// and Italic together with one allowing only Bold leaves Bold.
				textEditCapabilities &= o.TextEditCapabilities;
				UpdateObjectPropertyTable(o, properties);
			}
			// With nothing selected the loop never runs and All would stay, hence the explicit
			// reset to None.
			if (selecteds.Count == 0)
				textEditCapabilities = TextEditCapabilities.None;
			// Any controller change events raised by these assignments reach
			// SetDiagramObjectProperty, which creates edits only for objects whose value differs,
			// so echoing the selection's own values produces no edits.
			SetTextProperties(properties, textEditCapabilities);
			Client.TextEditCapabilities = textEditCapabilities;
			// A drop, a paste or Select All changes the selection without a mouse action, so the
			// current object and the commands follow the selection here as well.
			if (!selecteds.Contains(_CurrentDiagramObject))
				_CurrentDiagramObject = (selecteds.Count == 1) ? selecteds[0] : null;
			UpdateObjectsCommands();
			_OldSelection = selecteds;
		}

		private void Editor_TextEditCapabilitiesChanged(object sender, EventArgs e)
		{
			// The editor's own capability change replaces whatever the selection handler last
			// published to the client.
			Client.TextEditCapabilities = _Editor.TextEditCapabilities;
		}

		private void Editor_CanvasMouseMove(object sender, CanvasMouseEventArgs e)
		{
			// The pointer's canvas coordinates go to status bar slot 1 in the form "x: 10  y: 20".
			Client.SetStatusBarCaption(1, @"x: " + e.Location.X.ToString() + @"  y: " + e.Location.Y.ToString());
		}

		private void Editor_ActiveTemplateChanged(object sender, EventArgs e)
		{
			// A new active template changes the page caption, which names the applied template.
			OnCaptionChanged(EventArgs.Empty);
		}

		private void _Editor_ReferencesRefreshRequested(object sender, EventArgs e)
		{
			// Reference refresh requests from the editor are passed up to the client unchanged.
			this.Client.RequestReferenceRefresh();
		}

		public override void Cut()
		{
			// Clipboard commands from the client go to the inline rich text box while one is the
			// current editor, and to the selected diagram objects otherwise.
			if(_Editor.CurrentEditor is ControlledRichTextBox) RichTextEditor_Cut(this, EventArgs.Empty);
			else DiagramObject_Cut(this, EventArgs.Empty);
		}

		public override void Copy()
		{   
			if(_Editor.CurrentEditor is ControlledRichTextBox) RichTextEditor_Copy(this, EventArgs.Empty);
			else DiagramObject_Copy(this, EventArgs.Empty);
		}

		public override void Paste()
		{   
			if(_Editor.CurrentEditor is ControlledRichTextBox) RichTextEditor_Paste(this, EventArgs.Empty);
			else DiagramObject_Paste(this, EventArgs.Empty);
		}

		public override void SelectAll()
		{
			_Editor.SelectAll();
		}

		public override void Delete()
		{
			_Editor.DeleteSelectedObjects();
		}

		private void Client_ClearEditorsRequested(object sender, EventArgs e)
		{
			ClearEditors();
		}
		
		private void ClearEditors()
		{
			// Before the inline editor is cleared, a reference page has its object sizes updated,
			// the same step taken when switching objects.
			if(_CurrentPage is Reference)
				ReferenceDiagramObject.UpdateSizes((Reference) _CurrentPage);
			_Editor.ClearCurrentEditor();
		}

		private void Diagram_ToggleFootnotes(object sender, EventArgs e)
		{
			// The three toggle handlers read the new checked value from the CommandInfo that
			// raised ValueChanged and copy it onto the matching editor flag.
			CommandInfo info = sender as CommandInfo;
			_Editor.ShowFootnotes = (bool)info.Value;
		}

		private void Diagram_ToggleMaskReferences(object sender, EventArgs e)
		{
			CommandInfo info = sender as CommandInfo;
			_Editor.MaskReferences = (bool)info.Value;
		}

		private void Diagram_ToggleMaskTemplates(object sender, EventArgs e)
		{
			CommandInfo info = sender as CommandInfo;
			_Editor.MaskTemplates = (bool)info.Value;
		}

		private void Editor_DiagramEdit(object sender, DocumentEditEventArgs e)
		{
			// Each edit reported by the editor is committed here and only then registered with the
			// client as an undo point.
			DocumentEdit edit = e.Edit;
			edit.Commit();
			Client.SetUndoPoint(this, edit);
		}

		public override PersistableObject EditObjectRoot
		{
			get
			{
				// Reports the current page, reference or template as the root of what is edited,
				// null until one has been opened.
				return _CurrentPage;
			}
		}

		#region Text Controller Event Handlers
		private void BindTextControllerEvents()
		{
			// Routes every property change on the shared text controller to the handlers in this
			// region, each of which turns it into an undoable edit on the selected objects.
			TextEditController controller = Client.TextEditController;
			controller.FontFamilyNameChanged += new EventHandler(TextEditController_FontFamilyNameChanged);
			controller.FontSizeChanged += new EventHandler(TextEditController_FontSizeChanged);
			controller.BoldChanged += new EventHandler(TextEditController_BoldChanged);
			controller.ItalicChanged += new EventHandler(TextEditController_ItalicChanged);
			controller.UnderlineChanged += new EventHandler(TextEditController_UnderlineChanged);
			controller.FontColorChanged += new EventHandler(TextEditController_FontColorChanged);
			controller.FillColorChanged += new EventHandler(TextEditController_FillColorChanged);
			controller.VerticalAlignmentChanged += new EventHandler(TextEditController_VerticalAlignmentChanged);
			controller.HorizontalAlignmentChanged += new EventHandler(TextEditController_HorizontalAlignmentChanged);
			controller.BorderColorChanged += new EventHandler(TextEditController_BorderColorChanged);
			controller.BorderWidthChanged += new EventHandler(TextEditController_BorderWidthChanged);
		}

		private void UnbindTextControllerEvents()
		{
			TextEditController controller = Client.TextEditController;
			controller.FontFamilyNameChanged -= new EventHandler(TextEditController_FontFamilyNameChanged);
			controller.FontSizeChanged -= new EventHandler(TextEditController_FontSizeChanged);
			controller.BoldChanged -= new EventHandler(TextEditController_BoldChanged);
			controller.ItalicChanged -= new EventHandler(TextEditController_ItalicChanged);
			controller.UnderlineChanged -= new EventHandler(TextEditController_UnderlineChanged);
			controller.FontColorChanged -= new EventHandler(TextEditController_FontColorChanged);
			controller.FillColorChanged -= new EventHandler(TextEditController_FillColorChanged);
			controller.VerticalAlignmentChanged -= new EventHandler(TextEditController_VerticalAlignmentChanged);
			controller.HorizontalAlignmentChanged -= new EventHandler(TextEditController_HorizontalAlignmentChanged);
			controller.BorderColorChanged -= new EventHandler(TextEditController_BorderColorChanged);
			controller.BorderWidthChanged -= new EventHandler(TextEditController_BorderWidthChanged);
		}

		private bool ContainsChanges(Hashtable newVals, DiagramObject obj)
		{
			// Keys here are property-name strings, not the capability flags used by the selection
			// table. The method returns true at the first present key whose value differs from the
			// object's, and false when no key is present or all match, so an object that already
			// has the value gets no edit.
			if (newVals.ContainsKey(@"Bold"))
				if (!obj.Bold.Equals(newVals[@"Bold"])) return true;
			if (newVals.ContainsKey(@"ForeColor"))
				if (!obj.ForeColor.Equals(newVals[@"ForeColor"])) return true;
			if (newVals.ContainsKey(@"Italic"))
				if (!obj.Italic.Equals(newVals[@"Italic"])) return true;
			if (newVals.ContainsKey(@"Underline"))
				if (!obj.Underline.Equals(newVals[@"Underline"])) return true;
			if (newVals.ContainsKey(@"FontName"))
				if (!obj.FontName.Equals(newVals[@"FontName"])) return true;
			if (newVals.ContainsKey(@"FontSize"))
				if (!obj.FontSize.Equals(newVals[@"FontSize"])) return true;
			if (newVals.ContainsKey(@"FillColor"))
				if (!obj.FillColor.Equals(newVals[@"FillColor"])) return true;
			if (newVals.ContainsKey(@"VerticalAlignment"))
				if (!obj.VerticalAlignment.Equals(newVals[@"VerticalAlignment"])) return true;
			if (newVals.ContainsKey(@"HorizontalAlignment"))
				if (!obj.HorizontalAlignment.Equals(newVals[@"HorizontalAlignment"])) return true;
			if (newVals.ContainsKey(@"BorderColor"))
				if (!obj.BorderColor.Equals(newVals[@"BorderColor"])) return true;
			if (newVals.ContainsKey(@"BorderWidth"))
				if (!obj.BorderWidth.Equals(newVals[@"BorderWidth"])) return true;
			return false;
		}

		/// <summary>
		/// This method constructs a hashtable and fills it with the property field and its new value.
		/// Then the method goes through all selected objects and checks it for the set property. If it
		/// finds one, it adds a DiagramObjectEdit item to an ArrayList. It is important to check the 
		/// object to see if it contains those stated changes because we'll want to freeze some things
		/// in the property sheet. This check prevent our accidentally creating edits that don't do
		/// anything. After we loop, if there were more than one change, then we add a CompositeEdit to
		/// the undo queue.
		/// </summary>
		/// <param name="property"></param>
		/// <param name="val"></param>
		private void SetDiagramObjectProperty(string property, object val)
		{
			// With three objects selected and two already bold, setting Bold to true builds one
			// DiagramObjectEdit for the third object only, wrapped in a CompositeEdit. Any nonzero
			// number of edits is wrapped, a single one included, and nothing reaches the undo
			// stack when no object changes.
			Hashtable newVals = new Hashtable();
			newVals[property] = val;
			DiagramObjectCollection objs = _Editor.SelectedObjects;
			ArrayList edits = new ArrayList();
			for (int i = 0; i < objs.Count; i++)
				if (ContainsChanges(newVals, objs[i]))
					edits.Add(new DiagramObjectEdit(objs[i], newVals));
			if (edits.Count > 0)
			{
				CompositeEdit edit = new CompositeEdit((DocumentEdit[])edits.ToArray(typeof(DocumentEdit)));
				edit.Commit();
				// The handlers are attached after the first Commit, so a Committed event raised by
				// that call, if any, does not reach them; they react to later commits and
				// rollbacks of the same edit.
				edit.Committed += new EventHandler(CompositeEdit_Committed);
				edit.RolledBack += new EventHandler(CompositeEdit_RolledBack);
				Client.SetUndoPoint(this, edit);
			}
		}

		private void CompositeEdit_Committed(object sender, EventArgs e)
		{
			// selects the objects affected by the edits
			// I use DiagramObjectEdit instead of DiagramObjectCollection because for reference pages,
			// there may be multiple instances of an object. They all have the same id though.
			CompositeEdit edit = (CompositeEdit)sender;
			// The edited objects are gathered into a new collection and selected, so the affected
			// objects are selected again whenever the edit is reapplied. The cast to
			// DiagramObjectEdit holds because SetDiagramObjectProperty builds composites only from
			// such edits.
			DocumentEdit[] allEdits = edit.Edits;
			DiagramObjectCollection objs = new DiagramObjectCollection();
			foreach (DocumentEdit doEdit in allEdits)
			{
				DiagramObjectEdit objEdit = (DiagramObjectEdit)doEdit;
				objs.Add(objEdit.EditedObject);
			}
			_Editor.SelectObjects(objs);
		}

		private void CompositeEdit_RolledBack(object sender, EventArgs e)
		{
			// selects the objects affected by the edits
			// I use DucumentEdit instead of DiagramObjectCollection because for reference pages,
			// there may be multiple instances of an object. They all have the same id though.
			CompositeEdit edit = (CompositeEdit)sender;
			// The same reselection runs after a rollback, so the objects that reverted end up
			// selected.
			DocumentEdit[] allEdits = edit.Edits;
			DiagramObjectCollection objs = new DiagramObjectCollection();
			foreach (DocumentEdit doEdit in allEdits)
			{
				DiagramObjectEdit objEdit = (DiagramObjectEdit)doEdit;
				objs.Add(objEdit.EditedObject);
			}
			_Editor.SelectObjects(objs);
		}

		private void TextEditController_BoldChanged(object sender, EventArgs e)
		{
			// Each controller handler applies its change to the selected objects only while the
			// editor reports that no inline object editor is visible.
			if (!_Editor.IsDiagramObjectEditorVisible)
				SetDiagramObjectProperty(@"Bold", Client.TextEditController.Bold);
		}

		private void TextEditController_FontColorChanged(object sender, EventArgs e)
		{
			if (!_Editor.IsDiagramObjectEditorVisible)
				SetDiagramObjectProperty(@"ForeColor", Client.TextEditController.FontColor);
		}

		private void TextEditController_ItalicChanged(object sender, EventArgs e)
		{
			if (!_Editor.IsDiagramObjectEditorVisible)
				SetDiagramObjectProperty(@"Italic", Client.TextEditController.Italic);
		}

		private void TextEditController_UnderlineChanged(object sender, EventArgs e)
		{
			if (!_Editor.IsDiagramObjectEditorVisible)
				SetDiagramObjectProperty(@"Underline", Client.TextEditController.Underline);
		}

		private void TextEditController_FontFamilyNameChanged(object sender, EventArgs e)
		{
			if (!_Editor.IsDiagramObjectEditorVisible)
			{
				string fontName = Client.TextEditController.FontFamilyName;
				// An empty font name is never written to the objects.
				if (fontName.Length > 0)
					SetDiagramObjectProperty(@"FontName", fontName);
			}
		}

		private void TextEditController_FontSizeChanged(object sender, EventArgs e)
		{
			if (!_Editor.IsDiagramObjectEditorVisible)
			{
				float size = Client.TextEditController.FontSize;
				if (size > 0) // if there is no entry, the property returns -1
					SetDiagramObjectProperty(@"FontSize", size);
			}
		}

		private void TextEditController_FillColorChanged(object sender, EventArgs e)
		{
			if (!_Editor.IsDiagramObjectEditorVisible)
				SetDiagramObjectProperty(@"FillColor", Client.TextEditController.FillColor);
		}

		private void TextEditController_VerticalAlignmentChanged(object sender, EventArgs e)
		{
			if (!_Editor.IsDiagramObjectEditorVisible)
			{
				StringAlignment align = Client.TextEditController.VerticalAlignment;
				// Negative values are filtered out, leaving only the defined StringAlignment
				// members Near, Center and Far, which are 0, 1 and 2.
				if (align >= 0)
					SetDiagramObjectProperty(@"VerticalAlignment", align);
			}
		}

		private void TextEditController_HorizontalAlignmentChanged(object sender, EventArgs e)
		{
			if (!_Editor.IsDiagramObjectEditorVisible)
			{
				StringAlignment align = Client.TextEditController.HorizontalAlignment;
				if (align >= 0)
					SetDiagramObjectProperty(@"HorizontalAlignment", align);
			}
		}

		private void TextEditController_BorderColorChanged(object sender, EventArgs e)
		{
			if (!_Editor.IsDiagramObjectEditorVisible)
				SetDiagramObjectProperty(@"BorderColor", Client.TextEditController.BorderColor);
		}

		private void TextEditController_BorderWidthChanged(object sender, EventArgs e)
		{
			if (!_Editor.IsDiagramObjectEditorVisible)
				SetDiagramObjectProperty(@"BorderWidth", Client.TextEditController.BorderWidth);
		}
		#endregion
	}
}
