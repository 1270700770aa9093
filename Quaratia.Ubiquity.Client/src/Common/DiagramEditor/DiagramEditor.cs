/*
 * Event argument types for a diagram editor. One reports a diagram object with a point, mouse
 * buttons and a MouseAction value; the other reports a canvas point. Both are read-only once
 * built.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Quaratia.Ubiquity.DocumentModel;

namespace Quaratia.Ubiquity.Client.Common.DiagramEditor
{
	public class DiagramObjectEventArgs : EventArgs
	{
		private DiagramObject _DiagramObject ;
		private Point _Location ;
		private MouseButtons _MouseButtons ;
		private MouseAction _MouseAction ;

		public DiagramObjectEventArgs( 
			DiagramObject obj, Point loc, 
			MouseButtons b, MouseAction a )
		{
			_DiagramObject = obj ;
			_Location = loc ;
			_MouseButtons = b ;
			_MouseAction = a ;
		}

		public DiagramObject DiagramObject 
		{
			get	{ return _DiagramObject ; }
		}

		public Point Location
		{
			get	{ return _Location ; }
		}

		public MouseButtons MouseButtons
		{
			get	{ return _MouseButtons ; }
		}

		public MouseAction MouseAction
		{
			get	{ return _MouseAction ; }
		}
	}


	/// <summary>
	/// Location is a PointF, unlike the integer Point in DiagramObjectEventArgs.
	/// </summary>
	public class CanvasMouseEventArgs : EventArgs 
	{
		private PointF _Location ;

		public CanvasMouseEventArgs( PointF loc )
		{
			_Location = loc ;
		}

		public PointF Location 
		{
			get	{ return _Location ; }
		}
	}
}
