using System;
using System.Runtime.Serialization;
using Autodesk.AutoCAD.EditorInput;

namespace Autodesk.AutoCAD.MacroRecorder
{
    /// <summary>
    /// A node that replays something typed on the command line: a command (CommandNode) or an
    /// answer to a prompt (GetInputNode). Data is what was typed or picked: the command name, a
    /// point, a distance, a keyword, a colour, ...
    /// </summary>
    [Serializable]
    public class CommandLineNode : CommonNode, ICommandLineNode
    {
        /// <summary>
        /// The recorded value; saved with the macro.
        /// </summary>
        protected object m_data;

        public CommandLineNode()
            : base()
        {
        }

        protected CommandLineNode(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }

        protected override void BagExchangeData(bool bSave)
        {
            base.BagExchangeData(bSave);
            BagExchangeDataHelper<object>("m_data", ref m_data, bSave);
        }

        public virtual object Data
        {
            get { return m_data; }
            set
            {
                m_data = value;
                FireNodeModified();
            }
        }

        /// <summary>
        /// Sends the recorded value to the command line, then replays the children. A null value
        /// cancels, like a recorded Esc.
        /// </summary>
        protected override InvokeStatus InvokeImp()
        {
            InvokeStatus status = CheckCanInvoke();
            if (status != InvokeStatus.OK)
                return status;

            PromptStatus ps = CmdUtil.RunCommand(m_data);
            if (ps == PromptStatus.Error || (ps == PromptStatus.Cancel && m_data != null))
                return ErrorHandler(ErrorType.Skippable, LocalResources.COMMAND_FAILED + " " + Util.GetNodeCommandNameDisplay(this) + "\n");

            return InvokeChildren();
        }

        /// <summary>
        /// Reports a playback error through the recorder services with the command line history
        /// shown, outside the property palette.
        /// </summary>
        public virtual InvokeStatus ErrorHandler(ErrorType errLevel, string errDesc)
        {
            return ErrorHandler(errLevel, errDesc, true, false);
        }
    }
}
