// Stand-in for AutoCAD (the host program): namespaces the macro recorder's files name in using
// directives without calling anything in them; each holds one internal marker so that it exists.
namespace Autodesk.AutoCAD.Interop
{
    internal static class NamespaceMarker { }
}

namespace Autodesk.AutoCAD.Internal.Interop
{
    internal static class NamespaceMarker { }
}

namespace Autodesk.AutoCAD.Publishing
{
    internal static class NamespaceMarker { }
}

namespace Autodesk.AutoCAD.GraphicsInterface
{
    internal static class NamespaceMarker { }
}

namespace Autodesk.AutoCAD.DatabaseServices.Filters
{
    internal static class NamespaceMarker { }
}
