// Stand-in for AutoCAD (the host program): the view, viewport, UCS, layout and text commands, and
// the palettes, tabs and keys, whose events the macro recorder's other event sources listen to.
// - ZOOM (a window by a point or W, C(enter) and a height or nX, a scale nX, P(revious), A(ll)):
//   the view changes (ViewChangeEventManager.ViewChanged, raised by Editor.SetCurrentView).
// - VPORTS (1 to 4 tiled viewports, side by side on screen, 100 units wide each), CVPORT (the
//   current one, 2 and up) and Ctrl+R (typed ^R: the next one): ViewportChanged, with the screen
//   point used (the viewport's centre), or -2 for Ctrl+R.
// - UCS (an origin and a point on the X axis, or World): UCSORG, UCSXDIR and UCSYDIR change.
// - LAYOUT (Copy/Delete/New/Rename/Set) and LAYOUT_CONTROL, the command of the layout tabs, which
//   asks the same things as clicks on the tabs (the command line monitor hears no prompt): both
//   raise LayoutManager's events. CTAB takes a layout's name only; a change switches to that
//   layout (LayoutSwitched).
// - MTEXT (two corners) and TEXT (a start point) open the in-place text editor: IPEWillStart, the
//   text (a line: "Enter text: "), IPEEnded. In the macro mode the recorder sets for playback,
//   MTEXT takes the recorder's text and reads only the Enter that closes the editor; the mode is
//   then used up.
// - NEW opens another drawing (DocumentCreated, DocumentBecameCurrent); CLOSE closes the current
//   one, unless it is the last (DocumentToBeDestroyed, then the drawing opened before it becomes
//   current). SETVAR and a variable typed as a command ask through the command line monitor.
// - Palettes and keys are no commands: typed at `Command: ` they run without the command stack and
//   its events, as a click would. PROPERTIES: the property palette on the pickfirst objects, an
//   object type (OPMObjectFilterChanged), a property and its value (the property inspector events
//   around the change, set by Utils.InvokeOpmSetPropertyValue). TOOLPALETTES: a tool (Note: an
//   MText "NOTE"; Circle: CIRCLE of radius 1) dropped at a point (the tool palette items' events).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Internal.PreviousInput;
using Autodesk.AutoCAD.Internal.PropertyInspector;
using Autodesk.AutoCAD.Internal.Reactors;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Windows.ToolPalette;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace Autodesk.AutoCAD.ApplicationServices.Core
{
    public static partial class Application
    {
        /// <summary>CTAB names a layout (in the layout's own case); CVPORT a tiled viewport.</summary>
        static partial void CheckSystemVariable(string name, ref object value)
        {
            if (string.Equals(name, "CTAB", StringComparison.OrdinalIgnoreCase))
            {
                string layout = Host.ViewCommands.FindLayout(Convert.ToString(value, CultureInfo.InvariantCulture));
                if (layout == null)
                    throw new Runtime.Exception(Runtime.ErrorStatus.InvalidInput);
                value = layout;
            }
            if (string.Equals(name, "CVPORT", StringComparison.OrdinalIgnoreCase) && !Host.ViewCommands.IsViewport(Convert.ToInt32(value)))
                throw new Runtime.Exception(Runtime.ErrorStatus.InvalidInput);
        }
    }
}

namespace Autodesk.AutoCAD.ApplicationServices
{
    public partial class DocumentCollection
    {
        /// <summary>Closes the drawing; the one opened last of the others becomes current.</summary>
        internal void Close(Document document)
        {
            Raise(DocumentToBeDestroyed, document);
            documents.Remove(document);
            MdiActiveDocument = documents[documents.Count - 1];
            Raise(DocumentBecameCurrent, MdiActiveDocument);
        }
    }
}

namespace Autodesk.AutoCAD.Host
{
    public static partial class CommandLine
    {
        static partial void AddViewCommands()
        {
            ViewCommands.Add();
        }
    }

    /// <summary>The property identifier the property palette hands its events: the property's name, VARIANT type, category and text.</summary>
    internal sealed class PaletteProperty
    {
        public string Name { get; internal set; }
        public ushort Type { get; internal set; }
        public string Categories { get; internal set; }
        public Guid ControlCLSID { get; internal set; }
        public string ValueAsString { get; internal set; }
    }

    internal static class ViewCommands
    {
        /// <summary>The property palette's window (Utils.GetOpmWindow): a handle of the stand-in's own.</summary>
        internal static readonly IntPtr OpmWindow = new IntPtr(0x0A0F);

        static readonly List<string> layouts = new List<string> { "Model", "Layout1", "Layout2" };
        static readonly Stack<ViewTableRecord> previousViews = new Stack<ViewTableRecord>();
        static int viewportCount = 1;
        static int drawings = 1;
        /// <summary>The screen point of the next viewport change, when it is not the viewport's centre (-2: Ctrl+R).</summary>
        static int? usedPoint;
        static bool added;

        static readonly Guid NoteTool = new Guid("6b1a0f4e-2a55-4c57-9d0e-4e4f5445a001");
        static readonly Guid CircleTool = new Guid("6b1a0f4e-2a55-4c57-9d0e-434952434c45");

        internal static void Add()
        {
            CommandLine.AddCommand("ACAD_MAIN", "ZOOM", "ZOOM", CommandFlags.Modal, Zoom);
            CommandLine.AddCommand("ACAD_MAIN", "VPORTS", "VPORTS", CommandFlags.Modal, Vports);
            CommandLine.AddCommand("ACAD_MAIN", "UCS", "UCS", CommandFlags.Modal, Ucs);
            CommandLine.AddCommand("ACAD_MAIN", "LAYOUT", "LAYOUT", CommandFlags.Modal, () => Layout(true));
            CommandLine.AddCommand("ACAD_MAIN", "LAYOUT_CONTROL", "LAYOUT_CONTROL", CommandFlags.Modal, () => Layout(false));
            CommandLine.AddCommand("ACAD_MAIN", "MTEXT", "MTEXT", CommandFlags.Modal, MTextCommand);
            CommandLine.AddCommand("ACAD_MAIN", "TEXT", "TEXT", CommandFlags.Modal, TextCommand);
            CommandLine.AddCommand("ACAD_MAIN", "NEW", "NEW", CommandFlags.Modal, () => Application.DocumentManager.Add("Drawing" + ++drawings + ".dwg"));
            CommandLine.AddCommand("ACAD_MAIN", "CLOSE", "CLOSE", CommandFlags.Modal, Close);
            if (added)
                return;
            added = true;
            ToolPaletteItemEventManager tools = ToolPaletteItemEventManager.Instance();
            tools.AddItem(NoteTool, "Note", "An MText NOTE", (operation, point, keys) => Append(new MText { Location = point, Contents = "NOTE" }));
            tools.AddItem(CircleTool, "Circle", "A circle of radius 1", (operation, point, keys) => CommandLine.RunItems("_.CIRCLE", point, "1"));
            Application.SystemVariableChanged += SystemVariableChanged;
        }

        static ApplicationServices.Document Drawing
        {
            get { return Application.DocumentManager.MdiActiveDocument; }
        }

        static CommandLineMonitor Monitor
        {
            get { return CommandLineMonitorServices.Instance().GetCommandLineMonitor(Drawing); }
        }

        static void Append(Entity entity)
        {
            Database database = Drawing.Database;
            using (Transaction transaction = database.TransactionManager.StartTransaction())
            {
                ((BlockTableRecord)transaction.GetObject(database.CurrentSpaceId, OpenMode.ForWrite)).AppendEntity(entity);
                transaction.Commit();
            }
        }

        /// <summary>A switch of layout or viewport is announced once the variable holds the new value.</summary>
        static void SystemVariableChanged(object sender, ApplicationServices.SystemVariableChangedEventArgs e)
        {
            if (!e.Changed)
                return;
            if (e.Name == "CTAB")
                LayoutManager.Current.RaiseLayoutSwitched((string)Application.GetSystemVariable("CTAB"));
            if (e.Name == "CVPORT")
            {
                int index = Convert.ToInt32(Application.GetSystemVariable("CVPORT")) - 2;
                int used = usedPoint ?? index * 100 + 50;
                usedPoint = null;
                ViewChangeEventManager.Instance().RaiseViewportChanged(used, used == -2 ? -2 : 50);
            }
        }

        // ----- prompts -----

        /// <summary>An answer the command line monitor hears, as from the editor's string prompt (SETVAR, a variable typed as a command).</summary>
        internal static string HeardInput(string prompt)
        {
            CommandLineMonitor monitor = Monitor;
            monitor.SetPrompt(prompt, null, InputControlFlags.None);
            string text = CommandLine.ReadInput(prompt, false);
            monitor.RaiseInputEnded(text, InputModes.String, text == null ? PromptStatus.Cancel : text.Length == 0 ? PromptStatus.None : PromptStatus.OK);
            return text;
        }

        /// <summary>
        /// One of the keywords (global name), Enter for the default one; null for a cancel. When
        /// heard, as the editor's keyword prompt; otherwise read as clicks, unheard.
        /// </summary>
        static string Keyword(string message, string keywords, string defaultKeyword, bool heard)
        {
            var options = new PromptKeywordOptions(message);
            options.SetMessageAndKeywords(message, keywords);
            options.Keywords.Default = defaultKeyword;
            if (heard)
            {
                PromptResult result = Drawing.Editor.GetKeywords(options);
                return result.Status == PromptStatus.Keyword ? result.StringResult : null;
            }
            while (true)
            {
                string text = CommandLine.ReadInput(message, false);
                if (text == null)
                    return null;
                if (text.Length == 0 && defaultKeyword != null)
                    return defaultKeyword;
                string keyword = options.Keywords.Match(text);
                if (keyword != null)
                    return keyword;
                CommandLine.WriteLine("Invalid option keyword.");
            }
        }

        /// <summary>A line of text, Enter for the default; null for a cancel. Heard as the editor's string prompt, or unheard.</summary>
        static string Text(string message, string defaultValue, bool heard)
        {
            if (heard)
            {
                var options = new PromptStringOptions(message) { AllowSpaces = true, DefaultValue = defaultValue, UseDefaultValue = defaultValue != null };
                return Drawing.Editor.GetString(options).StringResult;
            }
            string text = CommandLine.ReadInput(message, true);
            return text != null && text.Length == 0 && defaultValue != null ? defaultValue : text;
        }

        /// <summary>
        /// A prompt that takes a point, one of the keywords or, when allowed, other text, as the
        /// editor's prompts do: the monitor hears the answer (a point in world coordinates). Returns
        /// the point (Point3d), the keyword or text (string), "" for Enter, or null for a cancel.
        /// </summary>
        static object PointOrKeyword(string message, string keywords, bool textAllowed, out bool isKeyword)
        {
            isKeyword = false;
            var matcher = new KeywordCollection();
            foreach (string keyword in keywords.Split(' '))
                matcher.Add(keyword);
            CommandLineMonitor monitor = Monitor;
            while (true)
            {
                monitor.SetPrompt(message, keywords, InputControlFlags.None);
                string text = CommandLine.ReadInput(message, false);
                Point3d point;
                if (text == null || text.Length == 0)
                {
                    monitor.RaiseInputEnded(text, InputModes.Point, text == null ? PromptStatus.Cancel : PromptStatus.None);
                    return text;
                }
                string word = matcher.Match(text);
                if (word != null)
                {
                    isKeyword = true;
                    monitor.RaiseInputEnded(word, InputModes.Keyword, PromptStatus.Keyword);
                    return word;
                }
                if (Editor.TryParsePoint(text, out point))
                {
                    Application.SetSystemVariable("LASTPOINT", point);
                    monitor.RaiseInputEnded(point.TransformBy(Drawing.Editor.CurrentUserCoordinateSystem), InputModes.Point, PromptStatus.OK);
                    return point;
                }
                if (textAllowed)
                {
                    monitor.RaiseInputEnded(text, InputModes.String, PromptStatus.OK);
                    return text;
                }
                CommandLine.WriteLine("Point or option keyword required.");
            }
        }

        static PromptPointResult Point(string message)
        {
            return Drawing.Editor.GetPoint(new PromptPointOptions(message));
        }

        /// <summary>A positive number, with an X after it or not; 0 for other text.</summary>
        static double Factor(string text)
        {
            double value;
            text = (text ?? "").Trim().TrimEnd('x', 'X');
            return double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out value) && value > 0 ? value : 0;
        }

        // ----- drawings -----

        static void Close()
        {
            ApplicationServices.DocumentCollection documents = Application.DocumentManager;
            if (documents.Count == 1)
                CommandLine.WriteLine("The last drawing stays open.");
            else
                documents.Close(documents.MdiActiveDocument);
        }

        // ----- ZOOM and the viewports -----

        static void Zoom()
        {
            Editor editor = Drawing.Editor;
            ViewTableRecord view = editor.GetCurrentView();
            double aspect = view.Width / view.Height;
            bool isKeyword;
            object answer = PointOrKeyword("Specify corner of window, enter a scale factor (nX), or [All/Center/Previous/Window]: ", "All Center Previous Window", true, out isKeyword);
            if (answer == null || "".Equals(answer))
                return;
            if ("Window".Equals(answer))
            {
                PromptPointResult first = Point("Specify first corner:");
                if (first.Status != PromptStatus.OK)
                    return;
                answer = first.Value;
            }
            if (answer is Point3d)
            {
                Point3d a = (Point3d)answer;
                PromptPointResult other = Point("Specify opposite corner:");
                if (other.Status != PromptStatus.OK)
                    return;
                Point3d b = other.Value;
                view.CenterPoint = new Point2d((a.X + b.X) / 2, (a.Y + b.Y) / 2);
                view.Height = Math.Max(Math.Abs(b.Y - a.Y), Math.Abs(b.X - a.X) / aspect);
            }
            else if ("Center".Equals(answer))
            {
                PromptPointResult center = Point("Specify center point:");
                if (center.Status != PromptStatus.OK)
                    return;
                string text = Text("Enter magnification or height <" + Converter.DistanceToString(view.Height) + ">: ", Converter.DistanceToString(view.Height), true);
                double value = Factor(text);
                if (value == 0)
                    return;
                view.CenterPoint = new Point2d(center.Value.X, center.Value.Y);
                view.Height = text.Trim().EndsWith("x", StringComparison.OrdinalIgnoreCase) ? view.Height / value : value;
            }
            else if ("Previous".Equals(answer))
            {
                if (previousViews.Count == 0)
                {
                    CommandLine.WriteLine("No previous view saved.");
                    return;
                }
                editor.SetCurrentView(previousViews.Pop());
                return;
            }
            else if ("All".Equals(answer))
            {
                double left = 0, bottom = 0, right = 10, top = 10;
                bool any = false;
                Point3d min, max;
                foreach (Entity entity in Drawing.Database.Entities)
                    if (!entity.IsErased && entity.GetExtents(out min, out max))
                    {
                        left = any ? Math.Min(left, min.X) : min.X;
                        bottom = any ? Math.Min(bottom, min.Y) : min.Y;
                        right = any ? Math.Max(right, max.X) : max.X;
                        top = any ? Math.Max(top, max.Y) : max.Y;
                        any = true;
                    }
                view.CenterPoint = new Point2d((left + right) / 2, (bottom + top) / 2);
                view.Height = Math.Max(Math.Max(top - bottom, (right - left) / aspect), 1e-6);
            }
            else
            {
                double factor = Factor((string)answer);
                if (factor == 0)
                {
                    CommandLine.WriteLine("Requires a point, a scale factor (nX) or an option keyword.");
                    return;
                }
                view.Height /= factor;
            }
            view.Width = view.Height * aspect;
            previousViews.Push(editor.GetCurrentView());
            editor.SetCurrentView(view);
        }

        internal static bool IsViewport(int cvport)
        {
            return cvport >= 2 && cvport < 2 + viewportCount;
        }

        static void Vports()
        {
            string count = Keyword("Enter number of viewports [1/2/3/4] <1>: ", "1 2 3 4", "1", true);
            if (count == null)
                return;
            viewportCount = int.Parse(count, CultureInfo.InvariantCulture);
            Application.SetSystemVariable("CVPORT", (short)2);
        }

        /// <summary>Ctrl+R (Utils.ViewportCycle): the next viewport, after the last the first.</summary>
        internal static void CycleViewport()
        {
            int next = Convert.ToInt32(Application.GetSystemVariable("CVPORT")) + 1;
            usedPoint = -2;
            Application.SetSystemVariable("CVPORT", (short)(IsViewport(next) ? next : 2));
            usedPoint = null;
        }

        /// <summary>A click at the screen point (Utils.ViewportChange): the viewport there, if any.</summary>
        internal static void ViewportAt(int x, int y)
        {
            if (x >= 0 && y >= 0 && y < 100 && IsViewport(x / 100 + 2))
                Application.SetSystemVariable("CVPORT", (short)(x / 100 + 2));
        }

        // ----- UCS -----

        static void Ucs()
        {
            Editor editor = Drawing.Editor;
            Matrix3d ucs = editor.CurrentUserCoordinateSystem;
            bool isKeyword;
            object answer = PointOrKeyword("Specify origin of UCS or [World] <World>: ", "World", false, out isKeyword);
            if (answer == null)
                return;
            if (!(answer is Point3d))
            {
                editor.CurrentUserCoordinateSystem = Matrix3d.Identity;
                return;
            }
            Point3d origin = ((Point3d)answer).TransformBy(ucs);
            PromptPointResult onX = Point("Specify point on X-axis or <Accept>:");
            if (onX.Status == PromptStatus.Cancel)
                return;
            Vector3d x = new Vector3d(1, 0, 0).TransformBy(ucs), z = new Vector3d(0, 0, 1).TransformBy(ucs);
            if (onX.Status == PromptStatus.OK)
                x = onX.Value.TransformBy(ucs) - origin;
            x = new Vector3d(x.X / x.Length, x.Y / x.Length, x.Z / x.Length);
            var y = new Vector3d(z.Y * x.Z - z.Z * x.Y, z.Z * x.X - z.X * x.Z, z.X * x.Y - z.Y * x.X);
            editor.CurrentUserCoordinateSystem = new Matrix3d(new[]
            {
                x.X, y.X, z.X, origin.X,
                x.Y, y.Y, z.Y, origin.Y,
                x.Z, y.Z, z.Z, origin.Z,
                0, 0, 0, 1,
            });
        }

        // ----- layouts -----

        /// <summary>The layout of that name in its own case, or null.</summary>
        internal static string FindLayout(string name)
        {
            return layouts.FirstOrDefault(l => string.Equals(l, (name ?? "").Trim(), StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>LAYOUT (heard: the monitor hears its prompts) or LAYOUT_CONTROL (the tabs: unheard).</summary>
        static void Layout(bool heard)
        {
            LayoutManager manager = LayoutManager.Current;
            string current = (string)Application.GetSystemVariable("CTAB");
            string option = Keyword("Enter layout option [Copy/Delete/New/Rename/Set] <Set>: ", "Copy Delete New Rename Set", "Set", heard);
            if (option == null)
                return;
            if (option == "New")
            {
                int n = 1;
                while (FindLayout("Layout" + n) != null)
                    n++;
                string name = Text("Enter name of new layout <Layout" + n + ">: ", "Layout" + n, heard);
                if (string.IsNullOrEmpty(name) || FindLayout(name) != null)
                {
                    CommandLine.WriteLine(name == null ? "" : "A layout named \"" + name + "\" already exists.");
                    return;
                }
                layouts.Add(name.Trim());
                manager.RaiseLayoutCreated(name.Trim());
                return;
            }
            string prompt = option == "Set" ? "Enter layout to make current" : option == "Delete" ? "Enter name of layout to delete" : option == "Copy" ? "Enter name of layout to copy" : "Enter layout to rename";
            string layout = FindLayout(Text(prompt + " <" + current + ">: ", current, heard));
            if (layout == null || (option != "Set" && layout == "Model"))
            {
                CommandLine.WriteLine(layout == null ? "No such layout." : "The Model tab cannot be changed.");
                return;
            }
            if (option == "Set")
                Application.SetSystemVariable("CTAB", layout);
            else if (option == "Delete")
            {
                manager.RaiseLayoutToBeRemoved(layout);
                if (layout == current)
                    Application.SetSystemVariable("CTAB", "Model");
                layouts.Remove(layout);
                manager.RaiseLayoutRemoved(layout);
            }
            else
            {
                string suggested = option == "Copy" ? layout + " (2)" : null;
                string name = Text("Enter " + (option == "Copy" ? "layout name for copy <" + suggested + ">" : "new layout name") + ": ", suggested, heard);
                if (string.IsNullOrEmpty(name) || FindLayout(name) != null)
                {
                    CommandLine.WriteLine(name == null ? "" : "A layout named \"" + name + "\" already exists.");
                    return;
                }
                name = name.Trim();
                if (option == "Copy")
                {
                    manager.RaiseLayoutToBeCopied(layout);
                    layouts.Add(name);
                    manager.RaiseLayoutCopied(layout, name);
                    return;
                }
                manager.RaiseLayoutToBeRenamed(layout, name);
                layouts[layouts.IndexOf(layout)] = name;
                if (layout == current)
                    Application.SetSystemVariable("CTAB", name);
                manager.RaiseLayoutRenamed(layout, name);
            }
        }

        // ----- in-place text -----

        /// <summary>
        /// The in-place text editor on the new entity: IPEWillStart, then one line of text. In the
        /// recorder's macro mode 1 the text it gave replaces what is read (MTEXT); any macro mode
        /// is used once. Null or "" (no text) erases the entity; otherwise IPEEnded follows.
        /// </summary>
        static string InPlaceEdit(Entity entity, bool takeMacroText)
        {
            IPEEventManager editor = IPEEventManager.Instance();
            editor.RaiseIPEWillStart(entity, IPEEventArgs.IPEExitStatus.None);
            string text = CommandLine.ReadInput("Enter text: ", true);
            if (text != null && takeMacroText && editor.MacroMode == 1)
                text = editor.MacroString;
            editor.invokeSetIPEMacroMode(0);
            if (string.IsNullOrEmpty(text))
                entity.Erase();
            return text;
        }

        static void MTextCommand()
        {
            PromptPointResult first = Point("Specify first corner:");
            if (first.Status != PromptStatus.OK)
                return;
            PromptPointResult second = Point("Specify opposite corner:");
            if (second.Status != PromptStatus.OK)
                return;
            var mtext = new MText { Location = first.Value, Width = Math.Abs(second.Value.X - first.Value.X), TextStyleId = Drawing.Database.Textstyle };
            Append(mtext);
            string text = InPlaceEdit(mtext, true);
            if (string.IsNullOrEmpty(text))
                return;
            mtext.Contents = text;
            IPEEventManager.Instance().RaiseIPEEnded(mtext, IPEEventArgs.IPEExitStatus.Mtext);
        }

        static void TextCommand()
        {
            PromptPointResult start = Point("Specify start point of text:");
            if (start.Status != PromptStatus.OK)
                return;
            var text = new DBText { Position = start.Value, TextStyleId = Drawing.Database.Textstyle };
            Append(text);
            string typed = InPlaceEdit(text, false);
            if (string.IsNullOrEmpty(typed))
                return;
            text.TextString = typed;
            IPEEventManager.Instance().RaiseIPEEnded(text, IPEEventArgs.IPEExitStatus.Text);
        }

        // ----- palettes and keys -----

        /// <summary>A palette or key typed at `Command: `: true when it is one (it has then run).</summary>
        internal static bool UiAction(string name)
        {
            Action action = null;
            switch (name.ToUpperInvariant())
            {
                case "PROPERTIES": action = PropertyPalette; break;
                case "TOOLPALETTES": action = ToolPalette; break;
                case "^R": action = CycleViewport; break;
            }
            if (action == null)
                return false;
            try
            {
                action();
            }
            catch (System.Exception e)
            {
                CommandLine.WriteLine(name.ToUpperInvariant() + " failed: " + e);
            }
            return true;
        }

        /// <summary>Raises a palette event; a listener's failure is reported and the palette goes on.</summary>
        static void Notify(string what, Action raise)
        {
            try
            {
                raise();
            }
            catch (System.Exception e)
            {
                CommandLine.WriteLine("A handler of " + what + " failed: " + e.GetType().FullName + ": " + e.Message);
            }
        }

        /// <summary>
        /// The property palette on the pickfirst objects: an object type (All, or one class of the
        /// selection: the palette's filter), a property and a value, set on those objects.
        /// </summary>
        static void PropertyPalette()
        {
            PromptSelectionResult implied = Drawing.Editor.SelectImplied();
            if (implied.Status != PromptStatus.OK)
            {
                CommandLine.WriteLine("Properties: no objects selected.");
                return;
            }
            ObjectId[] ids = implied.Value.GetObjectIds();
            var types = new List<Type>();
            using (Transaction transaction = Drawing.Database.TransactionManager.StartTransaction())
                foreach (ObjectId id in ids)
                {
                    Type type = transaction.GetObject(id, OpenMode.ForRead).GetType();
                    if (!types.Contains(type))
                        types.Add(type);
                }
            CommandLine.WriteLine("Properties: " + ids.Length + " object(s) selected.");
            string typeNames = "All " + string.Join(" ", types.Select(t => t.Name));
            string chosen = Keyword("Object type [" + typeNames.Replace(' ', '/') + "] <All>: ", typeNames, "All", false);
            if (chosen == null)
                return;
            Type filterType = types.FirstOrDefault(t => t.Name == chosen);
            Guid filter = Guid.Empty;
            if (filterType != null)
            {
                filter = ClassIdOf(ids, filterType);
                Notify("OPMObjectFilterChanged", () => OPMObjectFilterEventManager.Instance().RaiseOPMObjectFilterChanged(filter, chosen));
            }
            string name = CommandLine.ReadInput("Property: ", false);
            string text = string.IsNullOrEmpty(name) ? null : CommandLine.ReadInput("Value: ", true);
            if (text != null)
                SetProperty(ids, filterType ?? types[0], filter, name, text);
            if (filterType != null)
                Notify("OPMObjectFilterChanged", () => OPMObjectFilterEventManager.Instance().RaiseOPMObjectFilterChanged(Guid.Empty, ""));
        }

        static Guid ClassIdOf(ObjectId[] ids, Type type)
        {
            using (Transaction transaction = Drawing.Database.TransactionManager.StartTransaction())
                foreach (ObjectId id in ids)
                {
                    var entity = transaction.GetObject(id, OpenMode.ForRead) as Entity;
                    if (entity != null && entity.GetType() == type)
                        return entity.ClassID;
                }
            return Guid.Empty;
        }

        /// <summary>The value, converted to the property's type, set through the palette with its events around.</summary>
        static void SetProperty(ObjectId[] ids, Type type, Guid filter, string name, string text)
        {
            System.Reflection.PropertyInfo property = type.GetProperty(name);
            object value;
            try
            {
                value = property == null ? text : Convert.ChangeType(text, property.PropertyType, CultureInfo.InvariantCulture);
            }
            catch (System.Exception)
            {
                value = text;
            }
            TypeCode code = Type.GetTypeCode(value.GetType());
            var identifier = new PaletteProperty
            {
                Name = property == null ? name : property.Name,
                Type = (ushort)(code == TypeCode.Double ? 5 : code == TypeCode.Int32 ? 3 : code == TypeCode.Boolean ? 11 : 8),
                Categories = "General",
                ValueAsString = text,
            };
            PropertyInspectorEventManager palette = PropertyInspectorEventManager.Instance();
            var e = new PropertyInspectorEventArgs(OpmWindow, identifier, value, (int)OPMModeFlags.OPM_MODE_SELECTION);
            Notify("propertyWillChange", () => palette.Raise(PropertyInspectorEventManager.Kind.WillChange, e));
            OPMStatus status = Utils.InvokeOpmSetPropertyValue(identifier, value, new ObjectIdCollection(ids), filter, OPMModeFlags.OPM_MODE_SELECTION);
            CommandLine.WriteLine(status == OPMStatus.OPM_OK ? identifier.Name + " set to " + text + "." : "Cannot set " + name + ": " + status + ".");
            if (status == OPMStatus.OPM_OK)
                Notify("propertyChanged", () => palette.Raise(PropertyInspectorEventManager.Kind.Changed, e));
        }

        /// <summary>A tool of the tool palette dropped at a point.</summary>
        static void ToolPalette()
        {
            string tool = Keyword("Tool [Note/Circle]: ", "Note Circle", null, false);
            if (tool == null)
                return;
            string text = CommandLine.ReadInput("Specify drop point: ", false);
            Point3d point;
            if (text == null || !Editor.TryParsePoint(text, out point))
                return;
            ToolPaletteItemEventManager.Instance().invokeExecuteItem(tool == "Note" ? NoteTool : CircleTool, TPOperationFlag.Drop, point, 0);
        }
    }
}
