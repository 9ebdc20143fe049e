/*
 * Replays one recorded layout change by driving the LAYOUT command: InvokeImp issues _LAYOUT, then
 * an option chosen from the event type, then the layout name and, for some types, a second name.
 * BagExchangeData saves and restores the name, the new name and the event type, each under a fixed
 * key.
 */
namespace Autodesk.AutoCAD.MacroRecorder
{
    using System;
    using System.Runtime.Serialization;
    using Autodesk.AutoCAD.Internal;
    using Autodesk.AutoCAD.ApplicationServices;
    using Autodesk.AutoCAD.Interop.Common;

    [Serializable()]
    class LayoutEventNode : CommonNode, ILayoutEventNode
    {
        string name;
        string newName;
        LayoutEventType eType;

        public LayoutEventNode(string aName, string aNewName, LayoutEventType ev)
        {
            eType = ev;
            name = aName;
            newName = aNewName;
        }

        protected LayoutEventNode(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }

        protected override void BagExchangeData(bool bSave)
        {
            base.BagExchangeData(bSave);
            this.BagExchangeDataHelper<string>("name", ref name, bSave);
            this.BagExchangeDataHelper<string>("newName", ref newName, bSave);
            this.BagExchangeDataHelper<LayoutEventType>("eType", ref eType, bSave);
        }

        /// <summary>
        /// Both the invoke check and the base invocation must return OK before any command is sent;
        /// the first non-OK status is returned unchanged.
        /// </summary>
        protected override InvokeStatus InvokeImp()
        {
            InvokeStatus st = CheckCanInvoke();
            if (InvokeStatus.OK != st)
                return st;
            st = base.InvokeImp();
            if (InvokeStatus.OK != st)
                return st;
            CmdUtil.RunCommand("_LAYOUT");
            // An event type outside these five cases sends no option, so the name follows _LAYOUT
            // directly.
            switch (eType)
            {
                case LayoutEventType.Created:
                    CmdUtil.RunCommand("_New");
                    break;
                case LayoutEventType.Switched:
                    CmdUtil.RunCommand("_Set");
                    break;
                case LayoutEventType.Removed:
                    CmdUtil.RunCommand("_Delete");
                    break;
                case LayoutEventType.Copied:
                    CmdUtil.RunCommand("_Copy");
                    break;
                case LayoutEventType.Renamed:
                    CmdUtil.RunCommand("_Rename");
                    break;
            }
            CmdUtil.RunCommand(name);
            // This test depends on the enum's declaration order: every type declared at or after
            // Copied also sends newName, and earlier ones send only name.
            if (eType >= LayoutEventType.Copied)
                CmdUtil.RunCommand(newName);
            return InvokeStatus.OK;
        }

        public string Name
        {
            get { return name; }
        }
        public LayoutEventType EventType
        {
            get { return eType; }
        }
    }
}
