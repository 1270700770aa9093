/*
 * Loads one shared set of WinForms ImageLists from this class's embedded resources and hands them
 * out through static read-only properties. The static constructor builds the single private
 * instance the first time any static member is touched. The private constructor then runs
 * InitializeComponent, which creates each list and fills it from its resource stream. Every caller
 * gets the same ImageList objects, so a change made to a list shows wherever that list is used.
 */
using System.Drawing;
using System.Windows.Forms;

namespace Quaratia.Ubiquity.Client
{
	//Image list container is a singelton (i.e. static instance)
	//containing all the ImageLists used by the app
	internal class ImageListContainer : Control
	{
		#region Statics
		/// <summary>
		/// Assigned once by the static constructor and never replaced.
		/// </summary>
		private static ImageListContainer			_SingeltonInstance;
		#endregion

		#region Instance Variables
		private ImageList							_BaseMenuImageList;
		private ImageList							_PageTreeImageList;
		private ImageList							_TextEditImageList;
		private ImageList							_PageTreeToolbarImageList;
		private ImageList							_LinkEditorToolbarImageList;
		private ImageList							_PropertyTreeToolbarImageList;
		private ImageList							_PageTreeMenuImageList;
		private ImageList							_LinkEditorMenuImageList;
		private ImageList							_LibraryExplorerToolbarImageList;
		private ImageList							_ToolboxImageList;
		private ImageList							_LibraryIconsImageList;
		private ImageList							_WireframeMenuImageList;
		/// <summary>
		/// Every ImageList is constructed with this container, so the container holds all of them.
		/// </summary>
		private System.ComponentModel.IContainer	components;
		#endregion

		#region Component Designer Setup
		/// <summary>
		/// In each block ImageSize is set before ImageStream, because changing ImageSize on an
		/// ImageList clears its images. Each resource key is the field name plus ".ImageStream" and
		/// must match an entry in this type's resource file. Sizes are 16x16 for menus, trees and
		/// the toolbox, 20x20 for toolbars, and 24x24 for library icons.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof (ImageListContainer));
			this._BaseMenuImageList = new ImageList(this.components);
			this._PageTreeImageList = new ImageList(this.components);
			this._TextEditImageList = new ImageList(this.components);
			this._PageTreeToolbarImageList = new ImageList(this.components);
			this._LinkEditorToolbarImageList = new ImageList(this.components);
			this._PropertyTreeToolbarImageList = new ImageList(this.components);
			this._PageTreeMenuImageList = new ImageList(this.components);
			this._LinkEditorMenuImageList = new ImageList(this.components);
			this._LibraryExplorerToolbarImageList = new ImageList(this.components);
			this._ToolboxImageList = new ImageList(this.components);
			this._LibraryIconsImageList = new ImageList(this.components);
			this._WireframeMenuImageList = new ImageList(this.components);
			// 
			// _BaseMenuImageList
			// 
			this._BaseMenuImageList.ImageSize = new System.Drawing.Size(16, 16);
			this._BaseMenuImageList.ImageStream = ((System.Windows.Forms.ImageListStreamer) (resources.GetObject("_BaseMenuImageList.ImageStream")));
			this._BaseMenuImageList.TransparentColor = System.Drawing.Color.Transparent;
			// 
			// _PageTreeImageList
			// 
			this._PageTreeImageList.ImageSize = new System.Drawing.Size(16, 16);
			this._PageTreeImageList.ImageStream = ((System.Windows.Forms.ImageListStreamer) (resources.GetObject("_PageTreeImageList.ImageStream")));
			this._PageTreeImageList.TransparentColor = System.Drawing.Color.Transparent;
			// 
			// _TextEditImageList
			// 
			this._TextEditImageList.ImageSize = new System.Drawing.Size(16, 16);
			this._TextEditImageList.ImageStream = ((System.Windows.Forms.ImageListStreamer) (resources.GetObject("_TextEditImageList.ImageStream")));
			this._TextEditImageList.TransparentColor = System.Drawing.Color.Transparent;
			// 
			// _PageTreeToolbarImageList
			// 
			this._PageTreeToolbarImageList.ImageSize = new System.Drawing.Size(20, 20);
			this._PageTreeToolbarImageList.ImageStream = ((System.Windows.Forms.ImageListStreamer) (resources.GetObject("_PageTreeToolbarImageList.ImageStream")));
			this._PageTreeToolbarImageList.TransparentColor = System.Drawing.Color.Transparent;
			// 
			// _LinkEditorToolbarImageList
			// 
			this._LinkEditorToolbarImageList.ImageSize = new System.Drawing.Size(20, 20);
			this._LinkEditorToolbarImageList.ImageStream = ((System.Windows.Forms.ImageListStreamer) (resources.GetObject("_LinkEditorToolbarImageList.ImageStream")));
			this._LinkEditorToolbarImageList.TransparentColor = System.Drawing.Color.Transparent;
			// 
			// _PropertyTreeToolbarImageList
			// 
			this._PropertyTreeToolbarImageList.ImageSize = new System.Drawing.Size(20, 20);
			this._PropertyTreeToolbarImageList.ImageStream = ((System.Windows.Forms.ImageListStreamer) (resources.GetObject("_PropertyTreeToolbarImageList.ImageStream")));
			this._PropertyTreeToolbarImageList.TransparentColor = System.Drawing.Color.Transparent;
			// 
			// _PageTreeMenuImageList
			// 
			this._PageTreeMenuImageList.ImageSize = new System.Drawing.Size(16, 16);
			this._PageTreeMenuImageList.ImageStream = ((System.Windows.Forms.ImageListStreamer) (resources.GetObject("_PageTreeMenuImageList.ImageStream")));
			this._PageTreeMenuImageList.TransparentColor = System.Drawing.Color.Transparent;
			// 
			// _LinkEditorMenuImageList
			// 
			this._LinkEditorMenuImageList.ImageSize = new System.Drawing.Size(16, 16);
			this._LinkEditorMenuImageList.ImageStream = ((System.Windows.Forms.ImageListStreamer) (resources.GetObject("_LinkEditorMenuImageList.ImageStream")));
			this._LinkEditorMenuImageList.TransparentColor = System.Drawing.Color.Transparent;
			// 
			// _LibraryExplorerToolbarImageList
			// 
			this._LibraryExplorerToolbarImageList.ImageSize = new System.Drawing.Size(20, 20);
			this._LibraryExplorerToolbarImageList.ImageStream = ((System.Windows.Forms.ImageListStreamer) (resources.GetObject("_LibraryExplorerToolbarImageList.ImageStream")));
			this._LibraryExplorerToolbarImageList.TransparentColor = System.Drawing.Color.Transparent;
			// 
			// _ToolboxImageList
			// 
			this._ToolboxImageList.ImageSize = new System.Drawing.Size(16, 16);
			this._ToolboxImageList.ImageStream = ((System.Windows.Forms.ImageListStreamer) (resources.GetObject("_ToolboxImageList.ImageStream")));
			this._ToolboxImageList.TransparentColor = System.Drawing.Color.Transparent;
			// 
			// _LibraryIconsImageList
			// 
			this._LibraryIconsImageList.ImageSize = new System.Drawing.Size(24, 24);
			this._LibraryIconsImageList.ImageStream = ((System.Windows.Forms.ImageListStreamer) (resources.GetObject("_LibraryIconsImageList.ImageStream")));
			this._LibraryIconsImageList.TransparentColor = System.Drawing.Color.Transparent;
			// 
			// _WireframeMenuImageList
			// 
			this._WireframeMenuImageList.ImageSize = new System.Drawing.Size(16, 16);
			this._WireframeMenuImageList.ImageStream = ((System.Windows.Forms.ImageListStreamer) (resources.GetObject("_WireframeMenuImageList.ImageStream")));
			this._WireframeMenuImageList.TransparentColor = System.Drawing.Color.Transparent;

		}
		#endregion

		#region Private Constructor
		private ImageListContainer()
		{
			InitializeComponent();
		}
		#endregion

		#region Static Initializers
		static ImageListContainer()
		{
			// This runs once, before the first static access. If it throws, later access to the
			// type fails with TypeInitializationException.
			_SingeltonInstance = new ImageListContainer();
		}
		#endregion

		#region Static Exposure Methods - Client Code interface
		/// <summary>
		/// Returns the shared instance, so disposing or editing it affects all users.
		/// </summary>
		public static ImageList BaseMenuImageList
		{
			get
			{
				return _SingeltonInstance._BaseMenuImageList;
			}
		}

		public static ImageList PageTreeImageList
		{
			get
			{
				return _SingeltonInstance._PageTreeImageList;
			}
		}

		public static ImageList TextEditImageList
		{
			get
			{
				return _SingeltonInstance._TextEditImageList;
			}
		}

		public static ImageList PageTreeToolbarImageList
		{
			get
			{
				return _SingeltonInstance._PageTreeToolbarImageList;
			}
		}

		public static ImageList LinkEditorToolbarImageList
		{
			get
			{
				return _SingeltonInstance._LinkEditorToolbarImageList;
			}
		}

		public static ImageList PropertyTreeToolbarImageList
		{
			get
			{
				return _SingeltonInstance._PropertyTreeToolbarImageList;
			}
		}

		public static ImageList PageTreeMenuImageList
		{
			get
			{
				return _SingeltonInstance._PageTreeMenuImageList;
			}
		}

		public static ImageList LinkEditorMenuImageList
		{
			get
			{
				return _SingeltonInstance._LinkEditorMenuImageList;
			}
		}

		public static ImageList LibraryExplorerToolbarImageList
		{
			get
			{
				return _SingeltonInstance._LibraryExplorerToolbarImageList;
			}
		}

		public static ImageList ToolboxImageList
		{
			get
			{
				return _SingeltonInstance._ToolboxImageList;
			}
		}

		public static ImageList LibraryIconsImageList
		{
			get
			{
				return _SingeltonInstance._LibraryIconsImageList;
			}
		}

		public static ImageList WireframeMenuImageList
		{
			get
			{
				return _SingeltonInstance._WireframeMenuImageList;
			}
		}

		#endregion
	}
}
