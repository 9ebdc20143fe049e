// Stand-in for AutoCAD (the host program): Autodesk.AutoCAD.ApplicationServices, the application
// (system variables, alert box, drawings), its one open drawing and the drawing's command queue.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Host;

namespace Autodesk.AutoCAD.ApplicationServices.Core
{
    /// <summary>The application: its drawings and its table of system variables.</summary>
    public static partial class Application
    {
        static readonly DocumentCollection documentManager = new DocumentCollection();

        /// <summary>System variables by name (any case), each holding a value of its own type.</summary>
        static readonly Dictionary<string, object> systemVariables = NewSystemVariables();

        static Dictionary<string, object> NewSystemVariables()
        {
            var table = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase)
            {
                { "FILEDIA", (short)1 },
                { "EXPERT", (short)0 },
                { "CMDECHO", (short)1 },
            };
            AddSystemVariables(table);
            return table;
        }

        /// <summary>More variables (of other types, e.g. points) from another part of the host.</summary>
        static partial void AddSystemVariables(Dictionary<string, object> table);

        public static DocumentCollection DocumentManager { get { return documentManager; } }

        /// <summary>The host has no window: the alert's text goes to the console.</summary>
        public static void ShowAlertDialog(string message)
        {
            CommandLine.WriteLine(message);
        }

        /// <summary>The variable's value, or null for a name the table does not hold.</summary>
        public static object GetSystemVariable(string name)
        {
            object value;
            if (!systemVariables.TryGetValue(name, out value))
                return null;
            ReadSystemVariable(name, ref value);
            return value;
        }

        /// <summary>A variable whose value another part of the host computes when it is read (CMDACTIVE).</summary>
        static partial void ReadSystemVariable(string name, ref object value);

        /// <summary>A value another part of the host accepts only when it names something (CTAB, CVPORT): else InvalidInput.</summary>
        static partial void CheckSystemVariable(string name, ref object value);

        /// <summary>
        /// Stores the value converted to the variable's type, then raises SystemVariableChanged.
        /// An unknown name or a value that does not convert throws ErrorStatus.InvalidInput.
        /// </summary>
        public static void SetSystemVariable(string name, object value)
        {
            object old;
            if (!systemVariables.TryGetValue(name, out old))
                throw new Runtime.Exception(Runtime.ErrorStatus.InvalidInput);
            try
            {
                if (old != null && value != null && value.GetType() != old.GetType())
                    value = Convert.ChangeType(value, old.GetType(), CultureInfo.InvariantCulture);
            }
            catch (System.Exception)
            {
                throw new Runtime.Exception(Runtime.ErrorStatus.InvalidInput);
            }
            CheckSystemVariable(name, ref value);
            systemVariables[name] = value;
            var handler = SystemVariableChanged;
            if (handler != null)
                handler(null, new SystemVariableChangedEventArgs(name.ToUpperInvariant(), !Equals(old, value)));
        }

        /// <summary>True when the table holds the name (the command line takes it as a command).</summary>
        internal static bool IsSystemVariable(string name)
        {
            return systemVariables.ContainsKey(name);
        }

        public static event SystemVariableChangedEventHandler SystemVariableChanged;
    }
}

namespace Autodesk.AutoCAD.ApplicationServices
{
    /// <summary>The same application, as the older namespace names it.</summary>
    public static partial class Application
    {
        public static DocumentCollection DocumentManager { get { return Core.Application.DocumentManager; } }

        public static void ShowAlertDialog(string message)
        {
            Core.Application.ShowAlertDialog(message);
        }

        public static object GetSystemVariable(string name)
        {
            return Core.Application.GetSystemVariable(name);
        }

        public static void SetSystemVariable(string name, object value)
        {
            Core.Application.SetSystemVariable(name, value);
        }

        public static event SystemVariableChangedEventHandler SystemVariableChanged
        {
            add { Core.Application.SystemVariableChanged += value; }
            remove { Core.Application.SystemVariableChanged -= value; }
        }
    }

    public delegate void SystemVariableChangedEventHandler(object sender, SystemVariableChangedEventArgs e);

    /// <summary>Which variable was set, and whether its value differs from the old one.</summary>
    public partial class SystemVariableChangedEventArgs : EventArgs
    {
        public SystemVariableChangedEventArgs(string name, bool changed)
        {
            Name = name;
            Changed = changed;
        }

        public string Name { get; private set; }
        public bool Changed { get; private set; }
    }

    public delegate void DocumentCollectionEventHandler(object sender, DocumentCollectionEventArgs e);

    public partial class DocumentCollectionEventArgs : EventArgs
    {
        public DocumentCollectionEventArgs(Document document)
        {
            Document = document;
        }

        public Document Document { get; private set; }
    }

    /// <summary>The open drawings: one, made when the host starts and the active one throughout.</summary>
    public partial class DocumentCollection : IEnumerable
    {
        readonly List<Document> documents = new List<Document>();

        internal DocumentCollection()
        {
        }

        public Document MdiActiveDocument { get; private set; }

        public int Count { get { return documents.Count; } }

        public IEnumerator GetEnumerator()
        {
            return documents.GetEnumerator();
        }

        /// <summary>Opens a drawing and makes it the active one.</summary>
        internal Document Add(string name)
        {
            var document = new Document(name);
            documents.Add(document);
            Raise(DocumentCreated, document);
            MdiActiveDocument = document;
            Raise(DocumentBecameCurrent, document);
            return document;
        }

        /// <summary>Closes every drawing (when the host quits).</summary>
        internal void CloseAll()
        {
            foreach (Document document in documents.ToArray())
            {
                Raise(DocumentToBeDestroyed, document);
                documents.Remove(document);
            }
            MdiActiveDocument = null;
        }

        void Raise(DocumentCollectionEventHandler handler, Document document)
        {
            if (handler != null)
                handler(this, new DocumentCollectionEventArgs(document));
        }

        public event DocumentCollectionEventHandler DocumentCreated;
        public event DocumentCollectionEventHandler DocumentBecameCurrent;
        public event DocumentCollectionEventHandler DocumentToBeDestroyed;
    }

    /// <summary>An open drawing: its name, its database, its editor (command line) and the raster image attached to it.</summary>
    public partial class Document
    {
        internal Document(string name)
        {
            Name = name;
            Database = new Database();
            Editor = new Editor(this);
        }

        public string Name { get; private set; }

        public Database Database { get; private set; }

        public Editor Editor { get; private set; }

        /// <summary>The global name of the command running (the innermost one), "" when none.</summary>
        public string CommandInProgress { get { return CommandLine.CurrentCommand ?? ""; } }

        /// <summary>Full path of the raster image GATTACH attached last, null when none.</summary>
        public string AttachedImage { get; internal set; }

        /// <summary>
        /// Queues text on the command line as if typed: it runs after the command in progress
        /// ends, and a space or newline ends each command name or answer. The flags (activate the
        /// drawing, finish an inactive one, echo) change nothing with one drawing that always echoes.
        /// </summary>
        public void SendStringToExecute(string command, bool activate, bool wrapUpInactiveDoc, bool echoCommand)
        {
            CommandLine.Post(command);
        }
    }
}
