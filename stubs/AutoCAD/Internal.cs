// Stand-in for AutoCAD (the host program): Autodesk.AutoCAD.Internal, the host's helpers the macro
// recorder calls: checks that do not stop the program, the command table and stack (over the
// host's command line), the drawing's entities in order, the pickfirst state, property setting
// through the property palette, and the names of the recorder's task dialogs.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Reflection;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Host;
using Autodesk.AutoCAD.Runtime;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace Autodesk.AutoCAD.Internal
{
    /// <summary>Checks that only report (to the debug trace) and never stop the program.</summary>
    public static class DebugUtil
    {
        public static void Assert(bool condition)
        {
            Assert(condition, null);
        }

        public static void Assert(bool condition, string message)
        {
            if (!condition)
                Debug.WriteLine("Assertion failed" + (message == null ? "" : ": " + message));
        }

        /// <summary>Reports a false condition and returns the condition.</summary>
        public static bool Verify(bool condition)
        {
            return Verify(condition, null);
        }

        public static bool Verify(bool condition, string message)
        {
            Assert(condition, message);
            return condition;
        }
    }

    /// <summary>A command added by code: what it runs.</summary>
    public delegate void CommandCallback();

    /// <summary>What a name is at the command line.</summary>
    [Flags]
    public enum CommandTypeFlags
    {
        None = 0,
        /// <summary>A command added by Utils.AddCommand.</summary>
        BuiltIn = 1,
        /// <summary>A command of the host or of a plug-in.</summary>
        Command = 2,
        /// <summary>A LISP function run as a command.</summary>
        AutoLISP = 4,
    }

    /// <summary>How the property palette applies a value: to the selection, or with none.</summary>
    [Flags]
    public enum OPMModeFlags
    {
        OPM_MODE_SELECTION = 0,
        OPM_MODE_NO_SELECTION = 1,
        OPM_MODE_ZERO_SELECTION = 2,
    }

    /// <summary>How setting a property through the property palette ended.</summary>
    public enum OPMStatus
    {
        OPM_OK = 0,
        OPM_FAILED,
        OPM_INVALID_OBJECT,
        OPM_INVALID_VALUE,
        OPM_INVALID_PROPERTY_TO_SET,
        OPM_INVALID_PROPERTY_NAME,
    }

    public enum ReservedStringEnumType
    {
        ByLayer = 0,
        ByBlock = 1,
    }

    public static class Utilities
    {
        /// <summary>"ByLayer" or "ByBlock" (upper case when not for display).</summary>
        public static string GetReservedString(ReservedStringEnumType type, bool displayString)
        {
            string text = type == ReservedStringEnumType.ByLayer ? "ByLayer" : "ByBlock";
            return displayString ? text : text.ToUpperInvariant();
        }
    }

    public static class Utils
    {
        /// <summary>The global names of the commands added by AddCommand.</summary>
        static readonly HashSet<string> addedCommands = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        static Database CurrentDatabase
        {
            get { return Application.DocumentManager.MdiActiveDocument.Database; }
        }

        // ----- the drawing's entities, oldest first -----

        /// <summary>The oldest entity of the drawing that is not erased, or ObjectId.Null.</summary>
        public static ObjectId EntFirst()
        {
            foreach (Entity entity in CurrentDatabase.Entities)
                if (!entity.IsErased)
                    return entity.ObjectId;
            return ObjectId.Null;
        }

        /// <summary>The newest entity of the drawing that is not erased, or ObjectId.Null.</summary>
        public static ObjectId EntLast()
        {
            ObjectId last = ObjectId.Null;
            foreach (Entity entity in CurrentDatabase.Entities)
                if (!entity.IsErased)
                    last = entity.ObjectId;
            return last;
        }

        /// <summary>The entity after the given one (the first for ObjectId.Null), or ObjectId.Null.</summary>
        public static ObjectId EntNext(ObjectId entity, bool skipSubEntities)
        {
            long after = entity.Handle.Value;
            foreach (Entity e in CurrentDatabase.Entities)
                if (!e.IsErased && e.Handle.Value > after)
                    return e.ObjectId;
            return ObjectId.Null;
        }

        // ----- commands -----

        static string Bare(string name)
        {
            return (name ?? "").TrimStart('_', '.', '\'');
        }

        /// <summary>True while the named command is on the command stack.</summary>
        public static bool IsCommandActive(string name)
        {
            name = Bare(name);
            foreach (HostCommand command in CommandLine.ActiveCommands)
                if (string.Compare(command.GlobalName, name, StringComparison.OrdinalIgnoreCase) == 0)
                    return true;
            return false;
        }

        /// <summary>True when the named command is on the command stack more than once.</summary>
        public static bool IsCommandReEntered(string name)
        {
            name = Bare(name);
            int count = 0;
            foreach (HostCommand command in CommandLine.ActiveCommands)
                if (string.Compare(command.GlobalName, name, StringComparison.OrdinalIgnoreCase) == 0)
                    count++;
            return count > 1;
        }

        /// <summary>True when a command on the stack has one of the flags.</summary>
        public static bool IsInCommandStack(CommandFlags flags)
        {
            foreach (HostCommand command in CommandLine.ActiveCommands)
                if ((command.Flags & flags) != 0)
                    return true;
            return false;
        }

        /// <summary>True for a command of the host itself (not of a plug-in or added by code).</summary>
        public static bool IsCoreCommand(string name)
        {
            HostCommand command = CommandLine.FindCommand(Bare(name));
            return command != null && command.GroupName == "ACAD_MAIN";
        }

        /// <summary>A LISP expression is never being run for a menu macro here.</summary>
        public static bool IsOverrideActive()
        {
            return false;
        }

        public static CommandTypeFlags IsCommandNameInUse(string name)
        {
            HostCommand command = CommandLine.FindCommand(Bare(name));
            if (command == null)
                return CommandTypeFlags.None;
            if (command.GlobalName.StartsWith("C:", StringComparison.OrdinalIgnoreCase))
                return CommandTypeFlags.AutoLISP;
            return addedCommands.Contains(command.GlobalName) ? CommandTypeFlags.BuiltIn : CommandTypeFlags.Command;
        }

        /// <summary>Adds a command to the host's table; it runs the callback.</summary>
        public static void AddCommand(string groupName, string globalName, string localName, CommandFlags flags, CommandCallback callback)
        {
            CommandLine.AddCommand(groupName, globalName, localName, flags, () => callback());
            addedCommands.Add(globalName);
        }

        public static void RemoveCommand(string groupName, string globalName)
        {
            CommandLine.RemoveCommand(groupName, globalName);
            addedCommands.Remove(globalName);
        }

        /// <summary>
        /// Makes the command name run the LISP function, as "(C:NAME)" typed at the command line;
        /// a null function removes the command. A function the host does not know (DEFUN keeps
        /// C:NAME as a command) throws.
        /// </summary>
        public static void RegisterLispCommand(string globalName, string lispFunction)
        {
            if (lispFunction == null)
            {
                CommandLine.RemoveCommand(null, globalName);
                return;
            }
            if (CommandLine.FindCommand(lispFunction) == null)
                throw new Runtime.Exception(Runtime.ErrorStatus.InvalidInput);
            string expression = "(" + lispFunction + ")";
            CommandLine.AddCommand(null, globalName, globalName, CommandFlags.Modal, () => CommandLine.Execute(expression));
        }

        /// <summary>The command line's last lines: the host keeps no history, so there are none.</summary>
        public static List<string> GetLastCommandLines(int lineCount, bool ignoreNull)
        {
            return new List<string>();
        }

        /// <summary>Starts (true) or ends (false) an undo group; true when one was started.</summary>
        public static bool SetUndoMark(bool on)
        {
            return on;
        }

        // ----- selection, palettes, views -----

        /// <summary>True while the pickfirst set holds objects.</summary>
        public static bool ImpliedSelectionIsActive
        {
            get
            {
                var document = Application.DocumentManager.MdiActiveDocument;
                return document != null && document.Editor.SelectImplied().Status == EditorInput.PromptStatus.OK;
            }
        }

        /// <summary>The property palette's window: a handle of the stand-in's own (the host shows no windows).</summary>
        public static IntPtr GetOpmWindow()
        {
            return ViewCommands.OpmWindow;
        }

        /// <summary>The quick-properties window: none (zero).</summary>
        public static IntPtr GetQpWindow()
        {
            return IntPtr.Zero;
        }

        /// <summary>
        /// Sets a property, as the property palette does, on each object (of the filter's class,
        /// when one is given): the property of the entity class named as the identifier's Name,
        /// set to the value converted to the property's type.
        /// </summary>
        public static OPMStatus InvokeOpmSetPropertyValue(object propertyIdentifier, object value, ObjectIdCollection objectIds, Guid filterClassId, OPMModeFlags mode)
        {
            PropertyInfo nameProperty = propertyIdentifier == null ? null : propertyIdentifier.GetType().GetProperty("Name");
            string name = nameProperty == null ? null : nameProperty.GetValue(propertyIdentifier, null) as string;
            if (string.IsNullOrEmpty(name))
                return OPMStatus.OPM_INVALID_PROPERTY_NAME;
            if (objectIds == null || objectIds.Count == 0)
                return OPMStatus.OPM_INVALID_OBJECT;
            OPMStatus status = OPMStatus.OPM_INVALID_OBJECT;
            using (Transaction transaction = CurrentDatabase.TransactionManager.StartTransaction())
            {
                foreach (ObjectId id in objectIds)
                {
                    var entity = transaction.GetObject(id, OpenMode.ForWrite) as Entity;
                    if (entity == null || (filterClassId != Guid.Empty && entity.ClassID != filterClassId))
                        continue;
                    PropertyInfo property = entity.GetType().GetProperty(name);
                    if (property == null)
                        return OPMStatus.OPM_INVALID_PROPERTY_NAME;
                    if (!property.CanWrite)
                        return OPMStatus.OPM_INVALID_PROPERTY_TO_SET;
                    try
                    {
                        property.SetValue(entity, Convert.ChangeType(value, property.PropertyType, CultureInfo.InvariantCulture), null);
                    }
                    catch (System.Exception)
                    {
                        return OPMStatus.OPM_INVALID_VALUE;
                    }
                    status = OPMStatus.OPM_OK;
                }
                transaction.Commit();
            }
            return status;
        }

        /// <summary>Nothing is drawn, so there is nothing to flush.</summary>
        public static void FlushGraphics()
        {
        }

        /// <summary>Starts following view changes from the current view; nothing is kept here.</summary>
        public static void ViewHasChanged()
        {
        }

        /// <summary>Makes the next viewport current (Ctrl+R; see VPORTS).</summary>
        public static void ViewportCycle()
        {
            ViewCommands.CycleViewport();
        }

        /// <summary>Makes the viewport at the screen point current (see VPORTS).</summary>
        public static void ViewportChange(int x, int y)
        {
            ViewCommands.ViewportAt(x, y);
        }
    }

    /// <summary>Previews of a command's result while its options are chosen: the host shows none.</summary>
    public static class LivePreview
    {
        public static bool IsPreviewRecording(ApplicationServices.Document document)
        {
            return false;
        }
    }

    /// <summary>The recorder's task dialogs: the file that would define them, and their names.</summary>
    public static class QuadatorTaskDialogs
    {
        public const string ActionRecorderCommandNotRecordedOnDYNMODE = "ActionRecorderCommandNotRecordedOnDYNMODE";
        public const string ActionRecorderConfirmDeletionOfActionMacro = "ActionRecorderConfirmDeletionOfActionMacro";
        public const string ActionRecorderConfirmDeletionOfItem = "ActionRecorderConfirmDeletionOfItem";
        public const string ActionRecorderConfirmMultipleDeletion = "ActionRecorderConfirmMultipleDeletion";
        public const string ActionRecorderConflictWithCommandName = "ActionRecorderConflictWithCommandName";
        public const string ActionRecorderConflictWithExistingMacroName = "ActionRecorderConflictWithExistingMacroName";
        public const string ActionRecorderError = "ActionRecorderError";
        public const string ActionRecorderFileNameAlreadyExists = "ActionRecorderFileNameAlreadyExists";
        public const string ActionRecorderInconsistency = "ActionRecorderInconsistency";
        public const string ActionRecorderInvalidName = "ActionRecorderInvalidName";
        public const string ActionRecorderNameAlreadyExists = "ActionRecorderNameAlreadyExists";
        public const string ActionRecorderNoObjectsSelected = "ActionRecorderNoObjectsSelected";
        public const string ActionRecorderPlaybackComplete = "ActionRecorderPlaybackComplete";
        public const string ActionRecorderPlaybackError = "ActionRecorderPlaybackError";
        public const string ActionRecorderUnableToAccessDefaultFolder = "ActionRecorderUnableToAccessDefaultFolder";
        public const string ActionRecorderUserMessage = "ActionRecorderUserMessage";
        public const string ActionRecorderValueNotRecorded = "ActionRecorderValueNotRecorded";
        public const string ActionRecorderValueTypeMismatch = "ActionRecorderValueTypeMismatch";

        /// <summary>The dialogs' definition file, in the host's folder (it does not exist here).</summary>
        public static string Source()
        {
            return Path.Combine(Path.GetDirectoryName(typeof(QuadatorTaskDialogs).Assembly.Location), "ActionRecorderTaskDialogs.xml");
        }
    }
}
