using System;
using System.Drawing;
using System.Windows.Forms;
using Quaratia.Ubiquity.Component.Dialogs;
using Quaratia.Ubiquity.DocumentModel;
using Xunit;

namespace Ubiquity.Tests
{
	public class DialogTests
	{
		/// <summary>
		/// Answers the next modal dialog of type T once it shows: fill sets its controls, then its
		/// OK button is clicked.
		/// </summary>
		static void Answer<T>(Action<T> fill) where T : Form
		{
			Timer timer = new Timer();
			timer.Interval = 50;
			timer.Tick += delegate
			{
				foreach (Form form in Application.OpenForms)
					if (form is T && form.Visible)
					{
						timer.Stop();
						fill((T)form);
						Get<Button>(form, "ButtonOK").PerformClick();
						return;
					}
			};
			timer.Start();
		}

		static C Get<C>(Control parent, string name) where C : Control
		{
			return (C)parent.Controls.Find(name, true)[0];
		}

		[Fact]
		public void GridDialogHandsBackStyleSizeAndSnap()
		{
			WireframeEditorGridDialog dialog = new WireframeEditorGridDialog();
			dialog.GridStyle = GridStyle.Dots;
			dialog.GridSize = new SizeF(0.125f, 0.125f);
			dialog.Snap = true;
			Answer<WireframeEditorGridDialog>(d =>
			{
				Get<ComboBox>(d, "StyleComboBox").SelectedItem = GridStyle.Lines;
				Get<NumericUpDown>(d, "WidthUpDown").Value = 0.25m;
				Get<CheckBox>(d, "SnapCheckBox").Checked = false;
			});
			Assert.Equal(DialogResult.OK, dialog.ShowDialog());
			Assert.Equal(GridStyle.Lines, dialog.GridStyle);
			Assert.Equal(new SizeF(0.25f, 0.125f), dialog.GridSize);
			Assert.False(dialog.Snap);
		}
	}
}
