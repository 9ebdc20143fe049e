using System;
using System.Runtime.Serialization;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.MacroRecorder
{
    /// <summary>
    /// A recorded command with the input given to it as children. Playback starts the command on
    /// the command line and lets the children answer its prompts.
    /// </summary>
    /// <remarks>
    /// CommonNode does not set up the states of command nodes, because the command state provider
    /// looks the command up by name; the constructor here does it once the name is known.
    /// </remarks>
    [Serializable]
    [StateProviders(typeof(CommandStateProvider))]
    public class CommandNode : CommandLineNode, ICommandNode
    {
        protected string m_globalName = "";
        protected int m_version;
        protected CommandFlags m_flags;
        protected ExtendedCommandFlags m_extendedFlags = ExtendedCommandFlags.None;
        protected bool m_playbackInput = true;
        /// <summary>
        /// Set for a command started while another one runs (a LISP command typed at a prompt).
        /// </summary>
        protected bool m_isTransparent = false;

        /// <summary>
        /// name is the command as it started (for example "line" or "_.LINE"); it is kept as the
        /// local name, and the global name is the upper-case name without prefixes.
        /// </summary>
        public CommandNode(string name, int version, CommandFlags flags)
            : base()
        {
            if (name == null)
                name = "";
            m_data = name;
            m_globalName = name.TrimStart('_', '.', '\'').ToUpperInvariant();
            m_version = version;
            m_flags = flags;
            m_extendedFlags = CommandStateProvider.GetExtendedCommandFlags(m_globalName);
            if (EnableStateManagement)
                InitStates();
        }

        protected CommandNode(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }

        protected override void BagExchangeData(bool bSave)
        {
            base.BagExchangeData(bSave);
            BagExchangeDataHelper<string>("m_globalName", ref m_globalName, bSave);
            BagExchangeDataHelper<int>("m_version", ref m_version, bSave);
            // The flags are kept as integers, so saved macros do not depend on the enum types.
            int flags = (int)m_flags;
            BagExchangeDataHelper<int>("m_flags", ref flags, bSave);
            m_flags = (CommandFlags)flags;
            int extendedFlags = (int)m_extendedFlags;
            BagExchangeDataHelper<int>("m_extendedFlags", ref extendedFlags, bSave);
            m_extendedFlags = (ExtendedCommandFlags)extendedFlags;
            BagExchangeDataHelper<bool>("m_playbackInput", ref m_playbackInput, bSave);
            BagExchangeDataHelper<bool>("m_isTransparent", ref m_isTransparent, bSave);
        }

        #region ICommandNode Members

        public virtual string CommandNameLocal
        {
            get { return (m_data as string) ?? ""; }
        }

        public virtual string CommandNameGlobal
        {
            get { return m_globalName; }
        }

        public virtual string CommandNameDisplay
        {
            get { return CommandNameLocal.TrimStart('_', '.', '\''); }
        }

        public int CommandVersion
        {
            get { return m_version; }
        }

        public CommandFlags CommandFlags
        {
            get { return m_flags; }
        }

        /// <summary>
        /// The flags of the command state map, plus LispCommand for a LISP (C:X) command.
        /// </summary>
        public ExtendedCommandFlags ExtendedCommandFlags
        {
            get
            {
                if (this is LispCommandNode)
                    return m_extendedFlags | ExtendedCommandFlags.LispCommand;
                return m_extendedFlags;
            }
        }

        /// <summary>
        /// False when the command's recorded input is not sent again at playback (its effect is
        /// replayed by other nodes, for example the view nodes of a ZOOM).
        /// </summary>
        public bool PlaybackInput
        {
            get { return m_playbackInput; }
            set
            {
                if (m_playbackInput == value)
                    return;
                m_playbackInput = value;
                FireNodeModified();
            }
        }

        public bool IsTransparent
        {
            get { return m_isTransparent; }
        }

        #endregion

        #region Playback

        /// <summary>
        /// Starts the command on the command line; it then waits for the input the children send.
        /// </summary>
        public virtual PromptStatus StartCommand(string cmd)
        {
            return CmdUtil.RunCommand(cmd);
        }

        /// <summary>
        /// Starts the command with its global name ("'" first for a transparent one) and replays
        /// the children. A step the user chose to skip (Continue) does not stop the others. If the
        /// command is still running after the last child, the user finishes it when some child
        /// pauses, otherwise it is cancelled.
        /// </summary>
        protected override InvokeStatus InvokeImp()
        {
            InvokeStatus status = CheckCanInvoke();
            if (status != InvokeStatus.OK)
                return status;

            if (!PlaybackInput)
                return InvokeChildrenWithoutInput();

            string cmdName = CommandNameGlobal;
            PromptStatus ps = StartCommand((m_isTransparent ? "'" : "") + "_." + cmdName);
            if (ps == PromptStatus.Error || ps == PromptStatus.Cancel)
                return ErrorHandler(ErrorType.Skippable, LocalResources.COMMAND_FAILED + " " + CommandNameDisplay + "\n");

            status = InvokeChildren();
            if (status != InvokeStatus.OK)
            {
                CmdUtil.CancelCommand(cmdName);
                return status;
            }

            if (Utils.IsCommandActive(cmdName))
            {
                if (Util.FindPausedChild(this) != null)
                {
                    if (CmdUtil.PauseWhileCommandIsInProgress(this, cmdName) != PromptStatus.OK)
                        return InvokeStatus.Cancel;
                }
                else
                    CmdUtil.CancelCommand(cmdName);
            }
            return InvokeStatus.OK;
        }

        /// <summary>
        /// Like the base, but a child that returns Continue (skipped after an error) lets the
        /// following children run.
        /// </summary>
        protected override InvokeStatus InvokeChildren()
        {
            foreach (INode child in Children)
            {
                IInvokable invokable = child as IInvokable;
                if (invokable == null)
                    continue;
                InvokeStatus result = invokable.Invoke();
                if (result == InvokeStatus.Continue)
                    continue;
                if (result != InvokeStatus.OK)
                    return result;
            }
            return InvokeStatus.OK;
        }

        /// <summary>
        /// Replays the children that are not prompt input, without starting the command.
        /// </summary>
        protected InvokeStatus InvokeChildrenWithoutInput()
        {
            foreach (INode child in Children)
            {
                IInvokable invokable = child as IInvokable;
                if (invokable == null || child is IGetInputNode)
                    continue;
                InvokeStatus result = invokable.Invoke();
                if (result != InvokeStatus.OK && result != InvokeStatus.Continue)
                    return result;
            }
            return InvokeStatus.OK;
        }

        #endregion
    }
}
