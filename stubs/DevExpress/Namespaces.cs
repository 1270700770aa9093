// Stand-in for DevExpress namespaces that the tree list (001) imports but from which it calls
// nothing; each needs one type so that its using directive resolves.
namespace DevExpress.Utils.Registrator { internal class NamespaceHolder { } }
namespace DevExpress.Utils.Controls { internal class NamespaceHolder { } }
namespace DevExpress.Utils.Menu { internal class NamespaceHolder { } }
namespace DevExpress.Utils.About { internal class NamespaceHolder { } }
namespace DevExpress.Data { internal class NamespaceHolder { } }
namespace DevExpress.Data.Filtering { internal class NamespaceHolder { } }
namespace DevExpress.Data.Browsing { internal class NamespaceHolder { } }
namespace DevExpress.XtraEditors.Registrator { internal class NamespaceHolder { } }
namespace DevExpress.XtraEditors.Popup { internal class NamespaceHolder { } }
namespace DevExpress.XtraEditors.DXErrorProvider { internal class NamespaceHolder { } }
namespace DevExpress.Skins { internal class NamespaceHolder { } }
namespace DevExpress.Accessibility { internal class NamespaceHolder { } }
