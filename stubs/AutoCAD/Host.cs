// Stand-in for AutoCAD (the host program): acad.exe. It opens one drawing, loads the plug-in
// assemblies named on its command line (as NETLOAD does), starts their IExtensionApplication and
// registers their [CommandMethod] commands, then reads commands and prompt answers at `Command: `.
//
// The command line (class CommandLine) for the other parts of the host:
// - ReadInput(prompt, allowSpaces) gives the next answer: an item fed by RunItems, else text
//   queued by SendStringToExecute, else standard input; null is a cancel (^C, end of input).
// - AddCommand / RemoveCommand keep the command table; ActiveCommands is the command stack.
// - RunItems(items) feeds commands and answers from code (Editor.RunCommand): a command it
//   starts runs on its own thread and, when the items run out, waits for the next call.
// - CommandWillStart / CommandEnded / CommandCancelled / CommandFailed / UnknownCommand events.
// - Hooks for other files: AddCommands() (more built-in commands), FormatItem (how a fed item
//   reads on the command line), and Application.AddSystemVariables.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.ExceptionServices;
using System.Text;
using System.Threading;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace Autodesk.AutoCAD.Host
{
    /// <summary>acad.exe: the drawing, the plug-ins, the command line, and the end.</summary>
    public static partial class Program
    {
        static readonly List<IExtensionApplication> applications = new List<IExtensionApplication>();

        /// <summary>The object of each class whose instance methods are commands (one drawing: one each).</summary>
        static readonly Dictionary<Type, object> commandObjects = new Dictionary<Type, object>();

        [STAThread]
        public static void Main(string[] args)
        {
            Application.DocumentManager.Add("Drawing1.dwg");
            CommandLine.AddBuiltInCommands();
            foreach (string file in args)
                Load(file);
            CommandLine.Run();
            Quit();
        }

        /// <summary>NETLOAD: starts the assembly's extension applications, then registers its commands.</summary>
        public static void Load(string file)
        {
            Type[] types;
            try
            {
                Assembly assembly = Assembly.LoadFrom(Path.GetFullPath(file));
                try
                {
                    types = assembly.GetTypes();
                }
                catch (ReflectionTypeLoadException e)
                {
                    types = e.Types.Where(t => t != null).ToArray();
                }
                foreach (Type type in types)
                    if (Try(() => type.IsClass && !type.IsAbstract && typeof(IExtensionApplication).IsAssignableFrom(type)))
                    {
                        var application = (IExtensionApplication)Activator.CreateInstance(type, true);
                        applications.Add(application);
                        application.Initialize();
                    }
            }
            catch (System.Exception e)
            {
                CommandLine.WriteLine("Cannot load assembly \"" + file + "\": " + e);
                return;
            }
            foreach (Type type in types)
                foreach (MethodInfo method in Try(() => type.GetMethods(BindingFlags.Public | BindingFlags.Static | BindingFlags.Instance)) ?? new MethodInfo[0])
                    foreach (CommandMethodAttribute attribute in Try(() => method.GetCustomAttributes(typeof(CommandMethodAttribute), false)) ?? new object[0])
                    {
                        MethodInfo m = method;
                        CommandLine.AddCommand(attribute.GroupName, attribute.GlobalName, attribute.GlobalName, attribute.Flags, () => Invoke(m));
                    }
        }

        /// <summary>
        /// A type or method whose signature needs an assembly this machine lacks (WPF under Mono)
        /// cannot be looked at: it is passed over, as it could not be called either.
        /// </summary>
        static T Try<T>(Func<T> look)
        {
            try
            {
                return look();
            }
            catch (System.Exception)
            {
                return default(T);
            }
        }

        static void Invoke(MethodInfo method)
        {
            object target = null;
            if (!method.IsStatic && !commandObjects.TryGetValue(method.DeclaringType, out target))
            {
                target = Activator.CreateInstance(method.DeclaringType, true);
                commandObjects.Add(method.DeclaringType, target);
            }
            try
            {
                method.Invoke(target, null);
            }
            catch (TargetInvocationException e)
            {
                ExceptionDispatchInfo.Capture(e.InnerException).Throw();
            }
        }

        /// <summary>QUIT or the end of the input: the drawing closes, then each plug-in's Terminate runs.</summary>
        static void Quit()
        {
            Application.DocumentManager.CloseAll();
            foreach (IExtensionApplication application in applications)
                application.Terminate();
        }
    }

    /// <summary>A command of the table: its names, its flags and what it runs.</summary>
    public partial class HostCommand
    {
        public string GroupName { get; set; }
        public string GlobalName { get; set; }
        public string LocalName { get; set; }
        public CommandFlags Flags { get; set; }
        public Action Action { get; set; }
    }

    /// <summary>The command line: the input, the command table and the command stack.</summary>
    public static partial class CommandLine
    {
        /// <summary>Text sent by SendStringToExecute, read before standard input.</summary>
        static readonly StringBuilder queued = new StringBuilder();
        /// <summary>Text sent while a command runs: it is queued when that command ends.</summary>
        static readonly StringBuilder posted = new StringBuilder();
        /// <summary>The rest of the last line read from standard input.</summary>
        static readonly StringBuilder typed = new StringBuilder();

        static readonly Dictionary<string, HostCommand> commands = new Dictionary<string, HostCommand>(StringComparer.OrdinalIgnoreCase);
        static readonly List<HostCommand> active = new List<HostCommand>();
        static bool atLineStart = true;
        static bool quit;

        /// <summary>Set when standard input has ended: the host quits after the command running.</summary>
        public static bool EndOfInput { get; private set; }

        /// <summary>The commands running, outermost first.</summary>
        public static IList<HostCommand> ActiveCommands { get { return active.AsReadOnly(); } }

        /// <summary>The global name of the innermost command running, null when none.</summary>
        public static string CurrentCommand { get { return active.Count == 0 ? null : active[active.Count - 1].GlobalName; } }

        public static event Action<string> CommandWillStart;
        public static event Action<string> CommandEnded;
        public static event Action<string> CommandCancelled;
        public static event Action<string> CommandFailed;
        public static event Action<string> UnknownCommand;

        public static void Write(string text)
        {
            if (text.Length == 0)
                return;
            Console.Write(text);
            atLineStart = text.EndsWith("\n");
        }

        public static void WriteLine(string text)
        {
            Write(text + "\n");
        }

        // ----- the command table -----

        public static void AddCommand(string groupName, string globalName, string localName, CommandFlags flags, Action action)
        {
            var command = new HostCommand { GroupName = groupName, GlobalName = globalName.ToUpperInvariant(), LocalName = localName, Flags = flags, Action = action };
            commands[globalName] = command;
            if (!string.IsNullOrEmpty(localName))
                commands[localName] = command;
        }

        public static void RemoveCommand(string groupName, string globalName)
        {
            HostCommand command;
            if (!commands.TryGetValue(globalName, out command))
                return;
            commands.Remove(command.GlobalName);
            if (!string.IsNullOrEmpty(command.LocalName))
                commands.Remove(command.LocalName);
        }

        public static HostCommand FindCommand(string name)
        {
            HostCommand command;
            return commands.TryGetValue(name, out command) ? command : null;
        }

        // ----- input -----

        /// <summary>Text from SendStringToExecute: readable at once, or, while a command runs, after it ends.</summary>
        public static void Post(string text)
        {
            (active.Count == 0 ? queued : posted).Append(text);
        }

        /// <summary>
        /// Shows the prompt (a leading newline is dropped at the start of a line) and returns the
        /// next answer: the next item RunItems fed this command ("\\" asks the user), else the
        /// user's: queued text first, then standard input. A space or newline ends the answer
        /// (only a newline when allowSpaces), except inside double quotes, which stay in the
        /// answer; "" is Enter. Returns null for a cancel: ^C, a null item, or the end of the input.
        /// </summary>
        public static string ReadInput(string prompt, bool allowSpaces)
        {
            if (prompt.StartsWith("\n") && atLineStart)
                prompt = prompt.Substring(1);
            if (Fiber.Current != null)
            {
                object item = Fiber.Current.NextItem();
                if (!"\\".Equals(item))
                {
                    string text = item as string;
                    if (item != null && text == null)
                    {
                        text = Convert.ToString(item, CultureInfo.InvariantCulture);
                        FormatItem(item, ref text);
                    }
                    Write(prompt);
                    WriteLine(text ?? "*Cancel*");
                    return Cancelled(text);
                }
            }
            Write(prompt);
            bool echo;
            string token = ReadToken(allowSpaces, out echo);
            if (token == null)
            {
                if (!atLineStart)
                    Write("\n");
                return Cancelled(null);
            }
            if (echo)
                WriteLine(token);
            else
                atLineStart = true;
            if (token == "^C")
            {
                WriteLine("*Cancel*");
                return Cancelled(null);
            }
            return token;
        }

        /// <summary>A null answer marks the innermost command, and the feed that ran it, as cancelled.</summary>
        static string Cancelled(string text)
        {
            if (text == null && active.Count > 0)
                cancelled.Add(active[active.Count - 1]);
            if (text == null && Fiber.Current != null)
                Fiber.Current.Status = PromptStatus.Cancel;
            return text;
        }

        static readonly HashSet<HostCommand> cancelled = new HashSet<HostCommand>();

        /// <summary>How a fed item that is no string reads on the command line (Convert.ToString unless changed here).</summary>
        static partial void FormatItem(object item, ref string text);

        static string ReadToken(bool allowSpaces, out bool echo)
        {
            echo = true;
            var token = new StringBuilder();
            bool quoted = false;
            while (true)
            {
                StringBuilder source = queued.Length > 0 ? queued : typed;
                if (source.Length == 0)
                {
                    string line = Console.ReadLine();
                    if (line == null)
                    {
                        EndOfInput = true;
                        return token.Length > 0 ? token.ToString() : null;
                    }
                    // A terminal shows what is typed; a redirected input is echoed as typed.
                    echo = Console.IsInputRedirected;
                    typed.Append(line).Append('\n');
                    continue;
                }
                char c = source[0];
                source.Remove(0, 1);
                if (c == '"')
                    quoted = !quoted;
                else if (!quoted && (c == '\n' || c == '\r' || (c == ' ' && !allowSpaces)))
                    return token.ToString();
                token.Append(c);
            }
        }

        // ----- running commands -----

        /// <summary>Reads and runs commands until QUIT or the end of the input.</summary>
        internal static void Run()
        {
            quit = EndOfInput = false;
            while (!quit && !EndOfInput)
            {
                string name = ReadInput("Command: ", false);
                if (!string.IsNullOrEmpty(name))
                    Execute(name);
            }
        }

        /// <summary>
        /// Runs a command by name ("_", "." and "'" before it are dropped), or sets the system
        /// variable of that name; a point at `Command: ` picks (PickAtCommand); an unknown name is reported.
        /// </summary>
        public static void Execute(string name)
        {
            name = name.TrimStart('_', '.', '\'');
            HostCommand command = FindCommand(name);
            if (command == null && Application.IsSystemVariable(name))
                command = new HostCommand { GlobalName = name.ToUpperInvariant(), Action = () => SetVariable(name) };
            if (command == null && active.Count == 0 && PickAtCommand(name))
                return;
            if (command == null && active.Count == 0 && ViewCommands.UiAction(name))
                return;
            if (command == null)
            {
                Raise(UnknownCommand, name.ToUpperInvariant());
                WriteLine("Unknown command \"" + name.ToUpperInvariant() + "\".  Press F1 for help.");
                return;
            }
            active.Add(command);
            Raise(CommandWillStart, command.GlobalName);
            try
            {
                command.Action();
                // A command RunItems left waiting gets the rest of its input from the user.
                Fiber self = Fiber.Current ?? Fiber.Main;
                while (self.Child != null)
                    RunItems("\\");
                Raise(cancelled.Remove(command) ? CommandCancelled : CommandEnded, command.GlobalName);
            }
            catch (System.Exception e)
            {
                // A command it left waiting for input is cancelled.
                Fiber self = Fiber.Current ?? Fiber.Main;
                while (self.Child != null)
                    RunItems(new object[] { null });
                cancelled.Remove(command);
                WriteLine("Command " + command.GlobalName + " failed: " + e);
                Raise(CommandFailed, command.GlobalName);
            }
            finally
            {
                active.Remove(command);
                if (active.Count == 0)
                {
                    queued.Append(posted);
                    posted.Clear();
                }
            }
        }

        static void Raise(Action<string> handler, string name)
        {
            if (handler != null)
                handler(name);
        }

        /// <summary>
        /// Feeds commands and their answers from code, as if typed: an item starts a command when
        /// none fed from this caller is waiting, otherwise it answers that command's prompt.
        /// Strings are read as typed ("" is Enter), "\\" lets the user answer one prompt, null
        /// cancels. A started command runs on its own thread; when it asks for more than the items
        /// give, the call returns and the command waits for the items of the next call. Returns
        /// Cancel when an answer cancelled, else OK.
        /// </summary>
        public static PromptStatus RunItems(params object[] items)
        {
            Fiber self = Fiber.Current ?? Fiber.Main;
            PromptStatus status = PromptStatus.OK;
            foreach (object item in items)
            {
                if (self.Child == null)
                {
                    string name = item as string;
                    if ("\\".Equals(name))
                        name = ReadInput("Command: ", false);
                    if (name == null)
                    {
                        status = PromptStatus.Cancel;
                        continue;
                    }
                    if (name.Length > 0)
                    {
                        if (!"\\".Equals(item))
                            WriteLine("Command: " + name);
                        self.Start(name);
                    }
                }
                else if (self.Child.Feed(item) == PromptStatus.Cancel)
                    status = PromptStatus.Cancel;
            }
            return status;
        }

        /// <summary>Sets the system variable typed as a command from the next answer (heard by the command line monitor).</summary>
        static void SetVariable(string name)
        {
            object value = Application.GetSystemVariable(name);
            string text = ViewCommands.HeardInput("Enter new value for " + name.ToUpperInvariant() + " <" + Convert.ToString(value, CultureInfo.InvariantCulture) + ">: ");
            if (string.IsNullOrEmpty(text))
                return;
            try
            {
                Application.SetSystemVariable(name, text);
            }
            catch (Runtime.Exception)
            {
                WriteLine("Invalid value.");
            }
        }

        // ----- built-in commands -----

        /// <summary>More built-in commands from other files of the host.</summary>
        static partial void AddCommands();

        /// <summary>The drawing commands (DrawingCommands.cs).</summary>
        static partial void AddDrawingCommands();

        /// <summary>The view, layout, UCS and text commands (ViewCommands.cs).</summary>
        static partial void AddViewCommands();

        internal static void AddBuiltInCommands()
        {
            AddCommand("ACAD_MAIN", "SETVAR", "SETVAR", CommandFlags.Modal, SetVar);
            AddCommand("ACAD_MAIN", "GATTACH", "GATTACH", CommandFlags.Modal, GAttach);
            AddCommand("ACAD_MAIN", "GSAVE", "GSAVE", CommandFlags.Modal, GSave);
            AddCommand("ACAD_MAIN", "QUIT", "QUIT", CommandFlags.Modal, () => quit = true);
            AddCommands();
            AddDrawingCommands();
            AddViewCommands();
        }

        static void SetVar()
        {
            string name = ViewCommands.HeardInput("Enter variable name: ");
            if (string.IsNullOrEmpty(name))
                return;
            if (Application.IsSystemVariable(name))
                SetVariable(name);
            else
                WriteLine("Unknown variable name.");
        }

        /// <summary>Attaches a raster image to the drawing: its path and pixel size are shown.</summary>
        static void GAttach()
        {
            string file = ReadInput("Enter image file name: ", true);
            if (string.IsNullOrEmpty(file))
                return;
            file = file.Trim().Trim('"');
            if (!File.Exists(file))
            {
                WriteLine("Cannot find file \"" + file + "\".");
                return;
            }
            string path = Path.GetFullPath(file);
            using (Image image = Image.FromFile(path))
                WriteLine("Attached image " + path + ": " + image.Width + " x " + image.Height + " pixels.");
            Application.DocumentManager.MdiActiveDocument.AttachedImage = path;
        }

        /// <summary>Writes the attached raster image to a file: a copy, or a 32-bit TIFF when the extension differs
        /// (libgdiplus writes no TIFF from an 8-bit indexed image).</summary>
        static void GSave()
        {
            string file = ReadInput("Enter file name to save the image to: ", true);
            if (string.IsNullOrEmpty(file))
                return;
            file = Path.GetFullPath(file.Trim().Trim('"'));
            string source = Application.DocumentManager.MdiActiveDocument.AttachedImage;
            if (source == null)
            {
                WriteLine("No raster image is attached.");
                return;
            }
            if (string.Equals(Path.GetExtension(source), Path.GetExtension(file), StringComparison.OrdinalIgnoreCase))
                File.Copy(source, file, true);
            else
                using (Image image = Image.FromFile(source))
                using (Bitmap copy = new Bitmap(image))
                    copy.Save(file, ImageFormat.Tiff);
            WriteLine("Saved image " + file + ".");
        }

        /// <summary>
        /// A caller of RunItems (the main thread or a command's thread) and the command it fed
        /// last, which runs on a thread of its own. One of them runs at a time: each hands over
        /// and waits.
        /// </summary>
        internal sealed partial class Fiber
        {
            [ThreadStatic] static Fiber current;
            internal static readonly Fiber Main = new Fiber();

            readonly Queue<object> items = new Queue<object>();
            readonly SemaphoreSlim toCommand = new SemaphoreSlim(0);
            readonly SemaphoreSlim toFeeder = new SemaphoreSlim(0);
            bool finished;

            internal static Fiber Current { get { return current; } }
            internal Fiber Feeder { get; private set; }
            internal Fiber Child { get; private set; }
            /// <summary>Cancel when an answer fed since the last Feed cancelled.</summary>
            internal PromptStatus Status { get; set; }

            /// <summary>Starts the command on a new thread and waits until it asks for input or ends.</summary>
            internal void Start(string name)
            {
                var child = new Fiber { Feeder = this };
                Child = child;
                var thread = new Thread(() =>
                {
                    current = child;
                    child.toCommand.Wait();
                    try
                    {
                        Execute(name);
                    }
                    finally
                    {
                        child.finished = true;
                        child.toFeeder.Release();
                    }
                });
                thread.SetApartmentState(ApartmentState.STA);
                thread.IsBackground = true;
                thread.Start();
                child.Resume();
            }

            /// <summary>Gives the waiting command one item and waits until it asks again or ends.</summary>
            internal PromptStatus Feed(object item)
            {
                items.Enqueue(item);
                Status = PromptStatus.OK;
                Resume();
                return Status;
            }

            void Resume()
            {
                toCommand.Release();
                toFeeder.Wait();
                if (finished)
                    Feeder.Child = null;
            }

            /// <summary>On the command's thread: the next item, handing back to the feeder while there is none.</summary>
            internal object NextItem()
            {
                if (items.Count == 0)
                {
                    toFeeder.Release();
                    toCommand.Wait();
                }
                return items.Dequeue();
            }
        }
    }
}
