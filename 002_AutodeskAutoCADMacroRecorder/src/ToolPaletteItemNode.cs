/*
 * Replays one recorded tool palette item by asking the tool palette event manager to run the same
 * item id again, with the recorded operation, drop point and key state. The constructor copies all
 * six values from the event arguments. BagExchangeData saves or loads them after the base class
 * data, depending on bSave. Playback checks CheckCanInvoke, runs the item, then invokes the node's
 * children.
 */
using System;
using System.Runtime.Serialization;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Internal.Reactors;
using Autodesk.AutoCAD.Windows.ToolPalette;

namespace Autodesk.AutoCAD.MacroRecorder
{
    /// <summary>
    /// A tool palette item that was clicked or dropped into the drawing. Playback runs the same
    /// item again, with the recorded drop point and key state.
    /// </summary>
    [Serializable]
    class ToolPaletteItemNode : CommonNode, IToolPaletteItemNode
    {
        protected TPOperationFlag m_operation;
        protected Point3d m_dropPoint;
        protected Guid m_id;
        protected uint m_keyState;
        protected string m_name;
        protected string m_description;

        public ToolPaletteItemNode(ToolPaletteItemEventArgs e)
        {
            m_operation = e.Operation;
            m_dropPoint = e.DropPoint;
            m_id = e.ItemId;
            m_keyState = e.KeyState;
            m_name = e.Name;
            m_description = e.Description;
        }

        /// <summary>
        /// Sets no field itself; this class's six values come back only through BagExchangeData.
        /// </summary>
        protected ToolPaletteItemNode(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }

        protected override void BagExchangeData(bool bSave)
        {
            base.BagExchangeData(bSave);
            // The string keys identify each value in the bag, so a saved macro loads a value only
            // under the same key.
            BagExchangeDataHelper<TPOperationFlag>("m_operation", ref m_operation, bSave);
            BagExchangeDataHelper<Point3d>("m_dropPoint", ref m_dropPoint, bSave);
            BagExchangeDataHelper<Guid>("m_id", ref m_id, bSave);
            BagExchangeDataHelper<uint>("m_keyState", ref m_keyState, bSave);
            BagExchangeDataHelper<string>("m_name", ref m_name, bSave);
            BagExchangeDataHelper<string>("m_description", ref m_description, bSave);
        }

        protected override InvokeStatus InvokeImp()
        {
            InvokeStatus status = CheckCanInvoke();
            if (status != InvokeStatus.OK)
                return status;

            // On failure the error is skippable, names the item, and the children are not invoked.
            if (!ToolPaletteItemEventManager.Instance().invokeExecuteItem(m_id, m_operation, m_dropPoint, m_keyState))
                return ErrorHandler(ErrorType.Skippable, LocalResources.COMMAND_FAILED + " " + m_name + "\n", true, false);
            // Children run only after the item itself ran.
            return InvokeChildren();
        }

        #region IToolPaletteItemNode Members

        public TPOperationFlag TPOperation
        {
            get { return m_operation; }
        }

        public Point3d DropPoint
        {
            get { return m_dropPoint; }
        }

        public Guid Id
        {
            get { return m_id; }
        }

        public uint KeyState
        {
            get { return m_keyState; }
        }

        public string Name
        {
            get { return m_name; }
        }

        public string Description
        {
            get { return m_description; }
        }

        #endregion
    }
}
