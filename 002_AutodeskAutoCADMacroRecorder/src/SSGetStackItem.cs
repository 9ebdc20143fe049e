/*
 * Pairs a SelectObjectsNode with a flag for whether a custom keyword is active. The constructor
 * only copies both values into public fields.
 */
using Autodesk.AutoCAD.Interop;
using Autodesk.AutoCAD.Interop.Common;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.ApplicationServices;
using Application = Autodesk.AutoCAD.ApplicationServices.Application;
using Entity = Autodesk.AutoCAD.DatabaseServices.Entity;
using Quadator = Autodesk.AutoCAD.Interop;
using AcApDoc = Autodesk.AutoCAD.ApplicationServices.Document;

namespace Autodesk.AutoCAD.MacroRecorder
{
    internal class SSGetStackItem
    {
        public SelectObjectsNode ssgetNode;
        /// <summary>
        /// Public and writable, so holders can change it after construction.
        /// </summary>
        public bool ssgetCustomKeywordIsActive;
        public SSGetStackItem(SelectObjectsNode ssnode, bool customKeywordIsActive)
        {
            this.ssgetNode = ssnode;
            this.ssgetCustomKeywordIsActive = customKeywordIsActive;
        }
    }
}
