// Stand-ins for the POS client program's own assemblies and device SDKs that the plug-in imports
// (POS.Desktop, PosClient.resource, PosHelper, Models, Model.Product, Hardware.BankPay, the
// Lakala pad lklPad, ZMIPALD): not served. The plug-in imports these namespaces and uses none of
// their members.
namespace POS { internal static class NamespaceMarker { } }
namespace POS.Desktop.Util { internal static class NamespaceMarker { } }
namespace POS.Desktop.DC.Dispatch { internal static class NamespaceMarker { } }
namespace PosClient.resource { internal static class NamespaceMarker { } }
namespace PosHelper { internal static class NamespaceMarker { } }
namespace Models { internal static class NamespaceMarker { } }
namespace Models.OrderModel { internal static class NamespaceMarker { } }
namespace Models.ProductModel { internal static class NamespaceMarker { } }
namespace Model.Product { internal static class NamespaceMarker { } }
namespace Hardware.BankPay { internal static class NamespaceMarker { } }
namespace lklPad { internal static class NamespaceMarker { } }
namespace ZMIPALD { internal static class NamespaceMarker { } }
namespace ZMIPALD.message { internal static class NamespaceMarker { } }
