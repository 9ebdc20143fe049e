/*
 * Declares the contracts for a macro recorder that runs inside AutoCAD. A recorded macro is a tree
 * of INode objects, linked through Parent and Children. Specialised node interfaces describe
 * commands, input prompts, selections, dialogs, system variables, layout changes, tool palette
 * drops and property edits, and invokable nodes report the outcome of each step as an
 * InvokeStatus. Event sources raise record events and may edit a pending event list.
 * IRecorderServices ties per-document recorder data, the macro manager and global flags together,
 * while the state interfaces capture values at recording, playback or current time so they can be
 * compared.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Internal.PreviousInput;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Internal.Reactors;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Windows;
using Autodesk.AutoCAD.Windows.ToolPalette;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.AutoCAD.MacroRecorder
{
    /// <summary>
    /// COM view of a property identifier exposed by the host. Because it is a ComImport dual
    /// interface, the runtime binds calls through the vtable in declaration order, so members must
    /// not be reordered. The DispIds 1 to 6 serve late-bound IDispatch callers.
    /// </summary>
    [Guid("B2BB79F7-06BD-42FB-814F-EFD656C1698C")]
    [ComImport]
    [TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
    public interface IAcPiPropertyIdentifier
    {
        [DispId(1)]
        string Name
        {
            // Strings cross the COM boundary as BSTRs in both directions.
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }

        [DispId(2)]
        ushort Type
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(2)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(2)]
            [param: In]
            set;
        }

        [DispId(3)]
        Guid ControlCLSID
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(3)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(3)]
            [param: In]
            set;
        }

        /// <summary>
        /// UnmanagedType.Struct on an object marshals it as a VARIANT, so Value can carry any
        /// automation-compatible type.
        /// </summary>
        [DispId(4)]
        object Value
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(4)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(4)]
            [param: In]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }

        [DispId(5)]
        string Categories
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(5)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(5)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }

        /// <summary>
        /// Unlike the other members, ValueAsString has no DispId on the property itself; only its
        /// accessors carry DispId 6.
        /// </summary>
        [DispId(6)]
        string ValueAsString
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [DispId(6)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            [DispId(6)]
            set;
        }
    }
    /// <summary>
    /// IUnknown-only COM interface, so calls go purely through vtable slots in declaration order.
    /// The DispId attributes do not drive dispatch here.
    /// </summary>
    [Guid("A20A927F-5508-4624-9157-FD5CBE5B2D64")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [ComImport]
    public interface IAcPpPalette
    {
        [DispId(1)]
        string Name
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
    }
    /// <summary>
    /// Shared base for nodes that arise from command-line activity. Data is untyped, so consumers
    /// must know the concrete payload for each node kind.
    /// </summary>
    public interface ICommandLineNode : IInvokable, INode
    {
        object Data { get; }
    }
    /// <summary>
    /// Keeps three forms of the command name side by side (local, global and display), along with
    /// the command's flags and version. PlaybackInput is a separate flag exposed with them.
    /// </summary>
    public interface ICommandNode : ICommandLineNode, IInvokable, INode
    {
        string CommandNameLocal { get; }

        string CommandNameGlobal { get; }

        string CommandNameDisplay { get; }

        int CommandVersion { get; }

        CommandFlags CommandFlags { get; }

        ExtendedCommandFlags ExtendedCommandFlags { get; }

        bool PlaybackInput { get; }
    }
    /// <summary>
    /// Per-document bundle that links one document to its event source manager, its recorder and
    /// the macro being played back. Instances are reached through
    /// IRecorderServices.GetDocumentData.
    /// </summary>
    public interface IDocumentData
    {
        IEventSourceManager EventSourceManager { get; }
        IRecorder MacroRecorder { get; }
        Document Doc { get; }
        bool Enabled { get; set; }
        IMacroNode PlaybackMacro { get; }
    }
    public interface IEditable
    {
        bool IsEditable { get; }
        void SetValue(object newValue);
    }
    /// <summary>
    /// Carries error details and the chosen outcome. HandleIt returns the InvokeStatus that
    /// playback continues with, and the same bfromOPM flag is passed through
    /// IRecorderServices.HandleError.
    /// </summary>
    public interface IErrorHandler
    {
        string Description { get; set; }
        ErrorType Severity { get; set; }
        bool CanRequestUserAssistance { get; set; }
        InvokeStatus ReturnStatus { get; set; }
        int RequestUserAssistence { get; set; }
        bool ShowCmdLineHistory { set; }
        bool BatchMacroProcessing { set; }
        InvokeStatus HandleIt(bool bfromOPM);
    }
    /// <summary>
    /// PeekEvent receives a mutable list of pending events and reports, as a PeekEventStatus flag
    /// combination, whether it modified, added or removed entries. RecordStart, RecordEnd and
    /// RecordItem share one handler type.
    /// </summary>
    public interface IEventSource
    {
        event RecordEventHandler RecordStart;
        event RecordEventHandler RecordEnd;
        event RecordEventHandler RecordItem;
        PeekEventStatus PeekEvent(IList<EventData> events);
        void Initialize(Document doc);
        string EventSourceId { get; }
        bool Enabled { get; set; }
    }

    /// <summary>
    /// Composite: the manager is itself an IEventSource and also a list of child sources. It has
    /// its own parameterless Initialize and Uninitialize, separate from the per-document Initialize
    /// it inherits.
    /// </summary>
    public interface IEventSourceManager : IEventSource, IList<IEventSource>, ICollection<IEventSource>, IEnumerable<IEventSource>, System.Collections.IEnumerable
    {
        void Initialize();
        void Uninitialize();
    }

    public interface IGetBasePointNode : IGetPointNode, IGetInputNode, ICommandLineNode, IInvokable, INode, IPausable, IEditable
    {
        Point3d BasePoint { get; }
    }
    /// <summary>
    /// Contract for nodes that answer a prompt. ReturnStatus is settable, so playback can record
    /// how the prompt ended. IsEnter and IsCancel expose those outcomes directly.
    /// </summary>
    public interface IGetInputNode : ICommandLineNode, IInvokable, INode, IPausable, IEditable
    {
        string Prompt { get; set; }
        string PromptDisplay { get; }
        PromptStatus ReturnStatus { get; set; }
        bool IsEnter { get; }
        bool IsCancel { get; }
        object DefaultValue { get; }
        string DefaultValueDisplay { get; }
        InputModes InputMode { get; }
        /// <summary>
        /// The ForDisplay argument selects between a display form and another form of the same
        /// value.
        /// </summary>
        string GetValueAsString(bool ForDisplay);
        bool ConvertToDefaultValueNode();
    }
    /// <summary>
    /// CanBeRelative and Relative are separate members, so whether a point may be replayed relative
    /// is reported apart from whether it is.
    /// </summary>
    public interface IGetPointNode : IGetInputNode, ICommandLineNode, IInvokable, INode, IPausable, IEditable
    {
        bool CanBeRelative { get; }
        bool Relative { get; set; }
    }
    /// <summary>
    /// Captures an in-place text edit as the final string plus how the editor was exited.
    /// </summary>
    public interface IInPlaceEditNode : IInvokable, INode, IPausable
    {
        string InPlaceEditString { get; }
        IPEEventArgs.IPEExitStatus ExitStatus { get; }
    }
    /// <summary>
    /// PreInvoke and Invoke are separate calls, and CanInvoke reports whether Invoke is available.
    /// The order in which a caller uses them is not fixed by this interface.
    /// </summary>
    public interface IInvokable
    {
        bool CanInvoke { get; }
        InvokeStatus Invoke();
        void PreInvoke();
    }
    /// <summary>
    /// OK is 0, so default(InvokeStatus) is OK.
    /// </summary>
    public enum InvokeStatus
    {
        OK,
        Cancel,
        Interact,
        Continue
    }
    public interface ILayoutEventNode : INode
    {
        string Name { get; }
        LayoutEventType EventType { get; }
    }
    public enum LayoutEventType
    {
        Created,
        Switched,
        Removed,
        Copied,
        Renamed
    }
    /// <summary>
    /// Generic notifications for list changes, including a separate event for items whose index
    /// changed.
    /// </summary>
    public interface IListEvents<T>
    {
        event CollectionEventHandler<T> ItemAdded;
        event CollectionEventHandler<T> ItemRemoved;
        event CollectionEventHandler<T> ItemReIndexed;
    }
    /// <summary>
    /// Base for macro roots. LastEntity is a database Handle rather than an object reference.
    /// </summary>
    public interface IMacroBaseNode : IInvokable, INode
    {
        string Name { get; }
        Handle LastEntity { get; }
    }
    /// <summary>
    /// Central registry of macros by name. It creates, loads, saves, clones and copies macros,
    /// hands out proxies by key or by macro, and keeps an MRU list. FireMacroCollectionModified is
    /// public, so code outside the manager can raise MacroCollectionModified.
    /// </summary>
    public interface IMacroManager
    {
        IList<string> MacroNames { get; }
        IMacroNode GetMacro(string name, bool bCreate);
        IMacroNode LoadMacro(string filename);
        MacroProxy GetProxy(string key);
        MacroProxy GetProxy(IMacroNode macro);
        bool SaveMacro(IMacroNode macro, SaveMacroFlag saveFlag);
        void SaveMacroAs(string filename, IMacroNode macro);
        MacroNameStatus ValidateMacroName(string name);
        IMacroNode CreateNewMacro();
        void RemoveMacro(string name, bool deleteFile);
        bool HasMacro(string name);
        IList<string> MRUList { get; }
        void AddToMRUList(string macro);
        IMacroNode CloneMacro(IMacroNode macro);
        IMacroNode CopyMacro(IMacroNode macro);
        event MacroNameCollectionEventHandler MacroCollectionModified;
        event MacroMRUListEventHandler MacroMRUListModified;
        void FireMacroCollectionModified(object macroMgr, MacroProxyModifiedEventArgs ea);
    }
    /// <summary>
    /// Result of ValidateMacroName. OK is 0, and every other member names a reason the name was
    /// rejected.
    /// </summary>
    public enum MacroNameStatus
    {
        OK,
        Empty,
        InvalidCharacters,
        NameTooLong,
        MacroNameInUse,
        ProtectedCommandName,
        InRecording,
        InPlayback,
        OSReserved,
        OSFileNotAccessible
    }
    /// <summary>
    /// Extends IDisposable, so whoever obtains a macro node is responsible for disposing it.
    /// </summary>
    public interface IMacroNode : IMacroBaseNode, IInvokable, INode, IDisposable
    {
        string MacroDescription { get; set; }
        bool RestoreViewAtInput { get; set; }
        bool RestoreViewAfterPlayback { get; set; }
        bool CheckInconsistency { get; set; }
        bool IsCurrentNodePaused { get; }
        string RecordedApplicationVersion { get; }
        SelectionSet InitialImplied { get; }
    }
    public delegate void MacroMRUListEventHandler(object macroMgr, MacroMRUListEventArgs ea);
    public delegate void MacroNameCollectionEventHandler(object macroMgr, MacroProxyModifiedEventArgs ea);
    public interface IModalDialogNode : INode, IPausable
    {
        string Title { get; }
        bool CanAutomated { get; }
    }
    /// <summary>
    /// Tree contract for every recorded step. NodeModified lets observers react to edits, and
    /// Visible allows nodes to exist in the tree without being shown.
    /// </summary>
    public interface INode
    {
        event NodeModifiedEventHandler NodeModified;
        INode Parent { get; }
        IList<INode> Children { get; }
        string NodeId { get; }
        bool Visible { get; }
    }
    public delegate void NodeModifiedEventHandler(object senderNode, NodeModifiedEventArgs ea);
    public interface IOPMObjectFilterNode : IInvokable, ISessionNode, INode
    {
        Guid EntityCLSID { get; }
        string EntityName { get; }
    }
    /// <summary>
    /// CanPause reports whether pausing applies, and Paused holds the current setting.
    /// </summary>
    public interface IPausable
    {
        bool CanPause { get; }
        bool Paused { get; set; }
    }

    /// <summary>
    /// Bit flags that may be combined; for example, EventModified | EventAdded = 3. Continue is 0,
    /// meaning no bits are set, so it can only be detected by equality and not by a bit test.
    /// </summary>
    [Flags()]
    public enum PeekEventStatus
    {
        Continue = 0,
        EventModified = 1,
        EventAdded = 2,
        EventRemoved = 4
    }
    /// <summary>
    /// Snapshot of one property edit, mirroring the fields of IAcPiPropertyIdentifier together with
    /// the host object.
    /// </summary>
    public interface IPropertyInspectorNode : IInvokable, ISessionNode, INode
    {
        object Host { get; }
        object Value { get; }
        string ValueAsString { get; }
        string Name { get; }
        string Categories { get; }
        ushort Type { get; }
    }
    public interface IPropertyPaletteNode : IInvokable, ISessionNode, INode
    {
        bool IsZeroSelection { get; }
    }
    public interface IPropertyValueWrapper
    {
        object Value { get; set; }
    }
    public delegate void RecordEventHandler(object sender, RecordEventArgs ea);

    /// <summary>
    /// EventStart is 0, so it is the value when neither EventEnd nor EventItem is set.
    /// </summary>
    [Flags()]
    public enum RecordEventType
    {
        EventStart = 0,
        EventEnd = 1,
        EventItem = 2
    }
    /// <summary>
    /// Two StartRecording overloads exist: one starts under a given root node, the other takes no
    /// root. RootNode and ActiveNode expose where recording currently stands.
    /// </summary>
    public interface IRecorder
    {
        event RecorderStateChangedEventHandler RecorderStateChanged;
        bool IsRecording { get; }
        void StartRecording(INode rootNode);
        void StartRecording();
        void StopRecording();
        INode RootNode { get; }
        INode ActiveNode { get; }
        bool PauseNextRecordedNode { get; set; }
    }
    public delegate void RecorderStateChangedEventHandler(object senderRecorder, EventArgs ea);
    /// <summary>
    /// EnableAll is 0, the absence of flags. DisableRecording = 1 is the only real bit.
    /// </summary>
    [Flags()]
    public enum RecorderFlags
    {
        EnableAll = 0,
        DisableRecording = 1
    }

    public delegate void RecorderFlagsChangedEventHandler(object services, EventArgs ea);
    /// <summary>
    /// Application-wide entry point. The three GetDocumentData overloads differ in which document
    /// is used and in whether only existing data is returned (findExistingOnly). EventSourceTypes
    /// lists types rather than instances.
    /// </summary>
    public interface IRecorderServices
    {
        IDocumentData GetDocumentData();
        IDocumentData GetDocumentData(Document doc);
        IDocumentData GetDocumentData(Document doc, bool findExistingOnly);

        IList<Type> EventSourceTypes { get; }

        IMacroManager Macros { get; }

        RecorderFlags RecorderFlags { get; set; }

        TaskDialogUtil TaskDialogUtilities { get; }

        InvokeStatus HandleError(IErrorHandler errObject, bool bfromOPM);

        event CurrentDocumentChangedEventHandler CurrentDocumentChanged;

        event NodeModifiedEventHandler NodeModified;

        event RecorderStateChangedEventHandler RecorderStateChanged;

        event EventSourceChangedEventHandler EventSourceAdded;

        event EventSourceChangedEventHandler EventSourceRemoved;

        event RecorderFlagsChangedEventHandler RecorderFlagsChanged;
    }
    /// <summary>
    /// Selection prompts can be replayed using either the playback pickfirst set or an inferred
    /// selection, each gated by its own Can* property.
    /// </summary>
    public interface ISelectObjectsNode : IGetInputNode, ICommandLineNode, IInvokable, INode, IPausable, IEditable
    {
        bool UsePlaybackPickfirst { get; set; }
        bool UseInferredSelection { get; set; }
        bool CanUseInferredSelection { get; }
        bool CanUsePlaybackPickfirst { get; }
    }
    /// <summary>
    /// Ordered list of state items that can be captured or applied as a group for a given
    /// StateFlag.
    /// </summary>
    public interface IState : IList<IStateItem>, ICollection<IStateItem>, IEnumerable<IStateItem>, System.Collections.IEnumerable
    {
        void GetAt(StateFlag flag);
        void SetAs(StateFlag flag);
    }

    public interface IStateAware
    {
        IState State { get; }

        void StateSetup();
        void StateCleanup();
    }

    /// <summary>
    /// HasChanged compares two captured snapshots, for example the Recording snapshot against the
    /// Current one.
    /// </summary>
    public interface IStateItem
    {
        object Get();
        void GetAt(StateFlag flag);
        void SetAs(StateFlag flag);
        bool HasChanged(StateFlag s1, StateFlag s2);
    }

    /// <summary>
    /// StateRegistery maps a node type to its providers. Setup returns a bool outcome for preparing
    /// a state-aware node.
    /// </summary>
    public interface IStateManager
    {
        bool Setup(IStateAware node);
        Dictionary<Type, IStateProvider[]> StateRegistery { get; }
    }

    public interface IStateProvider
    {
        bool Setup(IStateAware node);
    }

    /// <summary>
    /// Numbering starts at 1, so Playback is 2 and Current is 3. default(StateFlag), which is 0, is
    /// not a named member.
    /// </summary>
    public enum StateFlag
    {
        Recording = 1,
        Playback,
        Current
    }
    /// <summary>
    /// Passed to IMacroManager.SaveMacro to say whether the save creates, overwrites or edits a
    /// macro.
    /// </summary>
    public enum SaveMacroFlag
    {
        Create,
        Overwrite,
        Edit
    }

    public interface ISysvarNode : INode
    {
        string Name { get; }
        object Value { get; }
    }
    /// <summary>
    /// Records a tool palette operation: the item's Guid and name, the drop point in world
    /// coordinates, and the raw key-state bits present at the drop.
    /// </summary>
    public interface IToolPaletteItemNode : INode
    {
        TPOperationFlag TPOperation { get; }
        Point3d DropPoint { get; }
        Guid Id { get; }
        uint KeyState { get; }
        string Name { get; }
        string Description { get; }
    }
    /// <summary>
    /// Message is settable, so a user message node can be edited after it is recorded.
    /// </summary>
    public interface IUserMessageNode : INode
    {
        string Message { get; set; }
    }
}
