using System;
using System.Windows.Forms;
using System.IO;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.Objects;
using Quaratia.Ubiquity.Component.Commands;
using Quaratia.Ubiquity.Component;
using Quaratia.Ubiquity.Client.Common;
using Quaratia.Ubiquity.Component.Dialogs;

namespace Quaratia.Ubiquity.Client.Menus
{
	/// <summary>
	/// Registers the File, Edit, Generate and Help commands, their menus, and the Main and Generate
	/// toolbars, and keeps the Edit command states in step with the bound client. Commands are
	/// created before the menus and toolbars, which look them up by name in Resources.Commands.
	/// Within each command group, names, handlers and command info pair by index.
	/// </summary>
	public class FileEditMenus : ComponentBase
	{
		#region Class Constructors

		// Constructor
		public FileEditMenus()
		{
			// Create the commands
			InitializeCommands();

			// Create the menus
			InitializeMenus();

			// Create the toolbars
			Quaratia.Ubiquity.Component.ToolBar tbMain = Quaratia.Ubiquity.Component.ToolBar.CreateToolBar(
				"Main", TOOLBAR_MENU_ITEM_NAMES, Resources.Commands, TOOLBAR_MENU_ITEM_COMMAND_NAMES, 
				TOOLBAR_ITEM_ICON_INDICES, ImageListContainer.BaseMenuImageList);
			// Row 1 is shared with the Generate toolbar, which takes column 1 to sit after this
			// one.
			tbMain.DockRow = 1;
			tbMain.DockCol = 0;
			Resources.AddToolBar(tbMain);

			Quaratia.Ubiquity.Component.ToolBar tbGenerate = Quaratia.Ubiquity.Component.ToolBar.CreateToolBar(
				"Generate", GENERATE_TOOLBAR_MENU_ITEM_NAMES, Resources.Commands, GENERATE_TOOLBAR_MENU_ITEM_COMMAND_NAMES, 
				GENERATE_TOOLBAR_ITEM_ICON_INDICES, ImageListContainer.BaseMenuImageList);
			tbGenerate.DockRow = 1;
			tbGenerate.DockCol = 1;
			Resources.AddToolBar(tbGenerate);

			// Disable some commands
			Resources.GetCommandFromName("Cut").Enabled = false;
			// These start disabled and change only through the Allow...Changed handlers once a
			// client is bound. Paste is not in this list and keeps its initial state until
			// AllowPasteChanged fires.
			Resources.GetCommandFromName("Copy").Enabled = false;
			Resources.GetCommandFromName("Delete").Enabled = false;
			Resources.GetCommandFromName("SelectAll").Enabled = false;
			Resources.GetCommandFromName("Undo").Enabled = false;
			Resources.GetCommandFromName("Redo").Enabled = false;
		}

		// Initialize the Menu commands
		private void InitializeCommands()
		{
			// File commands
			string[] strFileCommandNames = {
											   "New",
											   "Open",
											   "Save",
											   "SaveAs",
											   "Exit"};
			// Event Handlers
			EventHandler[] evValueChanged = {
												new EventHandler(File_New),
												new EventHandler(File_Open),
												new EventHandler(File_Save),
												new EventHandler(File_SaveAs),
												new EventHandler(File_Exit)};
			// Shortcuts
			CommandInfo[] ciCommandInfo = {
											  new ButtonCommandInfo(new CommandShortcut(Keys.Control, Keys.N)),
											  new ButtonCommandInfo(new CommandShortcut(Keys.Control, Keys.O)),
											  new ButtonCommandInfo(new CommandShortcut(Keys.Control, Keys.S)),
											  new ButtonCommandInfo(),
											  new ButtonCommandInfo(new CommandShortcut(Keys.Alt, Keys.F4))};
			// Value Changed handlers
			for (int iIndex = 0; iIndex < evValueChanged.Length; iIndex++)
				ciCommandInfo[iIndex].ValueChanged += evValueChanged[iIndex];
			// Add the commands
			Resources.AddCommands(Command.CreateCommands(strFileCommandNames, ciCommandInfo));

			// Edit commands
			string[] strEditCommandNames = {
											   "Undo",
											   "Redo",
											   "Cut",
											   "Copy",
											   "Paste",
											   "SelectAll",
											   "Delete"};
			// Event Handlers
			EventHandler[] evEditValueChanged = {
													new EventHandler(Edit_Undo),
													new EventHandler(Edit_Redo),
													new EventHandler(Edit_Cut),
													new EventHandler(Edit_Copy),
													new EventHandler(Edit_Paste),
													new EventHandler(Edit_SelectAll),
													new EventHandler(Edit_Delete)};
			// Shortcuts
			CommandInfo[] ciEditCommandInfo = {
												  new ButtonCommandInfo(new CommandShortcut(Keys.Control, Keys.Z)),
												  new ButtonCommandInfo(new CommandShortcut(Keys.Control, Keys.Y)),
												  new ButtonCommandInfo(),
												  new ButtonCommandInfo(),
												  new ButtonCommandInfo(),
												  new ButtonCommandInfo(),
												  new ButtonCommandInfo()};
			// Value Changed handlers
			for (int iIndex = 0; iIndex < evEditValueChanged.Length; iIndex++)
				ciEditCommandInfo[iIndex].ValueChanged += evEditValueChanged[iIndex];
			// Add the commands
			Resources.AddCommands(Command.CreateCommands(strEditCommandNames, ciEditCommandInfo));

			// Generate commands
			string[] strGenerateCommandNames = {
												   "Prototype",
												   "Specification"};
			// Event Handlers
			EventHandler[] evGenerateValueChanged = {
														new EventHandler(Generate_Prototype),
														new EventHandler(Generate_Specification)};
			// Shortcuts
			CommandInfo[] ciGenerateCommandInfo = {
													  new ButtonCommandInfo(new CommandShortcut(Keys.Control, Keys.P)),
													  new ButtonCommandInfo(new CommandShortcut(Keys.Control, Keys.R))};
			// Value Changed handlers
			for (int iIndex = 0; iIndex < evGenerateValueChanged.Length; iIndex++)
				ciGenerateCommandInfo[iIndex].ValueChanged += evGenerateValueChanged[iIndex];
			// Add the commands
			Resources.AddCommands(Command.CreateCommands(strGenerateCommandNames, ciGenerateCommandInfo));

			// Help commands
			string[] strHelpCommandNames = {
											   "Help",
											   "GettingStarted",
											   "AboutUbiquity"};
			// Event Handlers
			EventHandler[] evHelpValueChanged = {
													new EventHandler(Help_Help),
													new EventHandler(Help_GettingStarted),
													new EventHandler(Help_AboutUbiquity)};
			// Shortcuts
			CommandInfo[] ciHelpCommandInfo = {
												  new ButtonCommandInfo(new CommandShortcut(0, Keys.F1)),
												  new ButtonCommandInfo(),
												  new ButtonCommandInfo()};
			// Value Changed handlers
			for (int iIndex = 0; iIndex < evHelpValueChanged.Length; iIndex++)
				ciHelpCommandInfo[iIndex].ValueChanged += evHelpValueChanged[iIndex];
			// Add the commands
			Resources.AddCommands(Command.CreateCommands(strHelpCommandNames, ciHelpCommandInfo));
		}

		// Initialize the Menus
		private void InitializeMenus()
		{
			// File menu
			Resources.AddMenu(Quaratia.Ubiquity.Component.Menu.CreateMenu("&File", 0, _FILE_MENU_ITEM_NAMES, Resources.Commands, _FILE_MENU_ITEM_COMMAND_NAMES, ImageListContainer.BaseMenuImageList, _FILE_MENU_ITEM_ICON_INDICES));

			// Edit menu
			Resources.AddMenu(Quaratia.Ubiquity.Component.Menu.CreateMenu("&Edit", 1, _EDIT_MENU_ITEM_NAMES, Resources.Commands, _EDIT_MENU_ITEM_COMMAND_NAMES, ImageListContainer.BaseMenuImageList, _EDIT_MENU_ITEM_ICON_INDICES));

			// Generate menu
			Resources.AddMenu(Quaratia.Ubiquity.Component.Menu.CreateMenu("&Generate", 5, _GENERATE_MENU_ITEM_NAMES, Resources.Commands, _GENERATE_MENU_ITEM_COMMAND_NAMES, ImageListContainer.BaseMenuImageList, _GENERATE_MENU_ITEM_ICON_INDICES));

			// Help menu
			Resources.AddMenu(Quaratia.Ubiquity.Component.Menu.CreateMenu("&Help", 6, _HELP_MENU_ITEM_NAMES, Resources.Commands, _HELP_MENU_ITEM_COMMAND_NAMES, ImageListContainer.BaseMenuImageList, _HELP_MENU_ITEM_ICON_INDICES));
		}

		// Handle the ClientBound event
		protected override void OnClientBound(EventArgs e)
		{
			// Add event handlers
			Client.ClientClosing += new System.ComponentModel.CancelEventHandler(Client_Closing);
			Client.InnerObjectChanged += new EventHandler(Client_InnerObjectChanged);
			Client.AllowUndoChanged += new EventHandler(Client_AllowUndoChanged);
			Client.AllowRedoChanged += new EventHandler(Client_AllowRedoChanged);
			Client.AllowCutCopyChanged += new EventHandler(Client_AllowCutCopyChanged);
			Client.AllowPasteChanged += new EventHandler(Client_AllowPasteChanged);
			Client.AllowSelectAllChanged += new EventHandler(Client_AllowSelectAllChanged);
			Client.AllowDeleteChanged += new EventHandler(Client_AllowDeleteChanged);
			base.OnClientBound(e);
		}
		#endregion

		#region Event Handling

		#region Client Events

		// Handle the ClientClosing event
		private void Client_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
			// Leave the edit control
			Client.ClearEditors();

			// Make sure we can close document
			if (!CanCloseDocument)
				e.Cancel = true;
		}

		#region Sitemap Events

		private void Client_InnerObjectChanged(object sender, EventArgs e)
		{
		}

		#endregion

		#endregion

		#region File Events

		// Handle the New event
		private void File_New(object sender, EventArgs e)
		{
			// Leave the edit control
			Client.ClearEditors();

			// Make sure we can close the current document
			if (!CanCloseDocument)
				return;

			// Load the default document
			Client.LoadDefaultDocument();
		}

		// Handle the Open event
		private void File_Open(object sender, EventArgs e)
		{
			// Leave the edit control
			Client.ClearEditors();

			// Make sure we can close the current document
			if (!CanCloseDocument)
				return;

			// Open the document
			OpenDocument();
		}

		// Open the specified document
		private void OpenDocument(string filename)
		{
			Client.LoadDocument(filename);
		}

		// Open a document
		private void OpenDocument()
		{
			// Create a new open file dialog object
			OpenFileDialog dlgOpen = new OpenFileDialog();

			// Include the Ubiquity files
			dlgOpen.Filter = "Ubiquity Files (*.ubx)|*.ubx";

			// Show the dialog
			if (Client.ShowDialog(dlgOpen) == DialogResult.OK)
				// Open the document
				OpenDocument(dlgOpen.FileName);
		}

		// Handle the Save event
		private void File_Save(object sender, EventArgs e)
		{
			// Leave the edit control
			Client.ClearEditors();

			// Save the document
			SaveFile();
		}

		// Try to save the file
		private bool SaveFile()
		{
			// An empty path sends Save to the Save As dialog. True means SaveDocument was called.
			if (Client.CurrentFilePath.Length > 0)
			{
				// Save the document
				Client.SaveDocument(Client.CurrentFilePath);
				return true;
			}
			else
				return SaveFileAs();
		}

		// Try to save the file
		private bool SaveFileAs()
		{
			// Create a new save file dialog object
			SaveFileDialog dlgSave = new SaveFileDialog();

			// Include the Ubiquity files
			dlgSave.Filter = "Ubiquity Files (*.ubx)|*.ubx";

			// Show the dialog
			if (Client.ShowDialog(dlgSave) == DialogResult.OK)
			{
				// Save the document
				Client.SaveDocument(dlgSave.FileName);
				// False only when the dialog is not confirmed, which callers treat as not saved.
				return true;
			}
			else
				return false;
		}

		// Handle the Save As event
		private void File_SaveAs(object sender, EventArgs e)
		{
			// Leave the edit control
			Client.ClearEditors();

			// Save the document as
			SaveFileAs();
		}

		// Handle the Exit event
		private void File_Exit(object sender, EventArgs e)
		{
			// Leave the edit control
			Client.ClearEditors();

			// Close the client
			Client.CloseClient();
		}

		// Try to close the document
		private bool CanCloseDocument
		{
			// Reading this property has side effects. While a control on the form has focus, it
			// shows a Yes/No/Cancel prompt, and Yes saves, so every read can prompt again. With no
			// active control it returns true without asking.
			get
			{
				// See if we are editing
				if (Client.Form.ActiveControl != null)
				{
					// Show the save dialog
					DialogResult pDialogResult = MessageBox.Show("Would you like to save the current document?", "", MessageBoxButtons.YesNoCancel);
					switch(pDialogResult)
					{
						case DialogResult.Yes:
							// SaveFile returns false when the user cancels the Save As dialog, so
							// cancelling the save also keeps the document open.
							return SaveFile();

						case DialogResult.No: 
							return true;

						case DialogResult.Cancel:
							return false;
					}
				}
				else
					return true;

				// Reached only for a result outside the three cases above, which is treated as
				// allowing the close.
				return true;
			}
		}

		#endregion

		#region Edit Events

		// Handle the Undo event
		private void Edit_Undo(object sender, EventArgs e)
		{
			// Undo
			Client.Undo();
		}

		// Handle the Redo event
		private void Edit_Redo(object sender, EventArgs e)
		{
			// Redo
			Client.Redo();
		}

		// Handle the Cut event
		private void Edit_Cut(object sender, EventArgs e)
		{
			// Cut
			Client.Cut();
		}

		// Handle the Copy event
		private void Edit_Copy(object sender, EventArgs e)
		{
			// Copy
			Client.Copy();
		}

		// Handle the Paste event
		private void Edit_Paste(object sender, EventArgs e)
		{
			// Paste
			Client.Paste();
		}

		// Handle the Select All event
		private void Edit_SelectAll(object sender, EventArgs e)
		{
			// Select All
			Client.SelectAll();
		}

		// Handle the Delete event
		private void Edit_Delete(object sender, EventArgs e)
		{
			// Delete
			Client.Delete();
		}

		#endregion

		#region Generate Events

		// Handle the Generate Prototype event
		private void Generate_Prototype(object sender, EventArgs e)
		{
			// Leave the edit control
			Client.ClearEditors();

			// Get the prototype
			Prototype pPrototype = Client.Document.Prototype;

			// A default is filled in only when no folder is set, so a folder chosen earlier is
			// offered again. GetFolderPath returns an empty string when My Documents is
			// unavailable, and the application folder is used instead.
			if (pPrototype.DestinationFolder.Length == 0)
			{
				// Get the user directory
				string strMyDocuments = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments);
				// For example, Documents at "C:\Docs" and a document named "Shop" give "C:\Docs\My
				// Ubiquity RP Prototypes\Shop".
				if (strMyDocuments.Length > 0)
					pPrototype.DestinationFolder = strMyDocuments + "\\My Ubiquity RP Prototypes\\" + Client.Document.Name;
				else
					pPrototype.DestinationFolder = Application.StartupPath + "\\My Ubiquity RP Prototypes\\" + Client.Document.Name;
			}

			// Create a new dialog object and set its properties
			PrototypeDialog dlgPrototype = new PrototypeDialog();
			dlgPrototype.CurrentPrototype = pPrototype;

			// Show the dialog
			if (dlgPrototype.ShowDialog() == DialogResult.OK)
			{
				// Strip the last "/" if it's there
				if (pPrototype.DestinationFolder.EndsWith("/")
					|| pPrototype.DestinationFolder.EndsWith("\\"))
					pPrototype.DestinationFolder = pPrototype.DestinationFolder.Substring(0, pPrototype.DestinationFolder.Length - 1);

				// Validate destination folder
				if (!Directory.Exists(pPrototype.DestinationFolder))
				{
					// Declining ends the command without generating. The folder, with any trailing
					// separator already stripped, stays on the prototype.
					if (MessageBox.Show("The destination folder does not exist.\nWould you like to create it?", "Alert", MessageBoxButtons.YesNo) == DialogResult.Yes)
					{
						// Any exception from CreateDirectory is caught here. Generation stops and
						// the command has to be run again with another folder.
						try
						{
							// Create the directory
							Directory.CreateDirectory(pPrototype.DestinationFolder);
						}
						catch
						{
							MessageBox.Show("The destination folder could not be created.\nPlease select another folder.");
							return;
						}
					}
					else
						return;
				}

				// Generate the prototype
				Client.Form.Cursor = Cursors.WaitCursor;
				Client.SetStatusBarCaption(0, "Generating prototype...");
				// Render is called synchronously on the UI thread and holds the message loop, so
				// pending messages are pumped here to show the wait cursor and caption first.
				Application.DoEvents();

				// Turn off clear type if necessary
				bool bWasClearTypeEnabled = false;
				// Smoothing is turned off only when rich text is rendered as images.
				// bWasClearTypeEnabled records that this method turned it off, so smoothing that
				// was already off is never switched on afterwards.
				if (ClearType.IsEnabled
					&& pPrototype.RichTextAsImage)
				{
					ClearType.DisableAllSmoothing();
					bWasClearTypeEnabled = true;
				}

				pPrototype.Render();

				// Turn it back on if necessary
				if (bWasClearTypeEnabled)
					ClearType.EnableAllSmoothing();

				Client.Form.Cursor = Cursors.Default;
				Client.SetStatusBarCaption(0, "Prototype generated.");
			}
		}

		// Handle the Generate Specification event
		private void Generate_Specification(object sender, EventArgs e)
		{
			// Leave the edit control
			Client.ClearEditors();

			// Update the reference object sizes
			if (Client.OuterObject is Reference)
				ReferenceDiagramObject.UpdateSizes(
					(Reference)Client.OuterObject);

			// Get the Report
			Report pReport = Client.Document.Report;

			// Same defaulting as the prototype folder, but the result names a file: a document
			// named "Shop" gives "...\My Ubiquity RP Specifications\Shop.doc".
			if (pReport.ReportPath.Length == 0)
			{
				// Get the user directory
				string strMyDocuments = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments);
				if (strMyDocuments.Length > 0)
					pReport.ReportPath = strMyDocuments + "\\My Ubiquity RP Specifications\\" + Client.Document.Name + ".doc";
				else
					pReport.ReportPath = Application.StartupPath + "\\My Ubiquity RP Specifications\\" + Client.Document.Name + ".doc";
			}

			// Create a new dialog object and set its properties
			ReportDialog dlgReport = new ReportDialog();
			dlgReport.CurrentReport = pReport;

			// Show the dialog
			if (dlgReport.ShowDialog() == DialogResult.OK)
			{
				// Destination path
				pReport.ReportPath = pReport.ReportPath.Replace("/", "\\");

				// Get destination path
				int iFolderIndex = pReport.ReportPath.LastIndexOf("\\");
				string strDestinationFolder = "";
				// Paths were normalised to backslashes above, so the folder is everything up to
				// and including the last one: "C:\Specs\Site.doc" gives "C:\Specs\". No backslash
				// (-1), or one only at the start (0), leaves the folder empty and the path is
				// rejected below.
				if(iFolderIndex > 0)
					strDestinationFolder = pReport.ReportPath.Substring(0, iFolderIndex + 1);

				// Validate destination folder
				if (strDestinationFolder.Length > 0)
				{
					if (!Directory.Exists(strDestinationFolder))
					{
						if (MessageBox.Show("The destination folder does not exist.\nWould you like to create it?", "Alert", MessageBoxButtons.YesNo) == DialogResult.Yes)
						{
							// Same handling as for the prototype: any failure stops before the
							// generator runs.
							try
							{
								// Create the directory
								Directory.CreateDirectory(strDestinationFolder);
							}
							catch
							{
								MessageBox.Show("The destination folder could not be created.\nPlease select another folder.");
								return;
							}
						}
						else
							return;
					}
				}
				else
				{
					// Reached for a bare file name such as "Site.doc", or a path whose only
					// backslash is its first character.
					MessageBox.Show("The destination path is not valid.\nPlease try again.");
					return;
				}

				FunctionalSpecifications.ReportGenerator rgGenerator = new FunctionalSpecifications.ReportGenerator();

				// Turn on wait cursor
				Client.Form.Cursor = Cursors.WaitCursor;
				Client.SetStatusBarCaption(0, "Generating specification...");
				Application.DoEvents();

				// Show the report dialog
				bool bWasClearTypeEnabled = false;
				_ReportGeneratingDialog = new ReportGeneratingDialog();
				// Centres the dialog over the main form. A form at Left 100 that is 800 wide, with
				// a 300-wide dialog, gives 100 + (800 - 300) / 2 = 350.
				_ReportGeneratingDialog.Left = Client.Form.Left + (Client.Form.Width - _ReportGeneratingDialog.Width) / 2;
				_ReportGeneratingDialog.Top = Client.Form.Top + (Client.Form.Height - _ReportGeneratingDialog.Height) / 2;
				// Show is modeless. Update paints the dialog now, because no further messages are
				// processed until Render returns.
				_ReportGeneratingDialog.Show();
				_ReportGeneratingDialog.Update();

				// Setup a listener
				rgGenerator.StepProgressBar += new FunctionalSpecifications.ReportGenerator.StepProgressBarEventHandler(ReportGenerator_StepProgressBar);
				// Integer division, so the steps rarely add up to exactly 100. With 10 sitemap
				// nodes, 3 references and 2 templates the divisor is 19 and the step is 5, which
				// gives 95 after 19 steps. With more than 100 in total the step is 0 and the bar
				// never moves. The added 4 keeps the divisor nonzero for an empty document.
				_ProgressDelta = 100 / (Client.Document.Sitemap.Tree.AllArrayList.Count + Client.Document.ReferenceLibrary.Elements.Length + Client.Document.TemplateLibrary.Elements.Length + 4);

				// Turn off clear type if necessary
				if (ClearType.IsEnabled)
				{
					// Unlike the prototype, the specification turns smoothing off whenever it is
					// on, with no condition on the report.
					ClearType.DisableAllSmoothing();
					bWasClearTypeEnabled = true;
				}

				// Generate the report
				rgGenerator.Render(pReport);

				// Turn clear type smoothing back on if neccessary
				if (bWasClearTypeEnabled)
					ClearType.EnableAllSmoothing();

				_ReportGeneratingDialog.Close();
				Client.Form.Cursor = Cursors.Default;
				Client.SetStatusBarCaption(0, "Specification generated.");
			}
		}

		/// <summary>
		/// Shared with ReportGenerator_StepProgressBar. It refers to the dialog of the latest run
		/// and stays set after that dialog is closed.
		/// </summary>
		private ReportGeneratingDialog _ReportGeneratingDialog;
		private int _ProgressDelta;
		/// <summary>
		/// Raised by the generator during Render. It relies on _ReportGeneratingDialog and _ProgressDelta
		/// being set before Render starts, as Generate_Specification does.
		/// </summary>
		private void ReportGenerator_StepProgressBar()
		{
			_ReportGeneratingDialog.StepProgressBar(_ProgressDelta);
		}

		#endregion

		#region Help Events

		// Handle the Help event
		private void Help_Help(object sender, EventArgs e)
		{
			// F1 is bound to this command. The help file is looked up in the application's startup
			// folder.
			Help.ShowHelp(Client.Form, Application.StartupPath + "\\help.chm", HelpNavigator.Topic, "/Html/GettingStarted.htm");
		}

		// Handle the Getting Started event
		private void Help_GettingStarted(object sender, System.EventArgs e)
		{
			Help.ShowHelp(Client.Form, Application.StartupPath + "\\help.chm", HelpNavigator.Topic, "/Html/GettingStarted.htm");
		}

		// Handle the About Ubiquity event
		private void Help_AboutUbiquity(object sender, EventArgs e)
		{
			Help.ShowHelp(Client.Form, Application.StartupPath + "\\help.chm", HelpNavigator.Topic, "/Html/IntroducingUbiquity.htm");
		}

		#endregion

		#region Outer Object Events

		// Handle the Cut/Copy event
		private void Client_AllowCutCopyChanged(object sender, EventArgs e)
		{
			// Cut and Copy read one flag, so they are always enabled or disabled together.
			Resources.GetCommandFromName("Cut").Enabled = Client.AllowCutCopy;
			Resources.GetCommandFromName("Copy").Enabled = Client.AllowCutCopy;
		}

		// Handle the Paste event
		private void Client_AllowPasteChanged(object sender, EventArgs e)
		{
			Resources.GetCommandFromName("Paste").Enabled = Client.AllowPaste;
		}

		// Handle the Select All event
		private void Client_AllowSelectAllChanged(object sender, EventArgs e)
		{
			Resources.GetCommandFromName("SelectAll").Enabled = Client.AllowSelectAll;
		}

		// Handle the Delete event
		private void Client_AllowDeleteChanged(object sender, EventArgs e)
		{
			Resources.GetCommandFromName("Delete").Enabled = Client.AllowDelete;
		}

		// Handle the Undo event
		private void Client_AllowUndoChanged(object sender, EventArgs e)
		{
			Resources.GetCommandFromName("Undo").Enabled = Client.AllowUndo;
		}

		// Handle the Redo event
		private void Client_AllowRedoChanged(object sender, EventArgs e)
		{
			Resources.GetCommandFromName("Redo").Enabled = Client.AllowRedo;
		}

		#endregion

		#endregion

		#region Menu Names
		// File menu
		static private readonly string[] _FILE_MENU_ITEM_NAMES = {
																	 "&New",
																	 "&Open",
																	 "-",
																	 "&Save",
																	 "Save &As",
																	 "-",
																	 "E&xit"};
		/// <summary>
		/// Parallel to _FILE_MENU_ITEM_NAMES and the icon indices: an empty command name goes with
		/// a "-" separator, and -1 means no icon. A change to one of these arrays needs the same
		/// change in the others.
		/// </summary>
		static private readonly string[] _FILE_MENU_ITEM_COMMAND_NAMES = {
																			 "New",
																			 "Open",
																			 "",
																			 "Save",
																			 "SaveAs",
																			 "",
																			 "Exit"};

		// File menu
		static private readonly int[] _FILE_MENU_ITEM_ICON_INDICES = {
																		 0,
																		 1,
																		 -1,
																		 2,
																		 -1,
																		 -1,
																		 -1};

		// Edit menu
		static private readonly  string[] _EDIT_MENU_ITEM_NAMES = {
																	  "&Undo",
																	  "&Redo",
																	  "-",
																	  "Cu&t",
																	  "&Copy",
																	  "&Paste",
																	  "-",
																	  "Select &All",
																	  "&Delete"};

		/// <summary>
		/// Same pairing as the File menu. All three Edit arrays hold 9 entries.
		/// </summary>
		static private readonly string[] _EDIT_MENU_ITEM_COMMAND_NAMES = {
																			 "Undo",
																			 "Redo",
																			 "",
																			 "Cut",
																			 "Copy",
																			 "Paste",
																			 "",
																			 "SelectAll",
																			 "Delete"};

		// Edit menu
		static private readonly int[] _EDIT_MENU_ITEM_ICON_INDICES = {
																		 3,
																		 4,
																		 -1,
																		 5,
																		 6,
																		 7,
																		 -1,
																		 -1,
																		 -1};

		// Generate menu
		static private readonly string[] _GENERATE_MENU_ITEM_NAMES = {
																		 "&Prototype",
																		 "&Specification"};
		static private readonly string[] _GENERATE_MENU_ITEM_COMMAND_NAMES = {
																				 "Prototype",
																				 "Specification"};

		// Generate menu
		static private readonly int[] _GENERATE_MENU_ITEM_ICON_INDICES = {
																			 8,
																			 13};

		// Help menu
		static private readonly string[] _HELP_MENU_ITEM_NAMES = {
																	 "&Help",
																	 "&Getting Started",
																	 "-",
																	 "&About Ubiquity"};
		static private readonly string[] _HELP_MENU_ITEM_COMMAND_NAMES = {
																			 "Help",
																			 "GettingStarted",
																			 "-",
																			 "AboutUbiquity"};
		// Help menu
		static private readonly int[] _HELP_MENU_ITEM_ICON_INDICES = {
																		 14,
																		 -1,
																		 -1,
																		 -1};
		#endregion

		#region ToolBar Names
		/// <summary>
		/// The three Main toolbar arrays pair by index and hold 10 entries each.
		/// </summary>
		static private readonly string[] TOOLBAR_MENU_ITEM_NAMES = {
																	   "New",
																	   "Open",
																	   "Save",
																	   "-",
																	   "Cut",
																	   "Copy",
																	   "Paste",
																	   "-",
																	   "Undo",
																	   "Redo"};

		static private readonly string[] TOOLBAR_MENU_ITEM_COMMAND_NAMES = {
																			   "New",
																			   "Open",
																			   "Save",
																			   "",
																			   "Cut",
																			   "Copy",
																			   "Paste",
																			   "-",
																			   "Undo",
																			   "Redo"};

		/// <summary>
		/// These indices refer to BaseMenuImageList, as the menu indices do. Cut, Copy and Paste
		/// use 5 to 7 and Undo and Redo use 3 and 4, matching the Edit menu even though the toolbar
		/// lists them in a different order.
		/// </summary>
		static private readonly int[] TOOLBAR_ITEM_ICON_INDICES = {
																	  0,
																	  1,
																	  2,
																	  -1,
																	  5,
																	  6,
																	  7,
																	  -1,
																	  3,
																	  4};

		static private readonly string[] GENERATE_TOOLBAR_MENU_ITEM_NAMES = {
																				"Prototype",
																				"Specification"};

		static private readonly string[] GENERATE_TOOLBAR_MENU_ITEM_COMMAND_NAMES = {
																						"Prototype",
																						"Specification"};

		/// <summary>
		/// Same icons as the Generate menu items.
		/// </summary>
		static private readonly int[] GENERATE_TOOLBAR_ITEM_ICON_INDICES = {
																			   8,
																			   13};
		#endregion
	}
}
