// Stand-in for DotNetNuke (DNN, the host program, is not in this project): namespaces that the
// parts import and whose members they do not call.
namespace DotNetNuke.Entities.Modules.Definitions { internal class NamespaceMarker { } }
namespace DotNetNuke.Entities.Modules.Communications { internal class NamespaceMarker { } }
namespace DotNetNuke.Entities.Modules.Actions { internal class NamespaceMarker { } }
namespace DotNetNuke.Entities.Content.Common { internal class NamespaceMarker { } }
namespace DotNetNuke.Security.Membership { internal class NamespaceMarker { } }
namespace DotNetNuke.Services.Tokens { internal class NamespaceMarker { } }
namespace DotNetNuke.Security.Permissions { internal class NamespaceMarker { } }
