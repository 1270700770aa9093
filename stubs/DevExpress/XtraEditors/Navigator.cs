// Stand-in for the DevExpress.XtraEditors navigator interfaces (a control whose records a data
// navigator moves through), written from the calls in the tree list (001), not from DevExpress's code.
namespace DevExpress.XtraEditors {
	public enum NavigatorButtonType { First, PrevPage, Prev, Next, NextPage, Last, Append, Remove, Edit, EndEdit, CancelEdit }

	/// <summary>
	/// A navigator attached to a control; it refreshes its buttons when the control asks.
	/// </summary>
	public interface INavigatorOwner {
		void UpdateButtons();
	}

	public interface INavigatableControl {
		void AddNavigator(INavigatorOwner owner);
		void RemoveNavigator(INavigatorOwner owner);
		int RecordCount { get; }
		int Position { get; }
		bool IsActionEnabled(NavigatorButtonType type);
		void DoAction(NavigatorButtonType type);
	}
}
