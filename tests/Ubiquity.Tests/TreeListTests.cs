/*
 * Runs a TreeList configured and bound like the client's property tree, inside a shown form. It
 * injects clicks and keys through the control's protected handlers. The constructor sets options
 * between BeginInit and EndInit. It also hooks an editor picker driven by each row's DataType and
 * fills six rows forming a parent/child hierarchy. Each test may change options first and then
 * calls Bind. The test then checks painting, in-place editing, keyboard focus, a vetoed collapse,
 * best fit or layout save and restore.
 */
using System;
using System.Collections;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraTreeList;
using DevExpress.XtraTreeList.Columns;
using DevExpress.XtraTreeList.Nodes;
using Xunit;

namespace Ubiquity.Tests
{
	/// <summary>
	/// The tree list set up and bound the way the client's property tree does it, shown in a form.
	/// </summary>
	public class TreeListTests : IDisposable
	{
		/// <summary>
		/// ParentID names the parent row's ID, or -1 for top level. Name holds Owner and Pages, and
		/// Pages holds Reviewed. Value is settable so edits post back into the row.
		/// </summary>
		public class Row
		{
			int id, parentID;
			string field, dataType;
			object value;
			public Row(int id, int parentID, string field, object value, string dataType)
			{
				this.id = id; this.parentID = parentID; this.field = field; this.value = value; this.dataType = dataType;
			}
			public int ID { get { return id; } }
			public int ParentID { get { return parentID; } }
			public string DataType { get { return dataType; } }
			public string Field { get { return field; } }
			public object Value { get { return value; } set { this.value = value; } }
		}

		/// <summary>
		/// Delivers mouse and key input the way Windows Forms does, through the control's handlers.
		/// </summary>
		class InputTreeList : TreeList
		{
			/// <summary>
			/// A press and a release at the same point, delivered without real mouse input.
			/// </summary>
			public void Click(Point p)
			{
				OnMouseDown(new MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0));
				OnMouseUp(new MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0));
			}
			public void Key(Keys key)
			{
				OnKeyDown(new KeyEventArgs(key));
			}
		}

		/// <summary>
		/// xUnit builds a new instance per test, so each test gets a fresh form, tree and rows, and
		/// Dispose closes the form.
		/// </summary>
		Form form = new Form();
		InputTreeList tree = new InputTreeList();
		RepositoryItemTextEdit textItem = new RepositoryItemTextEdit();
		RepositoryItemSpinEdit spinItem = new RepositoryItemSpinEdit();
		ArrayList rows = new ArrayList();

		public TreeListTests()
		{
			form.ClientSize = new Size(400, 260);
			((System.ComponentModel.ISupportInitialize)tree).BeginInit();
			tree.BehaviorOptions = (BehaviorOptionsFlags)4517;
			tree.ViewOptions = (ViewOptionsFlags)7242;
			tree.PrintOptions = (PrintOptionsFlags)3678;
			tree.LookAndFeel.UseDefaultLookAndFeel = false;
			tree.Dock = DockStyle.Fill;
			tree.RepositoryItems.AddRange(new RepositoryItem[] { textItem, spinItem });
			// Value cells get the spin editor when the row's DataType is Number and the text
			// editor otherwise. Any other column gets null.
			tree.GetCustomNodeCellEdit += delegate(object sender, GetCustomNodeCellEditEventArgs e)
			{
				if (e.Column.FieldName == "Value")
					e.RepositoryItem = e.Node.GetValue("DataType").ToString() == "Number" ? (RepositoryItem)spinItem : textItem;
				else
					e.RepositoryItem = null;
			};
			form.Controls.Add(tree);
			((System.ComponentModel.ISupportInitialize)tree).EndInit();
			rows.Add(new Row(0, -1, "Label", "Start page", "Text"));
			rows.Add(new Row(1, -1, "Name", "Home", "Text"));
			rows.Add(new Row(2, 1, "Owner", "Quality team", "Text"));
			rows.Add(new Row(3, 1, "Pages", 12, "Number"));
			rows.Add(new Row(4, 3, "Reviewed", 7, "Number"));
			rows.Add(new Row(5, -1, "Status", "Draft", "Text"));
			// Showing the form and pumping messages gives the tree a handle and a size before any
			// hit test.
			form.Show();
			Application.DoEvents();
		}

		public void Dispose()
		{
			form.Dispose();
		}

		void Bind()
		{
			// PopulateColumns makes a column for each Row property. DataType is hidden but remains
			// readable for the editor picker.
			tree.DataSource = rows;
			tree.PopulateColumns();
			tree.Columns["DataType"].VisibleIndex = -1;
			tree.Columns["Field"].Options = (ColumnOptions)66;
			tree.Columns["Field"].VisibleIndex = 0;
			tree.Columns["Value"].Options = (ColumnOptions)98;
			tree.Columns["Value"].VisibleIndex = 1;
			tree.BestFitColumns();
			// Full expansion makes all six rows visible, which Node and CellPoint depend on.
			tree.FullExpand();
		}

		TreeListNode Node(string field)
		{
			// Only visible nodes are searched, so a row under a collapsed parent or an unknown
			// field gives null.
			for (int i = 0; i < tree.VisibleNodesCount; i++)
				if (tree.GetNodeByVisibleIndex(i).GetValue("Field").Equals(field)) return tree.GetNodeByVisibleIndex(i);
			return null;
		}

		/// <summary>
		/// A point of the cell, found by hit-testing the control.
		/// </summary>
		Point CellPoint(TreeListNode node, string field)
		{
			// Scans the control in 4 by 2 pixel steps for the first point hitting the cell. It
			// returns that point moved 8 right and 2 down into the cell, and throws if none is
			// hit.
			for (int y = 0; y < tree.Height; y += 2)
				for (int x = 0; x < tree.Width; x += 4)
				{
					TreeListHitInfo hi = tree.GetHitInfo(new Point(x, y));
					if (hi.HitInfoType == HitInfoType.Cell && hi.Node == node && hi.Column.FieldName == field) return new Point(x + 8, y + 2);
				}
			throw new Exception("no cell " + field + " for " + node.GetValue("Field"));
		}

		[Fact]
		public void BoundRowsArePaintedInTheirColumns()
		{
			Bind();
			Assert.Equal(6, tree.VisibleNodesCount);
			Assert.Equal(new string[] { "Field", "Value" }, new string[] { tree.GetColumnByVisibleIndex(0).FieldName, tree.GetColumnByVisibleIndex(1).FieldName });
			// Fully expanded, depth-first order is Label, Name, Owner, Pages, Reviewed, Status, so
			// Reviewed sits at index 4.
			Assert.Equal("Reviewed", tree.GetNodeByVisibleIndex(4).GetValue("Field"));
			Bitmap shot = new Bitmap(tree.Width, tree.Height);
			tree.DrawToBitmap(shot, new Rectangle(Point.Empty, tree.Size));
			foreach (string field in new string[] { "Label", "Name", "Owner", "Pages", "Reviewed", "Status" })
			{
				Point f = CellPoint(Node(field), "Field"), v = CellPoint(Node(field), "Value");
				// The Field cell must lie left of the Value cell, on the same row to within 4
				// pixels.
				Assert.True(f.X < v.X && Math.Abs(f.Y - v.Y) < 4);
				Assert.True(HasText(shot, v), "no text painted in the Value cell of " + field);
			}
		}

		/// <summary>
		/// Dark text pixels on the light cell background near the point.
		/// </summary>
		static bool HasText(Bitmap shot, Point p)
		{
			// Looks 40 pixels right and 6 up or down from the point. It needs both an opaque pixel
			// darker than 0.4 brightness and one brighter than 0.9, meaning dark text on a light
			// background.
			bool dark = false, light = false;
			for (int x = p.X; x < Math.Min(shot.Width, p.X + 40); x++)
				for (int y = Math.Max(0, p.Y - 6); y < Math.Min(shot.Height, p.Y + 6); y++)
				{
					Color c = shot.GetPixel(x, y);
					if (c.A == 255 && c.GetBrightness() < 0.4f) dark = true;
					if (c.A == 255 && c.GetBrightness() > 0.9f) light = true;
				}
			return dark && light;
		}

		[Fact]
		public void ClickingACellOpensThePickedEditorAndLeavingPostsTheTypedValue()
		{
			Bind();
			ArrayList raised = new ArrayList();
			tree.CellValueChanging += delegate(object sender, CellValueChangedEventArgs e) { raised.Add("changing " + e.Node.GetValue("Field")); };
			tree.CellValueChanged += delegate(object sender, CellValueChangedEventArgs e) { raised.Add("changed " + e.Node.GetValue("Field") + " " + e.Value); };
			tree.Click(CellPoint(Node("Owner"), "Value"));
			Assert.Same(textItem, tree.ActiveEditor.Properties);
			tree.ActiveEditor.Text = "Docs team";
			// Clicking another cell closes the Owner editor. This raises one changing and one
			// changed event, writes the typed text into the row and opens a new text editor on
			// Status.
			tree.Click(CellPoint(Node("Status"), "Value"));
			Assert.Equal(new string[] { "changing Owner", "changed Owner Docs team" }, raised.ToArray());
			Assert.Equal("Docs team", Node("Owner").GetValue("Value"));
			Assert.Equal("Docs team", ((Row)rows[2]).Value);
			Assert.Same(textItem, tree.ActiveEditor.Properties);
			tree.Click(CellPoint(Node("Pages"), "Value"));
			// Pages is a Number row, so the picker hands it the spin editor.
			Assert.Same(spinItem, tree.ActiveEditor.Properties);
		}

		[Fact]
		public void ArrowKeysMoveTheFocusAndRaiseFocusedNodeChanged()
		{
			Bind();
			ArrayList moves = new ArrayList();
			tree.FocusedNodeChanged += delegate(object sender, FocusedNodeChangedEventArgs e) { moves.Add(e.OldNode.GetValue("Field") + ">" + e.Node.GetValue("Field")); };
			tree.Key(Keys.Down);
			tree.Key(Keys.Down);
			tree.Key(Keys.Up);
			// Focus starts on Label, the first row, so two Downs reach Owner and an Up returns to
			// Name.
			Assert.Equal(new string[] { "Label>Name", "Name>Owner", "Owner>Name" }, moves.ToArray());
			Assert.Same(Node("Name"), tree.FocusedNode);
		}

		[Fact]
		public void BeforeCollapseCanRefuseACollapse()
		{
			Bind();
			bool allow = false;
			tree.BeforeCollapse += delegate(object sender, BeforeCollapseEventArgs e) { e.CanCollapse = allow; };
			TreeListNode name = Node("Name");
			name.Expanded = false;
			// While the handler refuses, setting Expanded to false leaves the node expanded and
			// all six rows visible.
			Assert.True(name.Expanded);
			Assert.Equal(6, tree.VisibleNodesCount);
			allow = true;
			name.Expanded = false;
			Assert.False(name.Expanded);
			// Collapsing Name hides Owner, Pages and Reviewed, leaving Label, Name and Status.
			Assert.Equal(3, tree.VisibleNodesCount);
		}

		[Fact]
		public void BestFitColumnsWidensAColumnToItsContent()
		{
			// AutoWidth is turned off so that column widths set in code are kept rather than
			// stretched to the control.
			tree.ViewOptions &= ~ViewOptionsFlags.AutoWidth;
			((Row)rows[5]).Value = "Draft, to be reviewed by the quality team";
			Bind();
			TreeListColumn value = tree.Columns["Value"];
			value.Width = 30;
			tree.BestFitColumns();
			int textWidth = TextRenderer.MeasureText("Draft, to be reviewed by the quality team", tree.Styles["Row"].Font).Width;
			// The fitted width must hold the longest Value text and be at most 40 pixels wider.
			Assert.InRange(value.Width, textWidth, textWidth + 40);
		}

		[Fact]
		public void TheLayoutSavesToXmlAndRestoresFromIt()
		{
			tree.ViewOptions &= ~ViewOptionsFlags.AutoWidth;
			Bind();
			tree.Columns["Field"].Width = 120;
			tree.Columns["Value"].Width = 170;
			string file = Path.GetTempFileName();
			try
			{
				tree.SaveLayoutToXml(file);
				tree.Columns["Value"].Width = 60;
				tree.Columns["Field"].VisibleIndex = -1;
				tree.ViewOptions |= ViewOptionsFlags.ShowIndicator;
				// The saved layout must undo all three changes: the width, the hidden Field column
				// and the indicator.
				tree.RestoreLayoutFromXml(file);
			}
			finally
			{
				File.Delete(file);
			}
			Assert.Equal(new int[] { 120, 170 }, new int[] { tree.Columns["Field"].Width, tree.Columns["Value"].Width });
			Assert.Equal(new int[] { 0, 1, -1 }, new int[] { tree.Columns["Field"].VisibleIndex, tree.Columns["Value"].VisibleIndex, tree.Columns["DataType"].VisibleIndex });
			Assert.False(tree.IsSetOption(ViewOptionsFlags.ShowIndicator));
		}
	}
}
