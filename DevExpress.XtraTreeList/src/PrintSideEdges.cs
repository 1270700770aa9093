/*
 * Internal enumeration of side-edge sets, numbered sequentially and not combinable as flags.
 */
namespace DevExpress.XtraTreeList {
	enum PrintSideEdges {
		All = 0,
		WithoutRight = 1,
		WithoutLeft = 2,
		TopBottom = 3
	}
}
