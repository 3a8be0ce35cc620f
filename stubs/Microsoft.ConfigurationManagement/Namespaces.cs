// Stand-in written for this project for the ConfigMgr SDK: namespaces that the callers import but take nothing
// from (the old-name namespaces AdminUI.WqlQueryEngine / AdminUI.AppManFoundation among them). Each holds one
// empty marker class so that its using/Imports resolves. Not the vendor's code.
namespace AdminUI.AppManFoundation { public static class NamespaceMarker { } }
namespace AdminUI.WqlQueryEngine { public static class NamespaceMarker { } }
namespace Microsoft.ConfigurationManagement.ApplicationManagement.Extender { public static class NamespaceMarker { } }
namespace Microsoft.ConfigurationManagement.ApplicationManagement.Serialization { public static class NamespaceMarker { } }
namespace Microsoft.ConfigurationManagement.ApplicationManagement.UserFiltering { public static class NamespaceMarker { } }
namespace Microsoft.ConfigurationManagement.DesiredConfigurationManagement.CustomValues { public static class NamespaceMarker { } }
namespace Microsoft.ConfigurationManagement.DesiredConfigurationManagement.Validation { public static class NamespaceMarker { } }
namespace Microsoft.SystemsManagementServer.AppModel { public static class NamespaceMarker { } }
namespace Microsoft.SystemsManagementServer.DesiredConfigurationManagement.ExpressionEvaluation { public static class NamespaceMarker { } }
