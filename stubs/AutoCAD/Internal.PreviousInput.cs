// Stand-in for AutoCAD (the host program): Autodesk.AutoCAD.Internal.PreviousInput, the monitor
// of a drawing's command line the macro recorder listens to: commands starting and ending (taken
// from the host's command line), answers to prompts and selection operations (raised by the
// editor's prompts), and what the prompt being answered shows and accepts.
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Host;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.Internal.PreviousInput
{
    /// <summary>What a prompt asks for.</summary>
    public enum InputModes
    {
        NoInput = 0,
        Point = 1,
        Point2d = 2,
        PointPerp = 3,
        PointWCSorUCS = 4,
        Point2dOrDistance = 5,
        Angle = 6,
        Orientation = 7,
        Elevation = 8,
        Distance = 9,
        Offset = 10,
        Thickness = 11,
        ColorIndex = 12,
        WorldCoordsWithColorOrNone = 13,
        kNUM = 16,
        kARRAY = 17,
        Keyword = 32,
        String = 64,
        AngleOrPoint = 4096,
        DistanceOrPoint = 8192,
        /// <summary>A point picked (the same as Point).</summary>
        kRANDOM = Point,
        /// <summary>A point given relative to another (the same as Point; written with "@").</summary>
        kDISPLACEMENT = Point,
    }

    /// <summary>How the prompt takes its input.</summary>
    [Flags]
    public enum InputControlFlags
    {
        None = 0,
        PointIs3d = 1,
    }

    public static class MonitorInputFlags
    {
        public const InputControlFlags kPointIs3d = InputControlFlags.PointIs3d;
    }

    /// <summary>How objects were selected by one selection operation.</summary>
    public enum SelectionMode
    {
        Box = 0,
        Last = 1,
        Previous = 2,
        All = 3,
        Window = 4,
        CrossingWindow = 5,
        WindowPolygon = 6,
        CrossingPolygon = 7,
        Fence = 8,
        Group = 9,
    }

    public delegate void InputStringEventHandler(object sender, InputStringEventArgs e);
    public delegate void GetInputEventHandler(object sender, GetInputEventArgs e);
    public delegate void SelectOperationEventHandler(object sender, SelectOperationEventArgs e);

    /// <summary>A command's global name.</summary>
    public class InputStringEventArgs : EventArgs
    {
        public InputStringEventArgs(string value)
        {
            Value = value;
        }

        public string Value { get; private set; }
    }

    /// <summary>A prompt answered: the value given, what was asked for, and how it ended.</summary>
    public class GetInputEventArgs : EventArgs
    {
        public GetInputEventArgs(object value, InputModes mode, PromptStatus returnStatus)
        {
            Value = value;
            Mode = mode;
            ReturnStatus = returnStatus;
        }

        public object Value { get; private set; }
        public InputModes Mode { get; private set; }
        public PromptStatus ReturnStatus { get; private set; }
    }

    /// <summary>One selection operation at "Select objects:": a pick, a window, Last, All...</summary>
    public class SelectOperationEventArgs : EventArgs
    {
        public SelectOperationEventArgs(SelectionMode selectionMode, Point3dCollection points, bool isAdding, bool isCrossingBox)
        {
            SelectionMode = selectionMode;
            Points = points;
            IsAdding = isAdding;
            IsCrossingBox = isCrossingBox;
        }

        public SelectionMode SelectionMode { get; private set; }
        public Point3dCollection Points { get; private set; }
        public bool IsAdding { get; private set; }
        public bool IsCrossingBox { get; private set; }
        public bool IsSubSelection { get; set; }
        public bool IsCancel { get; set; }
        /// <summary>Bits; 256 marks an undo of the last operation.</summary>
        public int SelectionFlags { get; set; }
    }

    /// <summary>
    /// A drawing's command line as the recorder sees it. Commands come from the host's command
    /// line; the editor's prompts set the Current... values and raise InputEnded and
    /// SelectOperation.
    /// </summary>
    public class CommandLineMonitor
    {
        public event InputStringEventHandler CommandWillStart;
        public event InputStringEventHandler CommandEnded;
        public event GetInputEventHandler InputEnded;
        public event SelectOperationEventHandler SelectOperation;

        /// <summary>The prompt shown last.</summary>
        public string CurrentPrompt { get; internal set; }
        /// <summary>The keywords the prompt accepts, global names then "_" and local names.</summary>
        public string CurrentKeywordsIn { get; internal set; }
        /// <summary>The keywords the prompt being answered accepts (as CurrentKeywordsIn).</summary>
        public string CurrentInitgetKeywords { get { return CurrentKeywordsIn; } }
        public int CurrentInitgetFlags { get; internal set; }
        public InputControlFlags CurrentInputControlFlags { get; internal set; }
        /// <summary>For an angle or distance prompt: true when a point answered it.</summary>
        public bool CurrentPointOutFlag { get; internal set; }
        /// <summary>For an angle or distance prompt: the text typed.</summary>
        public string CurrentStringOut { get; internal set; }
        /// <summary>The number of objects the selection prompt holds now.</summary>
        public int LastNotifiedSSGetCount { get; internal set; }

        internal void RaiseCommandWillStart(string globalName) { Raise(CommandWillStart, globalName); }

        internal void RaiseCommandEnded(string globalName) { Raise(CommandEnded, globalName); }

        void Raise(InputStringEventHandler handler, string name)
        {
            if (handler != null)
                handler(this, new InputStringEventArgs(name));
        }

        /// <summary>Sets what the prompt shows and accepts, before it is answered.</summary>
        internal void SetPrompt(string prompt, string keywords, InputControlFlags flags)
        {
            CurrentPrompt = prompt;
            CurrentKeywordsIn = keywords;
            CurrentInputControlFlags = flags;
            CurrentInitgetFlags = 0;
            CurrentPointOutFlag = false;
            CurrentStringOut = null;
        }

        internal void RaiseInputEnded(object value, InputModes mode, PromptStatus status)
        {
            var handler = InputEnded;
            if (handler != null)
                handler(this, new GetInputEventArgs(value, mode, status));
        }

        internal void RaiseSelectOperation(SelectOperationEventArgs e)
        {
            var handler = SelectOperation;
            if (handler != null)
                handler(this, e);
        }
    }

    /// <summary>The monitors, one for each drawing, and the state of the command stack.</summary>
    public class CommandLineMonitorServices
    {
        static readonly CommandLineMonitorServices instance = new CommandLineMonitorServices();
        readonly Dictionary<Document, CommandLineMonitor> monitors = new Dictionary<Document, CommandLineMonitor>();

        CommandLineMonitorServices()
        {
            CommandLine.CommandWillStart += name => Current(m => m.RaiseCommandWillStart(name));
            CommandLine.CommandEnded += name => Current(m => m.RaiseCommandEnded(name));
            CommandLine.CommandCancelled += name => Current(m => m.RaiseCommandEnded(name));
            CommandLine.CommandFailed += name => Current(m => m.RaiseCommandEnded(name));
        }

        public static CommandLineMonitorServices Instance() { return instance; }

        /// <summary>The drawing's monitor (made on first use); null for no drawing.</summary>
        public CommandLineMonitor GetCommandLineMonitor(Document document)
        {
            if (document == null)
                return null;
            CommandLineMonitor monitor;
            if (!monitors.TryGetValue(document, out monitor))
                monitors[document] = monitor = new CommandLineMonitor();
            return monitor;
        }

        /// <summary>Runs the action on the active drawing's monitor, when there is one.</summary>
        internal void Current(Action<CommandLineMonitor> action)
        {
            CommandLineMonitor monitor = GetCommandLineMonitor(ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument);
            if (monitor != null)
                action(monitor);
        }

        /// <summary>The flags of the command running (the innermost one); none at "Command:".</summary>
        public CommandFlags ActiveCommandFlags()
        {
            IList<HostCommand> active = CommandLine.ActiveCommands;
            return active.Count == 0 ? CommandFlags.Modal : active[active.Count - 1].Flags;
        }

        /// <summary>How many commands are running, one inside the other.</summary>
        public int CommandNestedDepth()
        {
            return CommandLine.ActiveCommands.Count;
        }
    }
}
