using System;
using System.Runtime.InteropServices;

namespace Autodesk.AutoCAD.MacroRecorder
{
    /// <summary>
    /// Creatable form of IAcPiPropertyIdentifier: "new AcPiPropertyIdentifier()" creates the COM
    /// class AcPiPropertyIdentifierClass and returns this interface.
    /// </summary>
    [Guid("B2BB79F7-06BD-42FB-814F-EFD656C1698C")]
    [CoClass(typeof(AcPiPropertyIdentifierClass))]
    [ComImport]
    public interface AcPiPropertyIdentifier : IAcPiPropertyIdentifier
    {
    }

    /// <summary>
    /// The COM class of a property identifier; it has no managed body.
    /// </summary>
    [Guid("E6EB181F-1B54-4303-BB49-A80431DB9C4C")]
    [ClassInterface(ClassInterfaceType.None)]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [ComImport]
    public class AcPiPropertyIdentifierClass
    {
    }
}
