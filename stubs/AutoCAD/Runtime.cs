// Stand-in for AutoCAD (the host program): Autodesk.AutoCAD.Runtime, the attribute that names a
// command, the interface of a plug-in's start and end, and AutoCAD's exception with its status.
using System;

namespace Autodesk.AutoCAD.Runtime
{
    /// <summary>How a command behaves (bits; only the flags the plug-ins name).</summary>
    [Flags]
    public enum CommandFlags
    {
        Modal = 0,
        UsePickSet = 0x2,
        Redraw = 0x4,
        Session = 0x200000,
        NoHistory = 0x800000,
        NoActionRecording = 0x4000000,
        ActionMacro = 0x8000000,
    }

    /// <summary>Marks a public method as a command typed at the command line.</summary>
    [AttributeUsage(AttributeTargets.Method, AllowMultiple = true)]
    public sealed partial class CommandMethodAttribute : Attribute
    {
        public CommandMethodAttribute(string globalName) : this(null, globalName, CommandFlags.Modal) { }
        public CommandMethodAttribute(string globalName, CommandFlags flags) : this(null, globalName, flags) { }
        public CommandMethodAttribute(string groupName, string globalName, CommandFlags flags)
        {
            GroupName = groupName;
            GlobalName = globalName;
            Flags = flags;
        }

        public string GroupName { get; private set; }
        public string GlobalName { get; private set; }
        public CommandFlags Flags { get; private set; }
    }

    /// <summary>A plug-in's start (after loading) and end (when the host quits).</summary>
    public partial interface IExtensionApplication
    {
        void Initialize();
        void Terminate();
    }

    /// <summary>Outcome of an AutoCAD call.</summary>
    public enum ErrorStatus
    {
        OK = 0,
        InvalidInput,
        NoDeviceHit,
    }

    /// <summary>An error raised by the host; the message is the status name.</summary>
    public partial class Exception : System.Exception
    {
        public Exception(ErrorStatus errorStatus) : base(errorStatus.ToString())
        {
            ErrorStatus = errorStatus;
        }

        public ErrorStatus ErrorStatus { get; private set; }
    }
}
