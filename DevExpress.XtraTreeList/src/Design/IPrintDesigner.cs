/*
 * Declares a print designer contract: applying options, a control size and an auto-apply switch.
 */
using System.Drawing;
namespace DevExpress.XtraTreeList.Design {
	public interface IPrintDesigner {
		void ApplyOptions(bool setOptions);
		Size UserControlSize { get;}
		bool AutoApply { get; set;}
	}
}
