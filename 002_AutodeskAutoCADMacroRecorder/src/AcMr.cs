/*
 * Defines the event argument types that the macro recorder raises for node changes, document
 * switches, event source state changes, macro proxy and MRU list changes, and recording start or
 * completion, and TaskDialogUtil, which puts recorder messages and questions in front of the user.
 * Each public TaskDialogUtil method builds a dictionary of named values, loads a task dialog with
 * CreateFromFile from QuadatorTaskDialogs.Source(), and shows it through the private Show. Show
 * picks a parent window and raises IsDisplayMacroTaskDialog while the dialog is open. The returned
 * int is cast to a per-dialog choice enum, and any value not listed in that method's switch
 * becomes a fixed default. Whether a dialog appears depends on the caller's showDialog flag and,
 * in many methods, also on CheckShowDialog. When no dialog is shown, a method returns a default
 * choice, writes to the active document's command line, or asks a Yes/No keyword question there.
 */
namespace Autodesk.AutoCAD.MacroRecorder {
    #region EventArg classes
    /// <summary>
    /// Event argument for node modified event
    /// </summary>
    public class NodeModifiedEventArgs : System.EventArgs {
        /// <summary>
        /// Members start at 1, so a default-initialized EventId (0) matches no named value.
        /// </summary>
        public enum EventId { Modified = 1, ToBeDeleted = 2, ChildAdded = 3, ChildRemoved = 4, BeforeInvoked = 5, Invoked = 6, MacroCompleted = 7, SilentInvoke = 8 };
        public EventId Id;  // Notice upper case from http://msdn.microsoft.com/library/en-us/cpgenref/html/cpconnamingguidelines.asp?frame=true#cpconnamingguidelines_topic5
        public INode Node;
        /// <summary>
        /// Both values are stored as given with no null check, and the fields stay public and
        /// writable after construction.
        /// </summary>
        public NodeModifiedEventArgs(INode node, EventId id) {
            Node = node;
            Id = id;
        }
    }
    /// <summary>
    /// Event argument for DocoumentEvents.DocumentSwitched Event
    /// </summary>
    public class DocumentEventArgs : System.EventArgs {
        public enum EventId { Switched = 1, Opened = 2, Closing = 3 };
        public IDocumentData docData;
        public EventId Id;
        /// <summary>
        /// No validation here either, so docData may be null if the raiser passes null.
        /// </summary>
        public DocumentEventArgs(IDocumentData data, EventId id) {
            docData = data;
            Id = id;  // Notice upper case from http://msdn.microsoft.com/library/en-us/cpgenref/html/cpconnamingguidelines.asp?frame=true#cpconnamingguidelines_topic5
        }
    }
    /// <summary>
    /// Event argument for EventSourceEvents.StateChange Event
    /// </summary>
    public class EventSourceEventArgs : System.EventArgs {
        public System.Type EventSourceType;
        /// <summary>
        /// Only the Type of the event source is carried; the new state itself is not part of these
        /// arguments.
        /// </summary>
        public EventSourceEventArgs(System.Type type) {
            EventSourceType = type;
        }
    }
    /// <summary>
    /// Event argument for MacroProxy Modified Events
    /// </summary>
    public class MacroProxyModifiedEventArgs : System.EventArgs {
        /// <summary>
        /// Unlike NodeModifiedEventArgs.EventId, this enum starts at 0x00, so default(EventId) is
        /// Added.
        /// </summary>
        public enum EventId { Added = 0x00, Removed = 0x01, Modified = 0x02, CancelSave = 0x03, Refresh = 0x04 };
        private MacroProxy m_proxy;
        private EventId m_id;
        /// <summary>
        /// Stays null unless the three-argument constructor supplies a name; the two-argument
        /// constructor passes null explicitly.
        /// </summary>
        private string m_originalMacroName = null;
        /// <summary>
        /// Proxy, Id and OriginalMacroName have getters only, so these arguments cannot be changed
        /// once constructed.
        /// </summary>
        public MacroProxy Proxy {
            get {
                return m_proxy;
            }
        }
        public EventId Id {
            get {
                return m_id;
            }
        }
        public string OriginalMacroName {
            get {
                return m_originalMacroName;
            }
        }
        /// <summary>
        /// Chains to the full constructor with a null original name, so handlers must treat
        /// OriginalMacroName as optional.
        /// </summary>
        public MacroProxyModifiedEventArgs(MacroProxy proxy, EventId id)
            : this(proxy, null, id) {
        }
        public MacroProxyModifiedEventArgs(MacroProxy proxy, string strOriginalMacroName, EventId id) {
            m_proxy = proxy;
            m_originalMacroName = strOriginalMacroName;
            m_id = id;
        }
    }
    /// <summary>
    /// Event argument for MacroMRUList Modified Events
    /// </summary>
    public class MacroMRUListEventArgs : System.EventArgs {
        /// <summary>
        /// Starts at 0x00 like the proxy enum, so a default-initialized value reads as Added.
        /// </summary>
        public enum EventId { Added = 0x00, Removed = 0x01, ReIndexed = 0x02 };
        private string m_macroName;
        private EventId m_id;
        private string m_originalMacroName = null;
        public string MacroName {
            get {
                return m_macroName;
            }
        }
        public EventId Id {
            get {
                return m_id;
            }
        }
        public string OriginalMacroName {
            get {
                return m_originalMacroName;
            }
        }
        /// <summary>
        /// Same chaining as the proxy arguments: OriginalMacroName is null for this overload.
        /// </summary>
        public MacroMRUListEventArgs(string strMacroName, EventId id)
            : this(strMacroName, null, id) {
        }
        public MacroMRUListEventArgs(string strMacroName, string strOriginalMacroName, EventId id) {
            m_macroName = strMacroName;
            m_originalMacroName = strOriginalMacroName;
            m_id = id;
        }
    }
    /// <summary>
    /// Event argument for RecordingStarted/RecordingCompleted Event
    /// </summary>
    public class EventData {
        /// <summary>
        /// EventData does not derive from EventArgs; it bundles sender, arguments and event type so
        /// one recording event can be passed around as a single object.
        /// </summary>
        public object Sender;
        public RecordEventArgs Args;
        public RecordEventType EventType;
        public EventData(object sender, RecordEventArgs ea, RecordEventType type) {
            Sender = sender;
            Args = ea;
            EventType = type;
        }
    }
    public class RecordEventArgs : System.EventArgs {
        public INode Node;
        /// <summary>
        /// Public and writable with a default of false; nothing in this type sets it.
        /// </summary>
        public bool RemoveNode = false;
    }
    #endregion
}
namespace Autodesk.AutoCAD.MacroRecorder {
    using Autodesk.AutoCAD.EditorInput;
    using Autodesk.AutoCAD.Runtime;

    using Autodesk.AutoCAD.ApplicationServices;

    using Autodesk.AutoCAD.Internal;
    using System;

    using System.Windows.Interop;
    using System.Windows;
    using System.Collections.Generic;
    using Autodesk.Windows;
    using Autodesk.AutoCAD.ApplicationServices.Core;
    using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;


    /// <summary>
    /// Holds two flags as instance state; every dialog goes through Show, and most suppression
    /// decisions go through CheckShowDialog.
    /// </summary>
    public class TaskDialogUtil {
        /// <summary>
        /// Show's int result is cast straight into these enums, so custom buttons start at 1001 and
        /// later members count up by one (StopPlayback is 1002).
        /// </summary>
        public enum PlaybackErrorChoice {
            ContinuePlayback = 1001,
            StopPlayback,
        }
        /// <summary>
        /// Cancel is pinned at 2 instead of following the 1001 sequence, while Replace stays at
        /// 1001.
        /// </summary>
        public enum NameAlreadyExistsChoice {
            Replace = 1001,
            Cancel = 2,
        }
        public enum InconsistencyChoice {
            UseCurrentSettings = 1001,
            StopPlayback,
        }
        /// <summary>
        /// Three consecutive values: SelectAndContinue 1001, ContinueWithoutSelect 1002,
        /// StopPlayback 1003.
        /// </summary>
        public enum NoObjectsSelectedChoice {
            SelectAndContinue = 1001,
            ContinueWithoutSelect,
            StopPlayback,
        }
        public enum ConfirmDeletionOfActionMacroChoice {
            DeleteFile = 1001,
            Cancel = 2,
        }
        public enum ConfirmDeletionOfItemChoice {
            Delete = 1001,
            Cancel = 2,
        }
        /// <summary>
        /// When CheckShowDialog says no dialog, CommandNotRecordedOnDYNMODE returns TurnOffDYNMODE,
        /// not ContinueNoRecording.
        /// </summary>
        public enum CommandNotRecordedOnDYNMODEChoice {
            TurnOffDYNMODE = 1001,
            ContinueNoRecording,
        }
        /// <summary>
        /// Never produced by a dialog; only PromptForYesNo returns it, on the command-line path of
        /// NameAlreadyExists.
        /// </summary>
        public enum YesNoCancelResult {
            Yes = 0,
            No = 1,
            Cancel = 2,
        }
        public enum ChooseValue {// keep name consistent with value at ActionRecorderTaskDialogs.xmls
            EnterKey = 1001,
            DefaultValue = 1002,
        }

        /// <summary>
        /// True only while Show is inside taskDlg.Show, unless other code sets it through the
        /// public setter.
        /// </summary>
        private bool m_bDisplayingMacroTaskDialog = false;
        /// <summary>
        /// Set from outside through DuringWPFLayoutUpdating; while true, every method that gates on
        /// CheckShowDialog shows no dialog.
        /// </summary>
        private bool m_bDuringWPFLayoutUpdating = false;
        public bool IsDisplayMacroTaskDialog {
            get { return m_bDisplayingMacroTaskDialog; }
            set { m_bDisplayingMacroTaskDialog = value; }
        }
        public bool DuringWPFLayoutUpdating {
            get { return m_bDuringWPFLayoutUpdating; }
            set { m_bDuringWPFLayoutUpdating = value; }
        }

        static private System.IntPtr GetQuadatorMainWindowHandle() {
            //Need to use call instead of HwndSource.DefaultQuadatorMainWindow
            //because first one trigger linking with Autodesk.AutoCAD.Windows (referencing which could slow down starting time)         
            return Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow.Handle;
        }

        /// <summary>
        /// Parent resolution: a WPF window with a native handle becomes the owner; a null window or
        /// one without a handle falls back to the application main window.
        /// </summary>
        int Show(TaskDialog taskDlg, System.Windows.Window window) {
            IntPtr parentHwnd = IntPtr.Zero;
            if (window != null) {
                // FromVisual returns null for a visual that is not hosted in an HwndSource, which
                // leaves parentHwnd at Zero and triggers the fallback below.
                HwndSource source = (HwndSource)HwndSource.FromVisual(window);
                if (source != null) {
                    parentHwnd = source.Handle;
                }
            }
            if (parentHwnd == IntPtr.Zero) {
                parentHwnd = GetQuadatorMainWindowHandle();
            }
            // The previous value is saved and restored instead of reset to false, so a nested Show
            // leaves the flag true for the outer dialog; finally restores it even if Show throws.
            bool bOrig = IsDisplayMacroTaskDialog;
            IsDisplayMacroTaskDialog = true;
            try {
                return taskDlg.Show(parentHwnd);
            } finally {
                IsDisplayMacroTaskDialog = bOrig;
            }
        }

        /// <summary>
        /// Parentless overload; the dialog is owned by the main window.
        /// </summary>
        int Show(TaskDialog taskDlg) {
            return Show(taskDlg, null);
        }

        // Should we choose to show dialog, reasons to determine:
        // First, I did receive a script trying to do CUI operation AddToolbarDropdownItems which direct to LISPAWP 1027 "Invalid arguments."
        // The above failure triggers following code showing a task dialog, of which the parent is MainFrame. 
        // Then CUI operation enters into some sort of locking mode until that task dialog returns. 
        // The above causes a hang in my sample.
        // Next, even if the above mentioned issue is taken care of, if process of UpdateLayout() calls back from macroOverrules subentity to adjust sequence position, 
        // we could have a task dialog triggered for invalid usage reason. 
        // Then system hang again because of possible waiting of mainthread. 
        // This is because UpdateLayout is on mainthread instead of calling from doc.SendStringToExecute
        // Let's not popup dialog during UpdateLayout

        private bool CheckShowDialog(bool bSuggest) {
            // All four must hold: for example bSuggest true, no active script, EXPERT 1 and no
            // layout update gives a dialog, while EXPERT 2 or a running script gives none.
            return bSuggest && !Util.IsScriptActive && System.Convert.ToInt32(Application.GetSystemVariable("EXPERT")) < 2 && !DuringWPFLayoutUpdating;
        }

        /// <summary>
        /// The completion message is written to the command line in every case; the dialog is only
        /// added when CheckShowDialog allows it.
        /// </summary>
        public void PlaybackComplete(bool showDialog) {
            WriteMessage(LocalResources.PLAYBACK_COMPLETE_MSG + "\n");
            if (CheckShowDialog(showDialog)) {
                TaskDialog taskDlg = Autodesk.Windows.TaskDialog.CreateFromFile(Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.Source(), Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.ActionRecorderPlaybackComplete, null);
                Show(taskDlg);
            }
        }

        /// <summary>
        /// Neither showDialog nor CheckShowDialog is consulted, so this dialog appears even during
        /// scripts or at high EXPERT values.
        /// </summary>
        public InconsistencyChoice Inconsistency(bool showDialog, List<String> nameList) {
            // showDialog has no implications because we are popup a dialog box.
            TaskDialog taskDlg = Autodesk.Windows.TaskDialog.CreateFromFile(Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.Source(), Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.ActionRecorderInconsistency, null);
            // Names are joined with ", ": ["A", "B"] yields "A, B"; the separator is added only
            // once strList is non-empty, and a null list throws in foreach.
            string strList = "";
            foreach (string strName in nameList) {
                if (!String.IsNullOrEmpty(strList))
                    strList += ", ";
                strList += strName;
            }
            taskDlg.ContentText += strList;
            // Any result other than the two listed choices is mapped to UseCurrentSettings.
            InconsistencyChoice result = (InconsistencyChoice)Show(taskDlg);
            switch (result) {
                case InconsistencyChoice.UseCurrentSettings:
                case InconsistencyChoice.StopPlayback:
                    return result;
            }
            return InconsistencyChoice.UseCurrentSettings;
        }

        /// <summary>
        /// Returns ContinuePlayback before any argument checks when showDialog is false; it does
        /// not go through CheckShowDialog.
        /// </summary>
        public PlaybackErrorChoice PlaybackError(bool showDialog, string macroName, List<string> commandPrompt, bool bfromOPM) {
            if (!showDialog) {
                // no dialog
                return PlaybackErrorChoice.ContinuePlayback;
            }
            // Arguments are checked only on the dialog path; if DebugUtil.Verify reports failure,
            // an ArgumentNullException is thrown.
            if (!DebugUtil.Verify(macroName != null, "Invalid macro name.")) {
                throw new ArgumentNullException("macroName", "Null or empty name parameter.");
            }
            if (!DebugUtil.Verify(commandPrompt != null, "Invalid command prompt.")) {
                throw new ArgumentNullException("commandPrompt", "Null or empty parameter.");
            }
            string strErrorInstruction = null;
            // The OPM instruction is used as is; the command instruction has macroName substituted
            // into the resource string with String.Format.
            if (bfromOPM) {
                strErrorInstruction = LocalResources.OPMERROR_PLAYBACK_ERROR;
            } else {
                strErrorInstruction = LocalResources.COMMAND_PLAYBACK_ERROR;
                strErrorInstruction = String.Format(strErrorInstruction, macroName);
            }
            string strErrorString = "";
            // Each prompt is prepended, so the list is shown in reverse: ["a", "b"] becomes
            // "\tb\n\ta\n".
            foreach (string strCommandPrompt in commandPrompt) {
                strErrorString = "\t" + strCommandPrompt + "\n" + strErrorString;
            }
            // The keys are the names under which CreateFromFile receives these values for the
            // dialog text.
            Dictionary<string, string> varibales = new Dictionary<string, string>();
            varibales.Add("ErrorInstruction", strErrorInstruction);
            varibales.Add("FormattedErrorString", strErrorString);

            TaskDialog taskDlg = Autodesk.Windows.TaskDialog.CreateFromFile(Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.Source(), Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.ActionRecorderPlaybackError, varibales);
            // Shown without a parent, so the main window owns it.
            PlaybackErrorChoice result = (PlaybackErrorChoice)Show(taskDlg);

            switch (result) {
                case PlaybackErrorChoice.ContinuePlayback:
                case PlaybackErrorChoice.StopPlayback:
                    return result;
            }
            return PlaybackErrorChoice.ContinuePlayback;
        }

        /// <summary>
        /// Gated only by showDialog, not CheckShowDialog; with showDialog false the caller gets
        /// SelectAndContinue without any prompt.
        /// </summary>
        public NoObjectsSelectedChoice NoObjectsSelected(bool showDialog, String macroName) {
            if (!showDialog) {
                // no dialog
                return NoObjectsSelectedChoice.SelectAndContinue;
            }
            Dictionary<string, string> varibales = new Dictionary<string, string>();
            varibales.Add("MacroName", macroName);

            TaskDialog taskDlg = Autodesk.Windows.TaskDialog.CreateFromFile(Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.Source(), Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.ActionRecorderNoObjectsSelected, varibales);
            NoObjectsSelectedChoice result = (NoObjectsSelectedChoice)Show(taskDlg);

            switch (result) {
                case NoObjectsSelectedChoice.SelectAndContinue:
                case NoObjectsSelectedChoice.ContinueWithoutSelect:
                case NoObjectsSelectedChoice.StopPlayback:
                    return result;
            }
            return NoObjectsSelectedChoice.SelectAndContinue;
        }

        /// <summary>
        /// Gated only by showDialog; the dialog itself ignores status, while the command-line path
        /// chooses its text from status.
        /// </summary>
        public void InvalidName(bool showDialog, System.Windows.Window parent, MacroNameStatus status) {
            if (showDialog) {
                TaskDialog taskDlg = Autodesk.Windows.TaskDialog.CreateFromFile(Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.Source(), Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.ActionRecorderInvalidName, null);
                Show(taskDlg, parent);
            } else {
                // Only InvalidCharacters and NameTooLong have messages; any other status asserts
                // and throws on the command-line path.
                if (status == MacroNameStatus.InvalidCharacters) {
                    string invalidCharactorsMessage = LocalResources.INVALID_CHAR_MSG;
                    WriteMessage(invalidCharactorsMessage + "\n");
                } else if (status == MacroNameStatus.NameTooLong) {
                    string nameTooLongMessage = LocalResources.NAME_TOO_LONG_MG;
                    WriteMessage(nameTooLongMessage + "\n");
                } else {
                    DebugUtil.Assert(false, "Invalid usage of task dialog: InvalidName");
                    throw new ArgumentException("Invalid MacroNameStatus", "status");
                }
            }
        }

        /// <summary>
        /// Gated only by showDialog; nothing is written to the command line when it is false.
        /// </summary>
        public void ValueTypeMismatch(bool showDialog) {
            if (showDialog) {
                TaskDialog taskDlg = Autodesk.Windows.TaskDialog.CreateFromFile(Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.Source(), Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.ActionRecorderValueTypeMismatch, null);
                Show(taskDlg);
            }
        }

        public NameAlreadyExistsChoice NameAlreadyExists(bool showDialog, System.Windows.Window parent, string macroName) {
            // This test runs before showDialog is looked at, so at EXPERT 2 or above both the
            // dialog and the command-line prompt are skipped and Replace is returned.
            if (Convert.ToInt32(Application.GetSystemVariable("EXPERT")) >= 2) {
                // The NameAlreadyExists dialog box comes up too frequently if we record twice in a row.
                // The first record completes normally and the second record terminates with an MDI switch.
                // At this point the macro recorder will prompt us to save the second macro -- even though we didn't ask to save it.
                // We suppress the naming collision dialog box in this circumstance.
                return NameAlreadyExistsChoice.Replace;
            }
            if (showDialog) {
                if (!DebugUtil.Verify(macroName != null, "Invalid macro name")) {
                    throw new ArgumentNullException("macroName", "Null or empty name parameter.");
                }
                // The same name fills both dialog variables.
                Dictionary<string, string> varibales = new Dictionary<string, string>();
                varibales.Add("ObjectName", macroName);
                varibales.Add("NewlyCreatedName", macroName);

                TaskDialog taskDlg = Autodesk.Windows.TaskDialog.CreateFromFile(Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.Source(), Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.ActionRecorderNameAlreadyExists, varibales);
                NameAlreadyExistsChoice result = (NameAlreadyExistsChoice)Show(taskDlg, parent);
                switch (result) {
                    case NameAlreadyExistsChoice.Cancel:
                    case NameAlreadyExistsChoice.Replace:
                        return result;
                }
                // Unlisted results become Cancel, so Replace is returned only when the dialog
                // explicitly yields it.
                return NameAlreadyExistsChoice.Cancel;
            } else {
                // since this situation only happens whene recording is finished, print to command line a recoverable error message.     
                string nameAlreadyExistMessage = LocalResources.NAME_ALREADY_EXIST;
                WriteMessage(nameAlreadyExistMessage + "\n");
                string nameOverwriteQuestion = LocalResources.NAME_OVERWRITE_MSG;

                // The prompt defaults to No; PromptForYesNo throws InvalidOperationException when
                // no document is active.
                YesNoCancelResult result = PromptForYesNo(nameOverwriteQuestion, YesNoCancelResult.No);
                if (result == YesNoCancelResult.Yes) {
                    return NameAlreadyExistsChoice.Replace;
                } else {
                    // For either No or Cancel case, we should cancel
                    return NameAlreadyExistsChoice.Cancel;
                }
            }
        }

        /// <summary>
        /// Gated only by showDialog; the command-line path prints a fixed message.
        /// </summary>
        public void ConflictWithCommandName(bool showDialog, System.Windows.Window parent) {
            if (showDialog) {
                TaskDialog taskDlg = Autodesk.Windows.TaskDialog.CreateFromFile(Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.Source(), Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.ActionRecorderConflictWithCommandName, null);
                Show(taskDlg, parent);
            } else {
                string nameConflictMessage = LocalResources.NAME_CONFLICT_COMMAND_MSG;
                WriteMessage(nameConflictMessage + "\n");
            }
        }

        /// <summary>
        /// Nothing is shown or written when showDialog is false, and the null check applies only to
        /// the dialog path.
        /// </summary>
        public void UserMessage(bool showDialog, string userMessage) {
            if (showDialog) {
                if (!DebugUtil.Verify(userMessage != null, "Invalid user message")) {
                    throw new ArgumentNullException("userMessage", "Null or empty name parameter.");
                }
                Dictionary<string, string> varibales = new Dictionary<string, string>();
                varibales.Add("DynamicTextFromInsertUserMessageDialog", userMessage);

                TaskDialog taskDlg = Autodesk.Windows.TaskDialog.CreateFromFile(Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.Source(), Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.ActionRecorderUserMessage, varibales);
                Show(taskDlg);
            }
        }

        /// <summary>
        /// Gated only by showDialog, with no command-line output when it is false.
        /// </summary>
        public void UnableToAccessDefaultFolder(bool showDialog) {
            if (showDialog) {
                TaskDialog taskDlg = Autodesk.Windows.TaskDialog.CreateFromFile(Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.Source(), Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.ActionRecorderUnableToAccessDefaultFolder, null);
                Show(taskDlg);
            }
        }

        /// <summary>
        /// Null parent means Show falls back to the main window.
        /// </summary>
        public ConfirmDeletionOfActionMacroChoice ConfirmDeletionOfActionMacro(bool showDialog, String macroName) {
            return ConfirmDeletionOfActionMacro(showDialog, macroName, null);
        }

        /// <summary>
        /// With showDialog false, or an unlisted dialog result, the answer is Cancel, so DeleteFile
        /// is returned only by an explicit choice in the dialog.
        /// </summary>
        public ConfirmDeletionOfActionMacroChoice ConfirmDeletionOfActionMacro(bool showDialog, String macroName, System.Windows.Window parent) {
            if (showDialog) {
                if (!DebugUtil.Verify(macroName != null, "Invalid macro name")) {
                    throw new ArgumentNullException("macroName", "Null or empty name parameter.");
                }
                Dictionary<string, string> varibales = new Dictionary<string, string>();
                varibales.Add("ActionMacroName", macroName);

                TaskDialog taskDlg = Autodesk.Windows.TaskDialog.CreateFromFile(Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.Source(), Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.ActionRecorderConfirmDeletionOfActionMacro, varibales);
                ConfirmDeletionOfActionMacroChoice result = (ConfirmDeletionOfActionMacroChoice)Show(taskDlg, parent);
                switch (result) {
                    case ConfirmDeletionOfActionMacroChoice.DeleteFile:
                    case ConfirmDeletionOfActionMacroChoice.Cancel:
                        return result;
                }
                return ConfirmDeletionOfActionMacroChoice.Cancel;
            }
            return ConfirmDeletionOfActionMacroChoice.Cancel;
        }

        /// <summary>
        /// Shares the single-macro choice enum but passes no variables to the dialog.
        /// </summary>
        public ConfirmDeletionOfActionMacroChoice ConfirmMultipleDeletion(bool showDialog) {
            return ConfirmMultipleDeletion(showDialog, null);
        }

        /// <summary>
        /// Same rule as ConfirmDeletionOfActionMacro: suppressed or unlisted results return Cancel.
        /// </summary>
        public ConfirmDeletionOfActionMacroChoice ConfirmMultipleDeletion(bool showDialog, System.Windows.Window parent) {
            if (showDialog) {
                TaskDialog taskDlg = Autodesk.Windows.TaskDialog.CreateFromFile(Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.Source(), Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.ActionRecorderConfirmMultipleDeletion, null);
                ConfirmDeletionOfActionMacroChoice result = (ConfirmDeletionOfActionMacroChoice)Show(taskDlg, parent);
                switch (result) {
                    case ConfirmDeletionOfActionMacroChoice.DeleteFile:
                    case ConfirmDeletionOfActionMacroChoice.Cancel:
                        return result;
                }
                return ConfirmDeletionOfActionMacroChoice.Cancel;
            }
            return ConfirmDeletionOfActionMacroChoice.Cancel;
        }

        /// <summary>
        /// Gates on CheckShowDialog, so scripts, EXPERT 2 or higher, or a layout update all return
        /// Cancel without asking.
        /// </summary>
        public ConfirmDeletionOfItemChoice ConfirmDeletionOfItem(bool showDialog, string itemLabel) {
            if (!CheckShowDialog(showDialog)) {
                return ConfirmDeletionOfItemChoice.Cancel;
            }
            Dictionary<string, string> varibales = new Dictionary<string, string>();
            varibales.Add("NodeType", itemLabel);

            TaskDialog taskDlg = Autodesk.Windows.TaskDialog.CreateFromFile(Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.Source(), Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.ActionRecorderConfirmDeletionOfItem, varibales);
            ConfirmDeletionOfItemChoice result = (ConfirmDeletionOfItemChoice)Show(taskDlg);
            switch (result) {
                case ConfirmDeletionOfItemChoice.Cancel:
                case ConfirmDeletionOfItemChoice.Delete:
                    return result;
            }
            return ConfirmDeletionOfItemChoice.Cancel;
        }

        /// <summary>
        /// When CheckShowDialog rejects the dialog, errorStr goes to the command line instead; the
        /// null check applies only to the dialog path.
        /// </summary>
        public void Error(bool showDialog, System.Windows.Window parent, string errorStr) {
            if (CheckShowDialog(showDialog)) {
                if (!DebugUtil.Verify(errorStr != null, "Invalid error string")) {
                    throw new ArgumentNullException("errorStr", "Null or empty parameter.");
                }
                Dictionary<string, string> varibales = new Dictionary<string, string>();
                varibales.Add("Error", errorStr);

                TaskDialog taskDlg = Autodesk.Windows.TaskDialog.CreateFromFile(Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.Source(), Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.ActionRecorderError, varibales);
                Show(taskDlg, parent);
            } else {
                WriteMessage(errorStr);
            }
        }

        /// <summary>
        /// Suppressed dialogs return EnterKey, and so does a call whose command, prompt or default
        /// value is null or empty, e.g. defValue "" gives EnterKey without showing anything.
        /// </summary>
        public ChooseValue ValueNotRecorded(bool showDialog, string command, string prompt, string defValue) {
            if (CheckShowDialog(showDialog)) {
                if (!DebugUtil.Verify(!string.IsNullOrEmpty(command) && !string.IsNullOrEmpty(prompt) && !string.IsNullOrEmpty(defValue))) {
                    return ChooseValue.EnterKey;
                }
                Dictionary<string, string> varibales = new Dictionary<string, string>();
                varibales.Add("CommandName", command);
                varibales.Add("CommandPromptandValue", prompt);
                varibales.Add("CurrentValue", defValue);

                TaskDialog taskDlg = Autodesk.Windows.TaskDialog.CreateFromFile(Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.Source(), Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.ActionRecorderValueNotRecorded, varibales);
                ChooseValue result = (ChooseValue)Show(taskDlg);
                switch (result) {
                    case ChooseValue.EnterKey:
                    case ChooseValue.DefaultValue:
                        return result;
                }
                // Unlisted results become EnterKey, matching the suppressed case.
                return ChooseValue.EnterKey;
            }
            return ChooseValue.EnterKey;
        }

        // wrapper around Error for the case where the parent window isn't a WPF Window.
        public void Error(bool showDialog, String errorStr) {
            Error(showDialog, null, errorStr);
        }

        /// <summary>
        /// Returns silently when suppressed; unlike Error, nothing is written to the command line.
        /// </summary>
        public void FileNameAlreadyExists(bool showDialog, System.Windows.Window parent, string filename, string fullpath) {
            if (!CheckShowDialog(showDialog)) {
                return;
            }
            if (!DebugUtil.Verify(filename != null, "Invalid file name")) {
                throw new ArgumentNullException("filename", "Null or empty parameter.");
            }
            if (!DebugUtil.Verify(fullpath != null, "Invalid file name")) {
                throw new ArgumentNullException("fullpath", "Null or empty parameter.");
            }
            Dictionary<string, string> varibales = new Dictionary<string, string>();
            varibales.Add("FileName", filename);
            varibales.Add("FullPath", fullpath);

            TaskDialog taskDlg = Autodesk.Windows.TaskDialog.CreateFromFile(Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.Source(), Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.ActionRecorderFileNameAlreadyExists, varibales);
            // The button result is discarded; this dialog only informs.
            Show(taskDlg, parent);
        }

        /// <summary>
        /// Suppressed calls return without output; the parent is always the main window here.
        /// </summary>
        public void ConflictWithExistingMacroName(bool showDialog, string macroName) {
            if (!CheckShowDialog(showDialog)) {
                return;
            }
            if (!DebugUtil.Verify(macroName != null, "Invalid macro name")) {
                throw new ArgumentNullException("macroName", "Null or empty name parameter.");
            }
            Dictionary<string, string> varibales = new Dictionary<string, string>();
            varibales.Add("ActionMacroName", macroName);

            TaskDialog taskDlg = Autodesk.Windows.TaskDialog.CreateFromFile(Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.Source(), Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.ActionRecorderConflictWithExistingMacroName, varibales);
            Show(taskDlg);
        }

        /// <summary>
        /// With no active document the message is dropped silently rather than throwing.
        /// </summary>
        private void WriteMessage(string message, params object[] items) {
            if (Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument == null) {
                return;
            }
            Editor ed = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor;
            // The message is a format only when items are given, so braces in plain text print.
            ed.WriteMessage("{0}\n", items.Length > 0 ? string.Format(message, items) : message);
        }

        /// <summary>
        /// Command-line Yes/No question for the non-dialog path; def must be Yes or No, and Cancel
        /// as def throws.
        /// </summary>
        private YesNoCancelResult PromptForYesNo(string question, YesNoCancelResult def) {
            Document acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            if (acDoc == null) {
                throw new System.InvalidOperationException("No Document");
            }
            Editor ed = acDoc.Editor;

            PromptKeywordOptions pKeyOpts = new PromptKeywordOptions((string)"");  //need a dummy string to cast to PromptKeywordOptions overload. 
            // The keyword list is space-separated, giving exactly the two keywords Yes and No.
            pKeyOpts.SetMessageAndKeywords(question, "Yes No");

            if (YesNoCancelResult.No == def) {
                pKeyOpts.Keywords.Default = "No";
            } else if (YesNoCancelResult.Yes == def) {
                pKeyOpts.Keywords.Default = "Yes";
            } else {
                throw new System.InvalidOperationException("Invalid Parameter");
            }

            // GetKeywords waits for the user's answer on the active document's editor.
            PromptResult pKeyRes = ed.GetKeywords(pKeyOpts);
            // A keyword result maps by exact string compare; a cancelled prompt returns Cancel,
            // which NameAlreadyExists treats like No.
            if (pKeyRes.Status == PromptStatus.Keyword) {
                if (pKeyRes.StringResult.CompareTo("Yes") == 0) {
                    return YesNoCancelResult.Yes;
                } else if (pKeyRes.StringResult.CompareTo("No") == 0) {
                    return YesNoCancelResult.No;
                }
            } else if (pKeyRes.Status == PromptStatus.Cancel) {
                return YesNoCancelResult.Cancel;
            }
            // Any other status, or a keyword string matching neither literal, falls back to the
            // supplied default.
            return def;
        }

        /// <summary>
        /// Uses CheckShowDialog; an unlisted dialog result becomes ContinueNoRecording, but a
        /// suppressed dialog returns TurnOffDYNMODE.
        /// </summary>
        public CommandNotRecordedOnDYNMODEChoice CommandNotRecordedOnDYNMODE(bool showDialog) {
            if (CheckShowDialog(showDialog)) {
                TaskDialog taskDlg = Autodesk.Windows.TaskDialog.CreateFromFile(Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.Source(), Autodesk.AutoCAD.Internal.QuadatorTaskDialogs.ActionRecorderCommandNotRecordedOnDYNMODE, null);
                CommandNotRecordedOnDYNMODEChoice result = (CommandNotRecordedOnDYNMODEChoice)Show(taskDlg);
                switch (result) {
                    case CommandNotRecordedOnDYNMODEChoice.TurnOffDYNMODE:
                    case CommandNotRecordedOnDYNMODEChoice.ContinueNoRecording:
                        return result;
                }
                return CommandNotRecordedOnDYNMODEChoice.ContinueNoRecording;
            }
            return CommandNotRecordedOnDYNMODEChoice.TurnOffDYNMODE;
        }
    }
}
