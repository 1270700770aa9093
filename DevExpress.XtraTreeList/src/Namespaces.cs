// Namespaces that 001's files import without using a type from them.
namespace DevExpress.XtraTreeList.Customization {}
namespace DevExpress.XtraTreeList.Events {}
namespace DevExpress.XtraTreeList.FilterEditor {}
namespace DevExpress.XtraTreeList.Localization {}
namespace DevExpress.XtraTreeList.Registrator {}
namespace DevExpress.XtraTreeList.Internal {}
namespace DevExpress.XtraTreeList.Indicator {}
namespace DevExpress.XtraTreeList.Drawing {}
namespace DevExpress.XtraTreeList.Data {}
namespace DevExpress.XtraTreeList.Frames {}
