/*
 * Holds one recorded system variable name and value, and BagExchangeData persists both under fixed
 * keys. Playback writes the value back through Application.SetSystemVariable. During state setup
 * the node gives the owning macro's state stack a SysvarStateDisabler for this variable.
 */
namespace Autodesk.AutoCAD.MacroRecorder
{
    using System;
    using System.Runtime.Serialization;

    [Serializable()]
    class SysvarNode : CommonNode, ISysvarNode
    {
        string m_sysvarName;
        object m_value;

        public SysvarNode(string name, object val)
        {
            m_value = val;
            m_sysvarName = name;
        }

        protected SysvarNode(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }

        protected override void BagExchangeData(bool bSave)
        {
            base.BagExchangeData(bSave);
            this.BagExchangeDataHelper<string>("sysvarName", ref m_sysvarName, bSave);
            this.BagExchangeDataHelper<object>("value", ref m_value, bSave);
        }

        protected override void StateSetupImp()
        {
            base.StateSetupImp();
            // The owning macro is found through Util.GetMacroNode; when there is none, setup ends
            // after the base step.
            MacroNode macroNode = Util.GetMacroNode(this) as MacroNode;
            if (!DebugUtil.Verify(macroNode != null))
                return;
            macroNode.StatesStack.SuspendState(new SysvarStateDisabler(m_sysvarName), true);
        }

        protected override InvokeStatus InvokeImp()
        {
            InvokeStatus st = CheckCanInvoke();
            if (InvokeStatus.OK != st)
                return st;
            // A value rejected with InvalidInput is ignored, so playback goes on to the base
            // invocation; any other AutoCAD runtime error is rethrown.
            try
            {
                Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable(m_sysvarName, m_value);
            }
            catch(Autodesk.AutoCAD.Runtime.Exception ex)
            {
                if (ex.ErrorStatus != Autodesk.AutoCAD.Runtime.ErrorStatus.InvalidInput)
                    throw ex;
            }
            // The base invocation runs only after the variable has been set, and its status
            // becomes the result.
            return base.InvokeImp();
        }

        public string Name
        {
            get { return m_sysvarName; }
        }
        public object Value
        {
            get { return m_value; }
        }
    }
}
