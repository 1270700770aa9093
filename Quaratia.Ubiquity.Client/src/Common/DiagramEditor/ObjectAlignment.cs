/*
 * Declares six alignment choices, with None as the zero default, and two distribution directions.
 */
using System.Windows.Forms;
using System.Drawing.Drawing2D;
using Quaratia.Ubiquity.Client.Common;
using Quaratia.Ubiquity.DocumentModel;
using System.Drawing.Imaging;


namespace Quaratia.Ubiquity.Client.Common.DiagramEditor
{
	public enum ObjectAlignment { None, Top, Middle, Bottom, Left, Right } 
	public enum ObjectDistribution {Horizontally, Vertically }
}
