namespace Quaratia.Ubiquity.Client
{
	/// <summary>
	/// Tab images of the widget and link tool boxes in ImageListContainer.ToolboxImageList (the
	/// other tool boxes use 1 to 4 and 6).
	/// </summary>
	public enum WidgetGalleryTabs
	{
		Library = 0,
		Links = 5
	}

	/// <summary>
	/// Images in ImageListContainer.LinkEditorMenuImageList.
	/// </summary>
	public enum LinkEditorMenuImages
	{
		Add,
		MoveUp,
		MoveDown,
		Delete,
		Edit
	}

	/// <summary>
	/// Images of the widgets in ImageListContainer.LibraryIconsImageList.
	/// </summary>
	public enum LibraryItemIconImages
	{
		Image,
		TextPanel,
		Hyperlink,
		Rectangle,
		Button,
		TextField,
		TextArea,
		DropList,
		ListBox,
		Checkbox,
		RadioButton
	}

	/// <summary>
	/// Holds the image indices of the wireframe menus.
	/// </summary>
	public class MenuImageListContainer
	{
		/// <summary>
		/// Images in ImageListContainer.WireframeMenuImageList; NoIcon is none.
		/// </summary>
		public enum MenuIconIndex
		{
			NoIcon = -1,
			Printer,
			BringToFront,
			SendToBack,
			BringForward,
			SendBackward,
			Group,
			Ungroup,
			AlignLeft,
			AlignHorzMiddle,
			AlignRight,
			AlignUp,
			AlignVertMiddle,
			AlignDown,
			Distribute,
			DistributeVert,
			Cut,
			Copy,
			Paste,
			AddAnn,
			AddLink
		}
	}
}
