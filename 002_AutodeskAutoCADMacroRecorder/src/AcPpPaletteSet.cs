using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Autodesk.AutoCAD.MacroRecorder
{
    /// <summary>
    /// COM import of the property palette set, called through its vtable like IAcPpPalette, so
    /// the member order must match the native declaration.
    /// </summary>
    [Guid("B5003A90-AA92-492E-88CB-E84FB63FF665")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [ComImport]
    public interface IAcPpPaletteSet
    {
        /// <summary>
        /// Index of the palette shown in the set.
        /// </summary>
        int CurrentIndex
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        IAcPpPalette GetPalette([In] int index);
    }

    /// <summary>
    /// Creatable form of IAcPpPaletteSet: "new AcPpPaletteSet()" creates the COM class
    /// AcPpPaletteSetClass and returns this interface.
    /// </summary>
    [Guid("B5003A90-AA92-492E-88CB-E84FB63FF665")]
    [CoClass(typeof(AcPpPaletteSetClass))]
    [ComImport]
    public interface AcPpPaletteSet : IAcPpPaletteSet
    {
    }

    /// <summary>
    /// The COM class of the property palette set; it has no managed body.
    /// </summary>
    [Guid("D47FB5D2-A7E7-4E38-BF41-8BA91F22312A")]
    [ClassInterface(ClassInterfaceType.None)]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [ComImport]
    public class AcPpPaletteSetClass
    {
    }
}
