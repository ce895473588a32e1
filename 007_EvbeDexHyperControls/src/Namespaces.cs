// The web pages import these namespaces of the suite; they hold no public types of their own.
namespace EvbeDex.HyperControls.Modules
{
    internal static class NamespaceInfo { }
}

namespace EvbeDex.HyperControls.BaseAppControls
{
    internal static class NamespaceInfo { }
}
