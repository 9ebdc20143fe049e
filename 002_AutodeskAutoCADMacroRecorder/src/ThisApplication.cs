/*
 * AutoCAD extension entry point. On load it calls RecorderServices.Instance() and discards the
 * result. On unload it casts Macros to MacroManager, which throws for any other type, then calls
 * UpdateRegistry.
 */
using Autodesk.AutoCAD.Interop;
using Autodesk.AutoCAD.Interop.Common;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;

namespace Autodesk.AutoCAD.MacroRecorder
{
    public class ThisApplication : IExtensionApplication
    {
        #region IExtensionApplication Members
        void IExtensionApplication.Initialize()
        {
            RecorderServices.Instance();
        }

        void IExtensionApplication.Terminate()
        {
            ((MacroManager)RecorderServices.Instance().Macros).UpdateRegistry();
        }

        #endregion
    }
}
