// Stand-in for AutoCAD (the host program): the drawing commands the macro recorder records and
// plays back, and the entities they make.
// - LINE (points, Enter ends), CIRCLE (centre, then a radius, or D and a diameter; Enter takes the
//   last radius, CIRCLERAD), COLOR (an index, a name, BYLAYER, T and "r,g,b", or CO, a book and a
//   colour name: the colour of new entities), ERASE and MOVE (objects, then base and second point).
//   Their distance and colour prompts raise the command line monitor's InputEnded.
// - A point typed at `Command: ` picks: the entity there joins the pickfirst set, which ERASE and
//   MOVE take when typed by the user.
// - DEFUN defines a LISP command C:NAME that runs a fixed line of commands and answers ("" is
//   Enter); typing NAME or (C:NAME) runs it. The command line reports it as "(C:NAME)"; what it
//   runs goes through C:NAME, flagged NoActionRecording, so the recorder keeps the LISP command
//   and not its parts.
// - CMDACTIVE follows the command stack: 1 while a command runs, plus 4 while the input comes from
//   a script (standard input not a terminal).
using System;
using System.Collections.Generic;
using System.Globalization;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Internal.PreviousInput;
using Autodesk.AutoCAD.Runtime;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace Autodesk.AutoCAD.DatabaseServices
{
    /// <summary>A line from StartPoint to EndPoint.</summary>
    public class Line : Entity
    {
        public Line(Point3d startPoint, Point3d endPoint)
        {
            StartPoint = startPoint;
            EndPoint = endPoint;
        }

        public Point3d StartPoint { get; set; }
        public Point3d EndPoint { get; set; }
        public Color Color { get; set; }

        /// <summary>Found when the point is within the aperture of the segment.</summary>
        internal override bool IsHitBy(Point3d point, double aperture)
        {
            Vector3d along = EndPoint - StartPoint, to = point - StartPoint;
            double squared = along.X * along.X + along.Y * along.Y + along.Z * along.Z;
            double t = squared == 0 ? 0 : Math.Max(0, Math.Min(1, (to.X * along.X + to.Y * along.Y + to.Z * along.Z) / squared));
            return point.DistanceTo(StartPoint + new Vector3d(along.X * t, along.Y * t, along.Z * t)) <= aperture;
        }

        internal override bool GetExtents(out Point3d min, out Point3d max)
        {
            min = new Point3d(Math.Min(StartPoint.X, EndPoint.X), Math.Min(StartPoint.Y, EndPoint.Y), Math.Min(StartPoint.Z, EndPoint.Z));
            max = new Point3d(Math.Max(StartPoint.X, EndPoint.X), Math.Max(StartPoint.Y, EndPoint.Y), Math.Max(StartPoint.Z, EndPoint.Z));
            return true;
        }
    }

    /// <summary>A circle of Radius about Center.</summary>
    public class Circle : Entity
    {
        public Circle(Point3d center, double radius)
        {
            Center = center;
            Radius = radius;
        }

        public Point3d Center { get; set; }
        public double Radius { get; set; }
        public Color Color { get; set; }

        /// <summary>Found when the point is within the aperture of the circle's curve.</summary>
        internal override bool IsHitBy(Point3d point, double aperture)
        {
            return Math.Abs(point.DistanceTo(Center) - Radius) <= aperture;
        }

        internal override bool GetExtents(out Point3d min, out Point3d max)
        {
            min = new Point3d(Center.X - Radius, Center.Y - Radius, Center.Z);
            max = new Point3d(Center.X + Radius, Center.Y + Radius, Center.Z);
            return true;
        }
    }
}

namespace Autodesk.AutoCAD.ApplicationServices.Core
{
    public static partial class Application
    {
        /// <summary>CMDACTIVE is read from the command line's state.</summary>
        static partial void ReadSystemVariable(string name, ref object value)
        {
            if (string.Equals(name, "CMDACTIVE", StringComparison.OrdinalIgnoreCase))
                value = (short)((Host.CommandLine.ActiveCommands.Count > 0 ? 1 : 0) | (Console.IsInputRedirected ? 4 : 0));
        }
    }
}

namespace Autodesk.AutoCAD.Host
{
    public static partial class CommandLine
    {
        /// <summary>The colour of new entities (COLOR).</summary>
        static Color currentColor = Color.FromColorIndex(ColorMethod.ByLayer, 256);

        static partial void AddDrawingCommands()
        {
            AddCommand("ACAD_MAIN", "LINE", "LINE", CommandFlags.Modal, LineCommand);
            AddCommand("ACAD_MAIN", "CIRCLE", "CIRCLE", CommandFlags.Modal, CircleCommand);
            AddCommand("ACAD_MAIN", "COLOR", "COLOR", CommandFlags.Modal, ColorCommand);
            AddCommand("ACAD_MAIN", "ERASE", "ERASE", CommandFlags.UsePickSet, EraseCommand);
            AddCommand("ACAD_MAIN", "MOVE", "MOVE", CommandFlags.UsePickSet, MoveCommand);
            AddCommand("ACAD_MAIN", "DEFUN", "DEFUN", CommandFlags.Modal, DefunCommand);
        }

        static ApplicationServices.Document Drawing
        {
            get { return Application.DocumentManager.MdiActiveDocument; }
        }

        static CommandLineMonitor Monitor
        {
            get { return CommandLineMonitorServices.Instance().GetCommandLineMonitor(Drawing); }
        }

        /// <summary>A point the editor gave (in the UCS) in world coordinates, as entities keep them.</summary>
        static Point3d World(Point3d point)
        {
            return point.TransformBy(Drawing.Editor.CurrentUserCoordinateSystem);
        }

        /// <summary>Adds the entity, in the current colour, to model space.</summary>
        static void Append(Entity entity)
        {
            var line = entity as Line;
            if (line != null)
                line.Color = currentColor;
            var circle = entity as Circle;
            if (circle != null)
                circle.Color = currentColor;
            Database database = Drawing.Database;
            using (Transaction transaction = database.TransactionManager.StartTransaction())
            {
                var space = (BlockTableRecord)transaction.GetObject(database.CurrentSpaceId, OpenMode.ForWrite);
                space.AppendEntity(entity);
                transaction.Commit();
            }
        }

        /// <summary>A point typed at `Command: ` picks the newest entity there into the pickfirst set.</summary>
        static bool PickAtCommand(string text)
        {
            Point3d point;
            if (!Editor.TryParsePoint(text, out point))
                return false;
            Editor editor = Drawing.Editor;
            var ids = new List<ObjectId>();
            PromptSelectionResult implied = editor.SelectImplied();
            if (implied.Status == PromptStatus.OK)
                ids.AddRange(implied.Value.GetObjectIds());
            Entity hit = null;
            foreach (Entity entity in Drawing.Database.Entities)
                if (!entity.IsErased && entity.IsHitBy(point, 0.5))
                    hit = entity;
            if (hit != null && !ids.Contains(hit.ObjectId))
                ids.Add(hit.ObjectId);
            editor.SetImpliedSelection(ids.ToArray());
            return true;
        }

        // ----- the commands -----

        static void LineCommand()
        {
            Editor editor = Drawing.Editor;
            PromptPointResult first = editor.GetPoint(new PromptPointOptions("\nSpecify first point:"));
            if (first.Status != PromptStatus.OK)
                return;
            Point3d from = World(first.Value);
            while (true)
            {
                PromptPointResult next = editor.GetPoint(new PromptPointOptions("\nSpecify next point:"));
                if (next.Status != PromptStatus.OK)
                    return;
                Append(new Line(from, World(next.Value)));
                from = World(next.Value);
            }
        }

        static void CircleCommand()
        {
            PromptPointResult center = Drawing.Editor.GetPoint(new PromptPointOptions("\nSpecify center point for circle:"));
            if (center.Status != PromptStatus.OK)
                return;
            double radius = Convert.ToDouble(Application.GetSystemVariable("CIRCLERAD"));
            string keyword;
            double? value = GetDistance("Specify radius of circle or [Diameter]", radius, "Diameter", out keyword);
            if (keyword != null)
            {
                value = GetDistance("Specify diameter of circle", radius * 2, null, out keyword);
                if (value != null)
                    value = value / 2;
            }
            if (value == null)
                return;
            Append(new Circle(World(center.Value), value.Value));
            Application.SetSystemVariable("CIRCLERAD", value.Value);
        }

        /// <summary>
        /// A distance prompt: a positive number, Enter for the default (shown when above zero), or
        /// one of the keywords (given as the keyword); null for a cancel. InputEnded reports the
        /// distance (Distance), Enter (None) or the keyword (Keyword).
        /// </summary>
        static double? GetDistance(string message, double defaultValue, string keywords, out string keyword)
        {
            keyword = null;
            string prompt = message + (defaultValue > 0 ? " <" + Converter.DistanceToString(defaultValue) + ">" : "") + ": ";
            var matcher = new KeywordCollection();
            foreach (string word in (keywords ?? "").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries))
                matcher.Add(word);
            CommandLineMonitor monitor = Monitor;
            while (true)
            {
                monitor.SetPrompt(prompt, keywords, InputControlFlags.None);
                string text = ReadInput(prompt, false);
                double value;
                if (text == null)
                {
                    monitor.RaiseInputEnded(null, InputModes.Distance, PromptStatus.Cancel);
                    return null;
                }
                if (text.Length == 0 && defaultValue > 0)
                {
                    monitor.RaiseInputEnded("", InputModes.Distance, PromptStatus.None);
                    return defaultValue;
                }
                keyword = matcher.Match(text);
                if (keyword != null)
                {
                    monitor.RaiseInputEnded(keyword, InputModes.Keyword, PromptStatus.Keyword);
                    return null;
                }
                if (double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out value) && value > 0)
                {
                    monitor.RaiseInputEnded(value, InputModes.Distance, PromptStatus.OK);
                    return value;
                }
                WriteLine("Requires a positive distance" + (keywords == null ? "." : " or option keyword."));
            }
        }

        /// <summary>
        /// Sets the colour of new entities: an index, a name, BYLAYER or BYBLOCK, "r,g,b"; T asks
        /// for "r,g,b", CO for a colour book and a colour name. InputEnded reports the colour once.
        /// </summary>
        static void ColorCommand()
        {
            string prompt = "Enter default object color [Truecolor/COlorbook] <" + currentColor + ">: ";
            var keywords = new KeywordCollection();
            keywords.Add("Truecolor");
            keywords.Add("COlorbook");
            CommandLineMonitor monitor = Monitor;
            Color color = null;
            while (color == null)
            {
                monitor.SetPrompt(prompt, "Truecolor COlorbook", InputControlFlags.None);
                string text = ReadInput(prompt, false);
                string keyword = keywords.Match(text);
                if (text == null || text.Length == 0)
                {
                    monitor.RaiseInputEnded(text, InputModes.ColorIndex, text == null ? PromptStatus.Cancel : PromptStatus.None);
                    return;
                }
                if (keyword == "Truecolor")
                    text = ReadInput("Red,Green,Blue: ", false);
                if (keyword == "COlorbook")
                {
                    string book = ReadInput("Enter Color Book name: ", true);
                    string name = book == null ? null : ReadInput("Enter color name: ", true);
                    if (!string.IsNullOrEmpty(name))
                        color = Color.FromNames(name, book);
                    text = "";
                }
                if (text == null)
                {
                    monitor.RaiseInputEnded(null, InputModes.ColorIndex, PromptStatus.Cancel);
                    return;
                }
                try
                {
                    if (color == null)
                        color = (Color)new ColorConverter().ConvertFromString(text);
                }
                catch (FormatException)
                {
                    WriteLine("Invalid color.");
                }
            }
            monitor.RaiseInputEnded(color, InputModes.ColorIndex, PromptStatus.OK);
            currentColor = color;
        }

        static void EraseCommand()
        {
            PromptSelectionResult selection = Drawing.Editor.GetSelection();
            if (selection.Status != PromptStatus.OK)
                return;
            using (Transaction transaction = Drawing.Database.TransactionManager.StartTransaction())
            {
                foreach (ObjectId id in selection.Value.GetObjectIds())
                    transaction.GetObject(id, OpenMode.ForWrite).Erase();
                transaction.Commit();
            }
        }

        /// <summary>Moves the objects by the second point less the base point (Enter: by the base point).</summary>
        static void MoveCommand()
        {
            Editor editor = Drawing.Editor;
            PromptSelectionResult selection = editor.GetSelection();
            if (selection.Status != PromptStatus.OK)
                return;
            PromptPointResult from = editor.GetPoint(new PromptPointOptions("\nSpecify base point:"));
            if (from.Status != PromptStatus.OK)
                return;
            PromptPointResult to = editor.GetPoint(new PromptPointOptions("\nSpecify second point or <use first point as displacement>:"));
            if (to.Status == PromptStatus.Cancel)
                return;
            Vector3d offset = World(to.Status == PromptStatus.OK ? to.Value : from.Value) - World(to.Status == PromptStatus.OK ? from.Value : Point3d.Origin);
            using (Transaction transaction = Drawing.Database.TransactionManager.StartTransaction())
            {
                foreach (ObjectId id in selection.Value.GetObjectIds())
                {
                    DBObject o = transaction.GetObject(id, OpenMode.ForWrite);
                    var line = o as Line;
                    if (line != null)
                    {
                        line.StartPoint += offset;
                        line.EndPoint += offset;
                    }
                    var circle = o as Circle;
                    if (circle != null)
                        circle.Center += offset;
                }
                transaction.Commit();
            }
        }

        /// <summary>
        /// Defines the LISP command C:NAME from its name and the line it runs: commands and answers
        /// separated by spaces, "" for Enter, "text" for text with spaces.
        /// </summary>
        static void DefunCommand()
        {
            Editor editor = Drawing.Editor;
            string name = editor.GetString("Enter LISP command name: C:").StringResult;
            if (string.IsNullOrEmpty(name))
                return;
            name = name.ToUpperInvariant();
            string line = editor.GetString(new PromptStringOptions("Enter what C:" + name + " runs: ") { AllowSpaces = true }).StringResult;
            if (string.IsNullOrEmpty(line))
                return;
            var items = new List<object>();
            var item = new System.Text.StringBuilder();
            bool quoted = false, any = false;
            foreach (char c in line + " ")
            {
                if (c == '"')
                {
                    quoted = !quoted;
                    any = true;
                }
                else if (c == ' ' && !quoted)
                {
                    if (any)
                        items.Add(item.ToString());
                    item.Clear();
                    any = false;
                }
                else
                {
                    item.Append(c);
                    any = true;
                }
            }
            object[] body = items.ToArray();
            AddCommand(null, "C:" + name, null, CommandFlags.NoActionRecording, () => RunItems(body));
            AddCommand(null, "(C:" + name + ")", name, CommandFlags.Modal, () => Execute("C:" + name));
        }
    }
}
