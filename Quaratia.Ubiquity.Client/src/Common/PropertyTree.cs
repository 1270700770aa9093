/*
 * Shows one document object's annotation as a two-column Field/Value grid in a DevExpress tree
 * list and writes edits back into that annotation. Setting CurrentObject looks up the annotation,
 * GetProperties turns its label and custom fields into flat KeyValue rows, and UpdateValues binds
 * those rows to the tree. GetCustomNodeCellEdit picks an editor from each row's DataType, each
 * editor's ValueChanged handler copies its text into _CurrentValue, and CellValueChanging marks
 * the row being edited. CellValueChanged or leaving the tree then calls HandleSave, which passes
 * _CurrentValue to SaveValue. SaveValue checks and announces name changes before raising
 * ObjectUpdated, and ClearRepository forces an open editor to commit.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Windows.Forms;
using Quaratia.Ubiquity.DocumentModel;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraTreeList;
using DevExpress.XtraTreeList.Columns;
using DevExpress.XtraTreeList.Nodes;

namespace Quaratia.Ubiquity.Client.Common
{

	/// <summary>
	/// User control that stacks a toolbar panel holding the customize button above a bordered panel
	/// holding the tree list, and edits one object's annotation at a time.
	/// </summary>
	public class PropertyTree : System.Windows.Forms.UserControl
	{
		/// <summary>
		/// Raised with the current object when a workflow row's button is clicked, and nothing
		/// happens if no handler is attached. The sender passed on is the button editor, not this
		/// control.
		/// </summary>
		public event WorkflowEditorRequestHandler WorkflowEditorRequest;
		/// <summary>
		/// Raised only for a name that passes Annotation.IsValidName, before it is applied. A
		/// handler sets Abort on the args to keep the old name.
		/// </summary>
		public event ObjectNameChangeRequestHandler ObjectNameChangeRequest;
		/// <summary>
		/// Raised after the annotation's Name has been assigned.
		/// </summary>
		public event ObjectNameChangedHandler ObjectNameChanged;

		private PersistableObject _CurrentObject = null;
		/// <summary>
		/// Annotation of _CurrentObject, or null when the object is null or not annotated.
		/// SaveValue, SyncID and FocusedNodeChanged all read it.
		/// </summary>
		private Annotation _CurrentAnnotation = null;
		/// <summary>
		/// Set together with _CurrentEditingNode by CellValueChanging, and cleared together after a
		/// save. HandleSave acts only when both are set.
		/// </summary>
		private bool _IsEditing = false;
		private TreeListNode _CurrentEditingNode = null;
		/// <summary>
		/// Text from whichever editor last raised EditValueChanged. A save does not reset it, so it
		/// keeps the last text until an editor changes again.
		/// </summary>
		private string _CurrentValue = null;
		/// <summary>
		/// Memo text captured when the memo opens and after each KeyUp, then restored when Enter
		/// ends a memo edit.
		/// </summary>
		private string _PreviousValue = null;
		private bool _ShowName = true;
		private bool _ShowHyperlink = true;
		private DevExpress.XtraTreeList.TreeList treeList1;
		private DevExpress.XtraEditors.Repository.RepositoryItemTextEdit repositoryItemTextEdit1;
		private DevExpress.XtraEditors.Repository.RepositoryItemDateEdit repositoryItemDateEdit1;
		private DevExpress.XtraEditors.Repository.RepositoryItemMemoExEdit repositoryItemMemoExEdit1;
		private DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit repositoryItemHyperlinkEdit1;
		private DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit repositoryItemWorkflowEdit1;
		private DevExpress.XtraEditors.Repository.RepositoryItemMemoEdit repositoryItemMemoEdit1;
		private DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit repositoryItemSpinEdit1;
		private DevExpress.XtraEditors.Repository.RepositoryItemComboBox repositoryItemComboBox1;
		/// <summary>
		/// Loads named schemes into treeList1 whenever Style is set.
		/// </summary>
		private PropertyTreeStyles styles = new PropertyTreeStyles();
		private string _StyleName = "";
		private System.Windows.Forms.Panel ToolbarPanel;
		private System.Windows.Forms.Button CustomizePropertiesButton;
		private DevExpress.XtraTreeList.Columns.TreeListColumn treeListColumn1;
		private DevExpress.XtraTreeList.Columns.TreeListColumn treeListColumn2;
		private System.Windows.Forms.Panel panel1;
		private System.Windows.Forms.ToolTip ToolbarToolTip;
		private System.ComponentModel.IContainer components;

		/// <summary>
		/// Raised with empty EventArgs at the end of each SaveValue call that does not throw.
		/// </summary>
		public event EventHandler ObjectUpdated;

		/// <summary>
		/// InitializeComponent must run first because it creates the button and tool tip used
		/// below. The button shows the first image of the shared toolbar image list.
		/// </summary>
		public PropertyTree()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
			CustomizePropertiesButton.ImageList = ImageListContainer.PropertyTreeToolbarImageList;
			CustomizePropertiesButton.ImageIndex = 0;
			this.ToolbarToolTip.SetToolTip(this.CustomizePropertiesButton, "Edit Fields");
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Component Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.treeList1 = new DevExpress.XtraTreeList.TreeList();
			this.treeListColumn1 = new DevExpress.XtraTreeList.Columns.TreeListColumn();
			this.treeListColumn2 = new DevExpress.XtraTreeList.Columns.TreeListColumn();
			this.repositoryItemTextEdit1 = new DevExpress.XtraEditors.Repository.RepositoryItemTextEdit();
			this.repositoryItemDateEdit1 = new DevExpress.XtraEditors.Repository.RepositoryItemDateEdit();
			this.repositoryItemMemoExEdit1 = new DevExpress.XtraEditors.Repository.RepositoryItemMemoExEdit();
			this.repositoryItemHyperlinkEdit1 = new DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit();
			this.repositoryItemWorkflowEdit1 = new DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit();
			this.repositoryItemMemoEdit1 = new DevExpress.XtraEditors.Repository.RepositoryItemMemoEdit();
			this.repositoryItemSpinEdit1 = new DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit();
			this.repositoryItemComboBox1 = new DevExpress.XtraEditors.Repository.RepositoryItemComboBox();
			this.ToolbarPanel = new System.Windows.Forms.Panel();
			this.CustomizePropertiesButton = new System.Windows.Forms.Button();
			this.panel1 = new System.Windows.Forms.Panel();
			this.ToolbarToolTip = new System.Windows.Forms.ToolTip(this.components);
			((System.ComponentModel.ISupportInitialize)(this.treeList1)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.repositoryItemTextEdit1)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.repositoryItemDateEdit1)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.repositoryItemMemoExEdit1)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.repositoryItemHyperlinkEdit1)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.repositoryItemWorkflowEdit1)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.repositoryItemMemoEdit1)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.repositoryItemSpinEdit1)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.repositoryItemComboBox1)).BeginInit();
			this.ToolbarPanel.SuspendLayout();
			this.panel1.SuspendLayout();
			this.SuspendLayout();
			// 
			// treeList1
			// 
			this.treeList1.BehaviorOptions = ((DevExpress.XtraTreeList.BehaviorOptionsFlags)(4517));
			this.treeList1.Columns.AddRange(new DevExpress.XtraTreeList.Columns.TreeListColumn[] {
            this.treeListColumn1,
            this.treeListColumn2});
			this.treeList1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.treeList1.LookAndFeel.UseDefaultLookAndFeel = false;
			this.treeList1.LookAndFeel.UseWindowsXPTheme = false;
			this.treeList1.Location = new System.Drawing.Point(0, 0);
			this.treeList1.Name = "treeList1";
			this.treeList1.PrintOptions = ((DevExpress.XtraTreeList.PrintOptionsFlags)(3678));
			this.treeList1.RepositoryItems.AddRange(new DevExpress.XtraEditors.Repository.RepositoryItem[] {
            this.repositoryItemTextEdit1,
            this.repositoryItemDateEdit1,
            this.repositoryItemMemoExEdit1,
            this.repositoryItemHyperlinkEdit1,
            this.repositoryItemWorkflowEdit1,
            this.repositoryItemMemoEdit1,
            this.repositoryItemSpinEdit1,
            this.repositoryItemComboBox1});
			this.treeList1.Size = new System.Drawing.Size(302, 262);
			this.treeList1.Styles.AddReplace("EvenStyle", new DevExpress.Utils.ViewStyle("EvenStyle", "", new System.Drawing.Font("Arial", 10F), "", ((DevExpress.Utils.StyleOptions)(1023)), true, false, false, DevExpress.Utils.HorzAlignment.Default, DevExpress.Utils.VertAlignment.Default, null, System.Drawing.Color.LightSteelBlue, System.Drawing.SystemColors.WindowText));
			this.treeList1.Styles.AddReplace("OddStyle", new DevExpress.Utils.ViewStyle("OddStyle", "", new System.Drawing.Font("Arial", 10F), "", ((DevExpress.Utils.StyleOptions)(1023)), true, false, false, DevExpress.Utils.HorzAlignment.Default, DevExpress.Utils.VertAlignment.Default, null, System.Drawing.Color.LightGray, System.Drawing.SystemColors.WindowText));
			this.treeList1.TabIndex = 0;
			this.treeList1.Tag = ((DevExpress.XtraTreeList.ViewOptionsFlags)(7242));
			this.treeList1.ViewOptions = ((DevExpress.XtraTreeList.ViewOptionsFlags)(7242));
			this.treeList1.BeforeCollapse += new DevExpress.XtraTreeList.BeforeCollapseEventHandler(this.treeList1_BeforeCollapse);
			this.treeList1.FocusedNodeChanged += new DevExpress.XtraTreeList.FocusedNodeChangedEventHandler(this.treeList1_FocusedNodeChanged);
			this.treeList1.VisibleChanged += new System.EventHandler(this.treeList1_VisibleChanged);
			this.treeList1.GetCustomNodeCellEdit += new DevExpress.XtraTreeList.GetCustomNodeCellEditEventHandler(this.treeList1_GetCustomNodeCellEdit);
			this.treeList1.Leave += new System.EventHandler(this.treeList1_Leave);
			this.treeList1.CellValueChanged += new DevExpress.XtraTreeList.CellValueChangedEventHandler(this.treeList1_CellValueChanged);
			this.treeList1.CellValueChanging += new DevExpress.XtraTreeList.CellValueChangedEventHandler(this.treeList1_CellValueChanging);
			this.treeList1.EnabledChanged += new System.EventHandler(this.treeList1_EnabledChanged);
			// 
			// treeListColumn1
			// 
			this.treeListColumn1.Caption = "Field";
			this.treeListColumn1.FieldName = "treeListColumn1";
			this.treeListColumn1.Name = "treeListColumn1";
			this.treeListColumn1.VisibleIndex = 0;
			// 
			// treeListColumn2
			// 
			this.treeListColumn2.Caption = "Value";
			this.treeListColumn2.FieldName = "treeListColumn2";
			this.treeListColumn2.Name = "treeListColumn2";
			this.treeListColumn2.VisibleIndex = 1;
			// 
			// repositoryItemTextEdit1
			// 
			this.repositoryItemTextEdit1.AllowFocused = false;
			this.repositoryItemTextEdit1.AutoHeight = false;
			this.repositoryItemTextEdit1.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;
			this.repositoryItemTextEdit1.Name = "repositoryItemTextEdit1";
			this.repositoryItemTextEdit1.EditValueChanged += new System.EventHandler(this.repositoryItemTextEdit1_ValueChanged);
			// 
			// repositoryItemDateEdit1
			// 
			this.repositoryItemDateEdit1.AllowFocused = false;
			this.repositoryItemDateEdit1.AutoHeight = false;
			this.repositoryItemDateEdit1.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;
			this.repositoryItemDateEdit1.Buttons.AddRange(new DevExpress.XtraEditors.Controls.EditorButton[] {
            new DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)});
			this.repositoryItemDateEdit1.ButtonsStyle = DevExpress.XtraEditors.Controls.BorderStyles.HotFlat;
			this.repositoryItemDateEdit1.Name = "repositoryItemDateEdit1";
			this.repositoryItemDateEdit1.EditValueChanged += new System.EventHandler(this.repositoryItemDateEdit1_ValueChanged);
			// 
			// repositoryItemMemoExEdit1
			// 
			this.repositoryItemMemoExEdit1.AllowFocused = false;
			this.repositoryItemMemoExEdit1.AutoHeight = false;
			this.repositoryItemMemoExEdit1.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;
			this.repositoryItemMemoExEdit1.ButtonsStyle = DevExpress.XtraEditors.Controls.BorderStyles.HotFlat;
			this.repositoryItemMemoExEdit1.Name = "repositoryItemMemoExEdit1";
			this.repositoryItemMemoExEdit1.ShowIcon = false;
			this.repositoryItemMemoExEdit1.EditValueChanged += new System.EventHandler(this.repositoryItemMemoExEdit1_ValueChanged);
			// 
			// repositoryItemHyperlinkEdit1
			// 
			this.repositoryItemHyperlinkEdit1.AllowFocused = false;
			this.repositoryItemHyperlinkEdit1.AutoHeight = false;
			this.repositoryItemHyperlinkEdit1.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;
			this.repositoryItemHyperlinkEdit1.ButtonsStyle = DevExpress.XtraEditors.Controls.BorderStyles.HotFlat;
			this.repositoryItemHyperlinkEdit1.Name = "repositoryItemHyperlinkEdit1";
			this.repositoryItemHyperlinkEdit1.ButtonClick += new DevExpress.XtraEditors.Controls.ButtonPressedEventHandler(this.repositoryItemHyperlinkEdit1_ButtonClick);
			this.repositoryItemHyperlinkEdit1.EditValueChanged += new System.EventHandler(this.repositoryItemHyperlinkEdit1_ValueChanged);
			// 
			// repositoryItemWorkflowEdit1
			// 
			this.repositoryItemWorkflowEdit1.AllowFocused = false;
			this.repositoryItemWorkflowEdit1.AutoHeight = false;
			this.repositoryItemWorkflowEdit1.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;
			this.repositoryItemWorkflowEdit1.ButtonsStyle = DevExpress.XtraEditors.Controls.BorderStyles.HotFlat;
			this.repositoryItemWorkflowEdit1.Name = "repositoryItemWorkflowEdit1";
			this.repositoryItemWorkflowEdit1.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.HideTextEditor;
			this.repositoryItemWorkflowEdit1.ButtonClick += new DevExpress.XtraEditors.Controls.ButtonPressedEventHandler(this.repositoryItemWorkflowEdit1_ButtonClick);
			// 
			// repositoryItemMemoEdit1
			// 
			this.repositoryItemMemoEdit1.AllowFocused = false;
			this.repositoryItemMemoEdit1.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;
			this.repositoryItemMemoEdit1.Name = "repositoryItemMemoEdit1";
			this.repositoryItemMemoEdit1.Enter += new System.EventHandler(this.repositoryItemMemoEdit1_Enter);
			this.repositoryItemMemoEdit1.KeyUp += new System.Windows.Forms.KeyEventHandler(this.repositoryItemMemoEdit1_KeyUp);
			this.repositoryItemMemoEdit1.KeyDown += new System.Windows.Forms.KeyEventHandler(this.repositoryItemMemoEdit1_KeyDown);
			this.repositoryItemMemoEdit1.EditValueChanged += new System.EventHandler(this.repositoryItemMemoEdit1_ValueChanged);
			// 
			// repositoryItemSpinEdit1
			// 
			this.repositoryItemSpinEdit1.AllowFocused = false;
			this.repositoryItemSpinEdit1.AutoHeight = false;
			this.repositoryItemSpinEdit1.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;
			this.repositoryItemSpinEdit1.Buttons.AddRange(new DevExpress.XtraEditors.Controls.EditorButton[] {
            new DevExpress.XtraEditors.Controls.EditorButton()});
			this.repositoryItemSpinEdit1.ButtonsStyle = DevExpress.XtraEditors.Controls.BorderStyles.HotFlat;
			this.repositoryItemSpinEdit1.Name = "repositoryItemSpinEdit1";
			this.repositoryItemSpinEdit1.UseCtrlIncrement = true;
			this.repositoryItemSpinEdit1.EditValueChanged += new System.EventHandler(this.repositoryItemSpinEdit1_ValueChanged);
			// 
			// repositoryItemComboBox1
			// 
			this.repositoryItemComboBox1.AllowFocused = false;
			this.repositoryItemComboBox1.AutoHeight = false;
			this.repositoryItemComboBox1.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;
			this.repositoryItemComboBox1.Buttons.AddRange(new DevExpress.XtraEditors.Controls.EditorButton[] {
            new DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)});
			this.repositoryItemComboBox1.ButtonsStyle = DevExpress.XtraEditors.Controls.BorderStyles.HotFlat;
			this.repositoryItemComboBox1.Name = "repositoryItemComboBox1";
			this.repositoryItemComboBox1.EditValueChanged += new System.EventHandler(this.repositoryItemComboBox1_ValueChanged);
			this.repositoryItemComboBox1.QueryPopUp += new System.ComponentModel.CancelEventHandler(this.repositoryItemComboBox1_QueryPopUp);
			this.repositoryItemComboBox1.Enter += new System.EventHandler(this.repositoryItemComboBox1_Enter);
			this.repositoryItemComboBox1.ButtonPressed += new DevExpress.XtraEditors.Controls.ButtonPressedEventHandler(this.repositoryItemComboBox1_ButtonPressed);
			// 
			// ToolbarPanel
			// 
			this.ToolbarPanel.Controls.Add(this.CustomizePropertiesButton);
			this.ToolbarPanel.Dock = System.Windows.Forms.DockStyle.Top;
			this.ToolbarPanel.Location = new System.Drawing.Point(0, 0);
			this.ToolbarPanel.Name = "ToolbarPanel";
			this.ToolbarPanel.Size = new System.Drawing.Size(304, 24);
			this.ToolbarPanel.TabIndex = 1;
			// 
			// CustomizePropertiesButton
			// 
			this.CustomizePropertiesButton.Dock = System.Windows.Forms.DockStyle.Left;
			this.CustomizePropertiesButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.CustomizePropertiesButton.ForeColor = System.Drawing.SystemColors.Control;
			this.CustomizePropertiesButton.Location = new System.Drawing.Point(0, 0);
			this.CustomizePropertiesButton.Name = "CustomizePropertiesButton";
			this.CustomizePropertiesButton.Size = new System.Drawing.Size(24, 24);
			this.CustomizePropertiesButton.TabIndex = 0;
			this.CustomizePropertiesButton.Click += new System.EventHandler(this.CustomizePropertiesButton_Click);
			// 
			// panel1
			// 
			this.panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.panel1.Controls.Add(this.treeList1);
			this.panel1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.panel1.Location = new System.Drawing.Point(0, 24);
			this.panel1.Name = "panel1";
			this.panel1.Size = new System.Drawing.Size(304, 264);
			this.panel1.TabIndex = 2;
			// 
			// PropertyTree
			// 
			this.Controls.Add(this.panel1);
			this.Controls.Add(this.ToolbarPanel);
			this.Name = "PropertyTree";
			this.Size = new System.Drawing.Size(304, 288);
			this.Load += new System.EventHandler(this.PropertyTree_Load);
			((System.ComponentModel.ISupportInitialize)(this.treeList1)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.repositoryItemTextEdit1)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.repositoryItemDateEdit1)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.repositoryItemMemoExEdit1)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.repositoryItemHyperlinkEdit1)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.repositoryItemWorkflowEdit1)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.repositoryItemMemoEdit1)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.repositoryItemSpinEdit1)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.repositoryItemComboBox1)).EndInit();
			this.ToolbarPanel.ResumeLayout(false);
			this.panel1.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion

		private void PropertyTree_Load(object sender, System.EventArgs e)
		{

		}

		#region Properties

		/// <summary>
		/// Empty string until set.
		/// </summary>
		public string Style
		{
			get
			{
				return _StyleName;
			}
			// Applies the named scheme to the tree as soon as it is set.
			set
			{
				_StyleName = value;
				styles.LoadScheme(null, value, treeList1);
			}
		}

		public bool ShowHyperlink
		{
			set { _ShowHyperlink = value; }
			get { return _ShowHyperlink; }
		}

		public bool ShowName
		{
			set { _ShowName = value; }
			get { return _ShowName; }
		}

		/// <summary>
		/// Any open editor is closed first, so a pending edit is saved to the outgoing object
		/// before the new one replaces it. The control is disabled whenever the object has no
		/// annotation, including when the object is null.
		/// </summary>
		public PersistableObject CurrentObject
		{
			set
			{
				if (_CurrentObject != null)
				{
					ClearRepository();
				}
				_CurrentObject = value;
				// GetAnnotation is called only for objects the containing document reports as
				// annotated. Any other object, or null, leaves _CurrentAnnotation null.
				if (_CurrentObject != null && _CurrentObject.ContainingDocument.IsAnnotated(_CurrentObject))
					_CurrentAnnotation =
						_CurrentObject.ContainingDocument.GetAnnotation(_CurrentObject);
				else _CurrentAnnotation = null;
				// UpdateValues runs before Enabled changes, so an object without an annotation
				// leaves the control disabled with an empty tree.
				UpdateValues();
				if (_CurrentAnnotation == null) Enabled = false;
				else Enabled = true;
			}
			get
			{
				return _CurrentObject;
			}
		}

		/// <summary>
		/// Writes the annotation's current Name into the Name row's Value cell. _CurrentAnnotation
		/// must be set before this is called.
		/// </summary>
		public void SyncID()
		{
			// Only top-level nodes are searched, which with the flat rows from GetProperties means
			// every row. If no row's Field is Name, nothing changes.
			foreach (TreeListNode node in treeList1.Nodes)
				if (node.GetValue("Field").Equals("Name"))
				{
					node.SetValue("Value", _CurrentAnnotation.Name);
					break;
				}

		}

		#endregion

		#region PrivateMethods

		/// <summary>
		/// PopulateColumns builds one column per public KeyValue property. DataType is hidden but
		/// still read by GetCustomNodeCellEdit and FocusedNodeChanged. An annotation with no rows,
		/// or no annotation at all, clears the tree.
		/// </summary>
		private void UpdateValues()
		{
			if (_CurrentAnnotation != null)
			{
				ArrayList dataSource = GetProperties(_CurrentAnnotation);
				if (dataSource.Count > 0)
				{
					treeList1.DataSource = dataSource;
					treeList1.PopulateColumns();
					// Columns are found by name, so these lines rely on the KeyValue property
					// names DataType, Field and Value.
					treeList1.Columns["DataType"].VisibleIndex = -1;
					treeList1.Columns["Field"].Options = (ColumnOptions)66;
					treeList1.Columns["Field"].VisibleIndex = 0;
					treeList1.Columns["Value"].Options = (ColumnOptions)98;
					treeList1.Columns["Value"].VisibleIndex = 1;
					// BestFitColumns sizes the columns to their content. FullExpand opens every
					// node, and BeforeCollapse keeps them open.
					treeList1.BestFitColumns();
					treeList1.FullExpand();

				}
				else treeList1.ClearNodes();
			}
			else treeList1.ClearNodes();
		}

		/// <summary>
		/// Label is always row 0. Custom fields follow in key order with IDs 1, 2, and so on, and
		/// all use ParentID -1, so the list stays flat. Date fields become DateTime, or "" when the
		/// stored text does not parse.
		/// </summary>
		private ArrayList GetProperties(Annotation ann)
		{
			ArrayList retVal = new ArrayList();
			retVal.Add(new KeyValue("Label", ann.Label, DocumentDataType.Text, 0));
			// Custom field IDs start after the Label row's ID of 0. For example, keys Owner and
			// Due give rows Label 0, Owner 1 and Due 2.
			int firstFieldId = 1;
			for (int i = 0; i < ann.EffectivePropertyKey.KeyNames.Length; i++)
			{
				string keyName = ann.EffectivePropertyKey.KeyNames[i];
				object cellValue;
				// Values are read as strings, and only Date fields are converted, so the Value
				// column holds strings and boxed DateTimes side by side.
				string val = ann.GetPropertyValue(keyName);
				if (ann.EffectivePropertyKey.GetPropertyDataType(keyName) == DocumentDataType.Date)
					cellValue = GetDateTime(val);
				else
					cellValue = val;
				retVal.Add(new KeyValue(keyName, cellValue, ann.EffectivePropertyKey.GetPropertyDataType(keyName), i + firstFieldId));
			}
			return retVal;
		}

		/// <summary>
		/// Parses with the current culture and returns a boxed DateTime. If DateTime.Parse throws,
		/// including on null or empty text, it returns an empty string so the cell shows blank.
		/// </summary>
		private object GetDateTime(string stringVal)
		{
			object retVal;
			try
			{
				retVal = DateTime.Parse(stringVal);
			}
			catch
			{
				retVal = "";
			}
			return retVal;
		}

		/// <summary>
		/// A row of the tree's data source. Field, Value and DataType become the tree's columns.
		/// </summary>
		class KeyValue
		{
			/// <summary>
			/// ID and ParentID follow the tree list's default key and parent field names, so they
			/// decide where each row sits.
			/// </summary>
			private int id;
			private int parentID;
			public int ID { get { return id; } }
			public int ParentID { get { return parentID; } }
			private string _key;
			private object _value;
			private DocumentDataType _datatype;

			/// <summary>
			/// Builds a top-level row: a parentID of -1 refers to no other row.
			/// </summary>
			public KeyValue(string key, object val, DocumentDataType ddt, int id)
			{
				this.id = id;
				this.parentID = -1;
				_key = key;
				_value = val;
				_datatype = ddt;
			}

			/// <summary>
			/// Places the row under the row whose ID equals parentID.
			/// </summary>
			public KeyValue(string key, object val, DocumentDataType ddt, int id, int parentID)
			{
				this.id = id;
				this.parentID = parentID;
				_key = key;
				_value = val;
				_datatype = ddt;
			}

			public DocumentDataType DataType
			{
				get { return _datatype; }
			}
			public string Field
			{
				get { return _key; }
			}
			/// <summary>
			/// Value is the only settable property, so it is the only one the tree can write an
			/// edited cell back into.
			/// </summary>
			public object Value
			{
				set { _value = value; }
				get { return _value; }
			}
		}

		#endregion

		#region EventHandling

		/// <summary>
		/// Only the Value column gets a custom editor. Name and Label use the single-line text
		/// editor, and other text fields use the multi-line memo. RequirementCategory, and any type
		/// not listed, keeps the column's default editor.
		/// </summary>
		private void treeList1_GetCustomNodeCellEdit(object sender, DevExpress.XtraTreeList.GetCustomNodeCellEditEventArgs e)
		{
			if (e.Column.FieldName == "Value")
			{
				// The DataType enum is matched by its ToString name, so these case labels must
				// spell the enum members exactly.
				switch (e.Node.GetValue("DataType").ToString())
				{
					case "Text":
						if (e.Node.GetValue("Field").ToString().Equals("Name"))
							e.RepositoryItem = repositoryItemTextEdit1;
						else if (e.Node.GetValue("Field").ToString().Equals("Label"))
							e.RepositoryItem = repositoryItemTextEdit1;
						else
							e.RepositoryItem = repositoryItemMemoEdit1;
						break;
					case "Number":
						e.RepositoryItem = repositoryItemSpinEdit1;
						break;
					case "Date":
						e.RepositoryItem = repositoryItemDateEdit1;
						break;
					case "SelectList":
						e.RepositoryItem = repositoryItemComboBox1;
						break;
					case "Hyperlink":
						e.RepositoryItem = repositoryItemHyperlinkEdit1;
						break;
					case "Workflow":
						e.RepositoryItem = repositoryItemWorkflowEdit1;
						break;
					case "RequirementCategory" :					
						break;
				}

			}
			else
				e.RepositoryItem = null;
		}

		private void treeList1_CellValueChanging(object sender, CellValueChangedEventArgs e)
		{
			// Records which row the edit belongs to. SaveValue later reads that row's Field, not
			// the focused row's.
			_CurrentEditingNode = e.Node;
			_IsEditing = true;

		}

		/// <summary>
		/// Each ValueChanged handler below copies its editor's current text into _CurrentValue.
		/// None of them writes to the row or the annotation.
		/// </summary>
		private void repositoryItemMemoEdit1_ValueChanged(object sender, EventArgs e)
		{
			DevExpress.XtraEditors.MemoEdit editor = (DevExpress.XtraEditors.MemoEdit)sender;
			_CurrentValue = editor.Text;

		}

		/// <summary>
		/// The memo editor opens with a height of 200, or shorter so it ends at the control's
		/// bottom. For example, with Height 300 and top 150, 300 - 350 is negative, so the height
		/// becomes 150.
		/// </summary>
		private void repositoryItemMemoEdit1_Enter(object sender, EventArgs e)
		{
			DevExpress.XtraEditors.MemoEdit editor = (DevExpress.XtraEditors.MemoEdit)sender;
			int top = editor.Top;
			// The border appears only while the memo is open, because the repository item itself
			// is borderless.
			editor.BorderStyle = BorderStyles.HotFlat;
			if (Height - (top + 200) > 0)
			{
				editor.Height = 200;
			}
			else
			{
				editor.Height = Height - top;
			}
			// Sets the starting text that KeyDown restores if Enter is pressed before any KeyUp.
			_PreviousValue = editor.Text;
		}

		/// <summary>
		/// Enter without Shift ends the edit: the text is reset to the value recorded at the last
		/// KeyUp, so the key's newline is not kept. Shift+Enter inserts a line break.
		/// </summary>
		private void repositoryItemMemoEdit1_KeyDown(object sender, KeyEventArgs e)
		{
			DevExpress.XtraEditors.MemoEdit editor = (DevExpress.XtraEditors.MemoEdit)sender;
			if (e.KeyCode.Equals(System.Windows.Forms.Keys.Enter) && !e.Shift)
			{
				editor.Text = _PreviousValue;
				// Closing the editor commits the restored text through CellValueChanged and
				// HandleSave.
				ClearRepository();
			}
		}

		/// <summary>
		/// Records the text after each keystroke, so KeyDown on Enter sees the text as it was
		/// before that key.
		/// </summary>
		private void repositoryItemMemoEdit1_KeyUp(object sender, KeyEventArgs e)
		{
			DevExpress.XtraEditors.MemoEdit editor = (DevExpress.XtraEditors.MemoEdit)sender;
			_PreviousValue = editor.Text;
		}

		private void repositoryItemHyperlinkEdit1_ValueChanged(object sender, EventArgs e)
		{
			DevExpress.XtraEditors.ButtonEdit editor = (DevExpress.XtraEditors.ButtonEdit)sender;
			_CurrentValue = editor.Text;
		}

		private void repositoryItemDateEdit1_ValueChanged(object sender, EventArgs e)
		{
			DevExpress.XtraEditors.DateEdit editor = (DevExpress.XtraEditors.DateEdit)sender;
			// Dates are stored as short date strings in the current culture's format.
			_CurrentValue = editor.DateTime.ToShortDateString();

		}

		private void repositoryItemSpinEdit1_ValueChanged(object sender, EventArgs e)
		{
			DevExpress.XtraEditors.SpinEdit editor = (DevExpress.XtraEditors.SpinEdit)sender;
			// Text is the spin editor's formatted display text, and that text is what gets stored.
			_CurrentValue = editor.Text;
		}

		private void repositoryItemMemoExEdit1_ValueChanged(object sender, EventArgs e)
		{
			DevExpress.XtraEditors.MemoExEdit editor =
				(DevExpress.XtraEditors.MemoExEdit)sender;
			_CurrentValue = editor.Text;
		}

		private void repositoryItemTextEdit1_ValueChanged(object sender, EventArgs e)
		{
			DevExpress.XtraEditors.TextEdit editor =
				(DevExpress.XtraEditors.TextEdit)sender;
			_CurrentValue = editor.Text;
		}

		/// <summary>
		/// A chosen list item takes precedence over typed text. If both are empty, _CurrentValue
		/// keeps its earlier value.
		/// </summary>
		private void repositoryItemComboBox1_ValueChanged(object sender, EventArgs e)
		{
			DevExpress.XtraEditors.ComboBoxEdit editor =
				(DevExpress.XtraEditors.ComboBoxEdit)sender;
			if (editor.SelectedIndex != -1)
				_CurrentValue = editor.SelectedItem.ToString();
			else if (editor.EditValue != null)
				_CurrentValue = editor.EditValue.ToString();
		}

		private void treeList1_Leave(object sender, EventArgs e)
		{
			// HandleSave does nothing unless an edit is pending, so a value already saved through
			// CellValueChanged is not saved twice.
			HandleSave();
		}

		private void treeList1_CellValueChanged(object sender, CellValueChangedEventArgs e)
		{
			HandleSave();
		}

		/// <summary>
		/// Saves only when CellValueChanging has marked a node since the last save. The value comes
		/// from _CurrentValue, which each editor's ValueChanged handler keeps up to date.
		/// </summary>
		public void HandleSave()
		{
			if (_CurrentEditingNode != null && _IsEditing)
			{
				SaveValue(_CurrentValue);
				// Clearing both flags stops a later Leave from saving the same edit again.
				_CurrentEditingNode = null;
				_IsEditing = false;
			}
		}

		/// <summary>
		/// Moving focus to the Field column and back closes the active cell editor, which makes the
		/// tree post its value. DoEvents lets the close and the CellValueChanged save finish before
		/// focus returns.
		/// </summary>
		public void ClearRepository()
		{
			treeList1.FocusedColumn = treeList1.Columns["Field"];
			System.Windows.Forms.Application.DoEvents();
			treeList1.FocusedColumn = treeList1.Columns["Value"];
		}

		/// <summary>
		/// Saves the editor's own text instead of _CurrentValue. When NullEditing is false the
		/// pending-edit flags stay set, so the next HandleSave saves again.
		/// </summary>
		private void SaveHyperlinkValue(object sender, bool NullEditing)
		{
			if (_CurrentEditingNode != null && _IsEditing)
			{
				DevExpress.XtraEditors.ButtonEdit editor = (DevExpress.XtraEditors.ButtonEdit)sender;
				string val = editor.Text;
				SaveValue(val);
				if (NullEditing)
				{
					_CurrentEditingNode = null;
					_IsEditing = false;
				}
			}

		}

		/// <summary>
		/// Saves the pending edit into the row that was being edited. A Name change must pass
		/// Annotation.IsValidName and may be vetoed by an ObjectNameChangeRequest handler through
		/// Abort. If it is rejected, the cell is reset to the annotation's current name. Any
		/// exception is only written to debug output, so a failed save leaves the annotation
		/// unchanged and raises no error.
		/// </summary>
		private void SaveValue(string keyvalue)
		{
			try
			{
				// The row is the one marked by CellValueChanging. Its Field text chooses between
				// Name, Label and custom field handling.
				string key = _CurrentEditingNode.GetValue("Field").ToString();
				if (key.Equals("Name"))
				{
					bool abort = false;
					// An invalid name is rejected before ObjectNameChangeRequest is raised, so
					// handlers see only valid names.
					if (Annotation.IsValidName(keyvalue))
					{
						if (ObjectNameChangeRequest != null)
						{
							ObjectNameChangeRequestArgs args = new
								ObjectNameChangeRequestArgs(_CurrentObject, keyvalue);
							ObjectNameChangeRequest(this, args);
							// Lets the handler's UI work run before Abort is read.
							System.Windows.Forms.Application.DoEvents();
							abort = args.Abort;
						}
					}
					else
					{
						abort = true;
						MessageBox.Show("Names can only contain spaces, underscores and alpha-numeric characters.", "Error");
					}
					if (!abort)
					{
						_CurrentAnnotation.Name = keyvalue;
						if (ObjectNameChanged != null)
						{
							ObjectNameChanged(this, new ObjectNameChangedEventArgs(_CurrentObject));
							System.Windows.Forms.Application.DoEvents();
						}
					}
					else
						_CurrentEditingNode.SetValue("Value", _CurrentAnnotation.Name);
				}
				else if (key.Equals("Label"))
					_CurrentAnnotation.Label = keyvalue;
				else
					_CurrentAnnotation.SetPropertyValue(key, keyvalue);
				// ObjectUpdated is raised for every saved field, including a rejected name.
				if (ObjectUpdated != null) ObjectUpdated(this, new System.EventArgs());
			}
			catch
			{
				Debug.WriteLine("Error - Save value failed.");
			}
		}

		private void repositoryItemHyperlinkEdit1_ButtonClick(object sender, DevExpress.XtraEditors.Controls.ButtonPressedEventArgs e)
		{
		}

		private void repositoryItemWorkflowEdit1_ButtonClick(object sender, DevExpress.XtraEditors.Controls.ButtonPressedEventArgs e)
		{
			if (WorkflowEditorRequest != null) WorkflowEditorRequest(sender, new WorkflowEditorRequestArgs(_CurrentObject));
		}

		/// <summary>
		/// All select-list rows share one combo box repository item, so its items are reloaded from
		/// the field's definition whenever such a row gains focus.
		/// </summary>
		private void treeList1_FocusedNodeChanged(object sender, DevExpress.XtraTreeList.FocusedNodeChangedEventArgs e)
		{
			if (treeList1.FocusedNode != null && treeList1.FocusedNode.GetValue("DataType").ToString().Equals("SelectList"))
			{
				repositoryItemComboBox1.Items.Clear();
				// Replaces the shared item list with the options defined for the field named in
				// the focused row's Field cell.
				String[] options = _CurrentAnnotation.EffectivePropertyKey.GetPropertySelectListItems(treeList1.FocusedNode.GetValue("Field").ToString());
				foreach (string option in options)
					repositoryItemComboBox1.Items.Add(new DevExpress.XtraEditors.Controls.ComboBoxItem(option));
			}
		}

		private void repositoryItemComboBox1_Enter(object sender, EventArgs e)
		{
		}

		private void repositoryItemComboBox1_ButtonPressed(object sender, DevExpress.XtraEditors.Controls.ButtonPressedEventArgs e)
		{
			// Writes the focused row's field name to debug output and changes nothing.
			System.Diagnostics.Debug.WriteLine("pressed " + treeList1.FocusedNode.GetValue("Field").ToString());
		}

		private void repositoryItemComboBox1_QueryPopUp(object sender, System.ComponentModel.CancelEventArgs e)
		{
			System.Diagnostics.Debug.WriteLine("popup " + treeList1.FocusedNode.GetValue("Field").ToString());
		}

		private void treeList1_VisibleChanged(object sender, System.EventArgs e)
		{
			System.Diagnostics.Debug.WriteLine("Visible");
		}

		/// <summary>
		/// Rows can never be collapsed.
		/// </summary>
		private void treeList1_BeforeCollapse(object sender, DevExpress.XtraTreeList.BeforeCollapseEventArgs e)
		{
			e.CanCollapse = false;
		}

		/// <summary>
		/// The rows are rebuilt only when the dialog returns OK. Without a current object the
		/// button does nothing.
		/// </summary>
		private void CustomizePropertiesButton_Click(object sender, System.EventArgs e)
		{
			if (_CurrentObject == null)
				return;
			// The containing document must be a DesignDocument, or the cast throws. The dialog
			// edits the field set identified by this object's PropertyIdentifier.
			CustomFieldsDialog dlg = new CustomFieldsDialog((DesignDocument)_CurrentObject.ContainingDocument, _CurrentObject.PropertyIdentifier);
			// UpdateValues re-reads the annotation, so added or removed fields show up as rows.
			if (dlg.ShowDialog() == DialogResult.OK)
				UpdateValues();
		}

		/// <summary>
		/// Matches the empty area's background to the enabled state, so a disabled tree looks
		/// greyed out.
		/// </summary>
		private void treeList1_EnabledChanged(object sender, System.EventArgs e)
		{
			if (this.treeList1.Enabled)
			{
				DevExpress.Utils.ViewStyle emptyStyle = this.treeList1.Styles["Empty"];
				emptyStyle.BackColor = SystemColors.Window;
			}
			else
			{
				DevExpress.Utils.ViewStyle emptyStyle = this.treeList1.Styles["Empty"];
				emptyStyle.BackColor = SystemColors.Control;
			}
		}
		#endregion

	}
}
