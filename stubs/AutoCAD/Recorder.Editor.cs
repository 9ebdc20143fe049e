// Stand-in for AutoCAD (the host program): members of the editor the macro recorder calls: point,
// keyword, selection and nested-entity prompts answered on the command line, the prompt events,
// the pickfirst (implied) selection, the current view and UCS, and RunCommand, which feeds
// commands and answers to the command line as if typed.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Host;
using Autodesk.AutoCAD.Internal.PreviousInput;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace Autodesk.AutoCAD.EditorInput
{
    public partial class Editor
    {
        /// <summary>How far from a pick point an entity is still found (drawing units).</summary>
        const double PickAperture = 0.5;

        SelectionSet impliedSelection;
        SelectionSet previousSelection;
        Matrix3d ucs = Matrix3d.Identity;
        readonly ViewTableRecord currentView = new ViewTableRecord();

        public event PromptPointResultEventHandler PromptedForPoint;
        public event PromptPointResultEventHandler PromptedForCorner;
        public event PromptSelectionOptionsEventHandler PromptingForSelection;
        public event PromptSelectionResultEventHandler PromptedForSelection;
        public event PromptEntityOptionsEventHandler PromptingForEntity;
        public event PromptEntityResultEventHandler PromptedForEntity;

        /// <summary>For a prompt of the host for the other corner of a window.</summary>
        internal void RaisePromptedForCorner(PromptPointResult result)
        {
            var handler = PromptedForCorner;
            if (handler != null)
                handler(this, new PromptPointResultEventArgs(result));
        }

        /// <summary>For a command of the host that asks for one entity: before its prompt.</summary>
        internal void RaisePromptingForEntity(PromptEntityOptions options)
        {
            var handler = PromptingForEntity;
            if (handler != null)
                handler(this, new PromptEntityOptionsEventArgs(options));
        }

        /// <summary>For a command of the host that asks for one entity: after its prompt.</summary>
        internal void RaisePromptedForEntity(PromptEntityResult result)
        {
            var handler = PromptedForEntity;
            if (handler != null)
                handler(this, new PromptEntityResultEventArgs(result));
        }

        /// <summary>The version of the command running (every command of the host is version 1).</summary>
        public int GetCommandVersion() { return 1; }

        /// <summary>The host draws nothing, so no drag is ever in progress.</summary>
        public bool IsDragging { get { return false; } }

        /// <summary>
        /// The UCS (as a matrix from UCS to world). Setting it updates UCSORG, UCSXDIR and UCSYDIR,
        /// which raises SystemVariableChanged for each.
        /// </summary>
        public Matrix3d CurrentUserCoordinateSystem
        {
            get { return ucs; }
            set
            {
                ucs = value;
                Application.SetSystemVariable("UCSORG", Point3d.Origin.TransformBy(value));
                Application.SetSystemVariable("UCSXDIR", new Vector3d(1, 0, 0).TransformBy(value));
                Application.SetSystemVariable("UCSYDIR", new Vector3d(0, 1, 0).TransformBy(value));
            }
        }

        /// <summary>A copy of the current view; SetCurrentView makes a view current.</summary>
        public ViewTableRecord GetCurrentView()
        {
            var view = new ViewTableRecord();
            view.CopyFrom(currentView);
            return view;
        }

        /// <summary>Makes the view current; a change raises ViewChangeEventManager.ViewChanged.</summary>
        public void SetCurrentView(ViewTableRecord value)
        {
            var old = GetCurrentView();
            currentView.CopyFrom(value);
            if (!SameView(old, currentView))
                Internal.Reactors.ViewChangeEventManager.Instance().RaiseViewChanged();
        }

        static bool SameView(ViewTableRecord a, ViewTableRecord b)
        {
            return a.Height == b.Height && a.Width == b.Width && a.CenterPoint == b.CenterPoint && a.Target == b.Target
                && a.ViewDirection == b.ViewDirection && a.ViewTwist == b.ViewTwist && a.LensLength == b.LensLength
                && a.FrontClipDistance == b.FrontClipDistance && a.BackClipDistance == b.BackClipDistance
                && a.PerspectiveEnabled == b.PerspectiveEnabled && a.FrontClipEnabled == b.FrontClipEnabled
                && a.BackClipEnabled == b.BackClipEnabled && a.FrontClipAtEye == b.FrontClipAtEye
                && a.RenderMode == b.RenderMode && a.IsPaperspaceView == b.IsPaperspaceView;
        }

        // ----- the pickfirst selection -----

        /// <summary>The pickfirst set: OK with the set, Error when nothing is selected.</summary>
        public PromptSelectionResult SelectImplied()
        {
            SelectionSet set = LiveSelection(impliedSelection);
            return set == null || set.Count == 0
                ? new PromptSelectionResult(PromptStatus.Error, null)
                : new PromptSelectionResult(PromptStatus.OK, set);
        }

        public void SetImpliedSelection(SelectionSet selectionSet)
        {
            impliedSelection = selectionSet;
        }

        public void SetImpliedSelection(ObjectId[] selectedObjects)
        {
            impliedSelection = selectedObjects == null ? null : SelectionSet.FromObjectIds(selectedObjects);
        }

        /// <summary>The objects of the set that are still in the drawing.</summary>
        static SelectionSet LiveSelection(SelectionSet set)
        {
            if (set == null)
                return null;
            var live = new List<SelectedObject>();
            foreach (SelectedObject o in set)
                if (o.ObjectId.IsValid && !o.ObjectId.IsErased)
                    live.Add(o);
            return new SelectionSet(live);
        }

        // ----- running commands from code -----

        /// <summary>
        /// Feeds commands and answers to the command line as if typed: strings as typed ("" is
        /// Enter), "\\" lets the user answer one prompt, null cancels; a point or a selection set
        /// answers a point or selection prompt. Cancel when an answer cancelled, else OK.
        /// </summary>
        public PromptStatus RunCommand(params object[] parameter)
        {
            return CommandLine.RunItems(parameter ?? new object[] { null });
        }

        // ----- prompts -----

        static string PromptText(string message)
        {
            message = (message ?? "").TrimEnd();
            return message.EndsWith(":") ? message + " " : message + ": ";
        }

        /// <summary>
        /// A point typed as "x,y" or "x,y,z", or relative to LASTPOINT as "@dx,dy[,dz]"; Enter gives
        /// None, a cancel gives Cancel, other text asks again. A point becomes LASTPOINT. Points are in
        /// the UCS; the monitor hears them in world coordinates.
        /// </summary>
        public PromptPointResult GetPoint(PromptPointOptions options)
        {
            CommandLineMonitor monitor = Monitor;
            PromptPointResult result = null;
            while (result == null)
            {
                monitor.SetPrompt(PromptText(options.Message), null, InputControlFlags.None);
                string text = CommandLine.ReadInput(PromptText(options.Message), false);
                Point3d point;
                if (text == null)
                    result = new PromptPointResult(PromptStatus.Cancel, new Point3d(), null);
                else if (text.Length == 0)
                    result = new PromptPointResult(PromptStatus.None, new Point3d(), "");
                else if (TryParsePoint(text, out point))
                {
                    Application.SetSystemVariable("LASTPOINT", point);
                    result = new PromptPointResult(PromptStatus.OK, point, text);
                }
                else
                    CommandLine.WriteLine("Invalid point.");
            }
            monitor.RaiseInputEnded(result.Status == PromptStatus.OK ? (object)result.Value.TransformBy(ucs) : result.StringResult, InputModes.Point, result.Status);
            var handler = PromptedForPoint;
            if (handler != null)
                handler(this, new PromptPointResultEventArgs(result));
            return result;
        }

        /// <summary>Reads "x,y[,z]" (in parentheses or not) or "@dx,dy[,dz]" from LASTPOINT.</summary>
        internal static bool TryParsePoint(string text, out Point3d point)
        {
            point = new Point3d();
            text = text.Trim();
            bool relative = text.StartsWith("@");
            string[] parts = text.TrimStart('@').Trim('(', ')').Split(',');
            if (parts.Length < 2 || parts.Length > 3)
                return false;
            var xyz = new double[3];
            for (int i = 0; i < parts.Length; i++)
                if (!double.TryParse(parts[i].Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out xyz[i]))
                    return false;
            point = new Point3d(xyz);
            if (relative)
                point = (Point3d)Application.GetSystemVariable("LASTPOINT") + point.GetAsVector();
            return true;
        }

        /// <summary>
        /// One of the keywords (its start is enough, any case): Keyword with its global name. Enter
        /// gives the default keyword, or None without one; a cancel gives Cancel.
        /// </summary>
        public PromptResult GetKeywords(PromptKeywordOptions options)
        {
            CommandLineMonitor monitor = Monitor;
            PromptResult result = null;
            while (result == null)
            {
                monitor.SetPrompt(PromptText(options.Message), string.Join(" ", options.Keywords.Cast<string>()), InputControlFlags.None);
                string text = CommandLine.ReadInput(PromptText(options.Message), false);
                string keyword = options.Keywords.Match(text);
                if (text == null)
                    result = new PromptResult(PromptStatus.Cancel, null);
                else if (text.Length == 0)
                    result = options.Keywords.Default != null
                        ? new PromptResult(PromptStatus.Keyword, options.Keywords.Default)
                        : new PromptResult(PromptStatus.None, "");
                else if (keyword != null)
                    result = new PromptResult(PromptStatus.Keyword, keyword);
                else
                    CommandLine.WriteLine("Invalid option keyword.");
            }
            monitor.RaiseInputEnded(result.StringResult, InputModes.Keyword, result.Status);
            return result;
        }

        /// <summary>The monitor of this editor's drawing, which the prompts keep informed.</summary>
        CommandLineMonitor Monitor
        {
            get { return CommandLineMonitorServices.Instance().GetCommandLineMonitor(Document); }
        }

        /// <summary>
        /// The entity at a point: the given one (UseNonInteractivePickPoint), else one typed. OK with
        /// the entity found, Error when none is there, None for Enter when AllowNone, Cancel.
        /// </summary>
        public PromptNestedEntityResult GetNestedEntity(PromptNestedEntityOptions options)
        {
            Point3d point = options.NonInteractivePickPoint;
            if (!options.UseNonInteractivePickPoint)
            {
                PromptPointResult picked = GetPoint(new PromptPointOptions(options.Message));
                if (picked.Status == PromptStatus.None && options.AllowNone)
                    return new PromptNestedEntityResult(PromptStatus.None, ObjectId.Null);
                if (picked.Status != PromptStatus.OK)
                    return new PromptNestedEntityResult(picked.Status == PromptStatus.None ? PromptStatus.Error : picked.Status, ObjectId.Null);
                point = picked.Value;
            }
            Entity hit = EntityAt(point);
            return hit == null
                ? new PromptNestedEntityResult(PromptStatus.Error, ObjectId.Null)
                : new PromptNestedEntityResult(PromptStatus.OK, hit.ObjectId);
        }

        /// <summary>The newest entity that a pick at the point finds, or null.</summary>
        Entity EntityAt(Point3d point)
        {
            Entity hit = null;
            foreach (Entity entity in Document.Database.Entities)
                if (!entity.IsErased && entity.IsHitBy(point, PickAperture))
                    hit = entity;
            return hit;
        }

        public PromptSelectionResult GetSelection()
        {
            return GetSelection(new PromptSelectionOptions());
        }

        /// <summary>
        /// "Select objects:" until Enter: a point picks the entity there (on nothing, with PICKAUTO's
        /// bit 1, it starts a box: a window to the right, crossing to the left), W(indow) and
        /// C(rossing) ask for two corners, ALL, L(ast) and P(revious) select those, and a selection
        /// set fed by RunCommand (read as "{handle,...}") selects its objects. Enter ends: OK with
        /// the objects, Error when there are none; a cancel gives Cancel. SingleOnly ends after the
        /// first selection. A command the user typed with UsePickSet takes the pickfirst set, if
        /// any, without asking.
        /// </summary>
        public PromptSelectionResult GetSelection(PromptSelectionOptions options)
        {
            var handler = PromptingForSelection;
            if (handler != null)
                handler(this, new PromptSelectionOptionsEventArgs(options));
            CommandLineMonitor monitor = Monitor;
            monitor.LastNotifiedSSGetCount = 0;
            var selected = new List<ObjectId>();
            PromptStatus status = PromptStatus.OK;
            HostCommand command = CommandLine.ActiveCommands.LastOrDefault();
            SelectionSet pickfirst = LiveSelection(impliedSelection);
            bool ask = true;
            if (CommandLine.Fiber.Current == null && command != null && (command.Flags & Runtime.CommandFlags.UsePickSet) != 0
                && pickfirst != null && pickfirst.Count > 0)
            {
                selected.AddRange(pickfirst.GetObjectIds());
                impliedSelection = null;
                ask = false;
            }
            while (ask)
            {
                monitor.SetPrompt("Select objects: ", null, InputControlFlags.None);
                string text = CommandLine.ReadInput("Select objects: ", false);
                if (text == null)
                {
                    status = PromptStatus.Cancel;
                    monitor.RaiseInputEnded(null, InputModes.NoInput, PromptStatus.Cancel);
                    break;
                }
                if (text.Length == 0)
                {
                    monitor.RaiseInputEnded("", InputModes.NoInput, PromptStatus.None);
                    break;
                }
                SelectOperationEventArgs operation;
                List<ObjectId> found = Select(text, out operation);
                if (found == null)
                {
                    CommandLine.WriteLine("*Invalid selection*");
                    continue;
                }
                int before = selected.Count;
                foreach (ObjectId id in found)
                    if (!selected.Contains(id))
                        selected.Add(id);
                monitor.LastNotifiedSSGetCount = selected.Count;
                if (operation != null)
                    monitor.RaiseSelectOperation(operation);
                CommandLine.WriteLine(found.Count + " found" + (selected.Count - before < found.Count ? " (" + (found.Count - selected.Count + before) + " duplicate)" : "") + ", " + selected.Count + " total");
                if (options.SingleOnly && selected.Count > 0)
                    break;
            }
            SelectionSet set = status == PromptStatus.OK ? SelectionSet.FromObjectIds(selected.ToArray()) : null;
            if (set != null && set.Count == 0)
            {
                status = PromptStatus.Error;
                set = null;
            }
            if (set != null)
                previousSelection = set;
            var result = new PromptSelectionResult(status, set);
            var done = PromptedForSelection;
            if (done != null)
                done(this, new PromptSelectionResultEventArgs(result));
            return result;
        }

        /// <summary>The objects one answer to "Select objects:" names, or null for an invalid answer.</summary>
        List<ObjectId> Select(string text, out SelectOperationEventArgs operation)
        {
            operation = null;
            var ids = new List<ObjectId>();
            string word = text.Trim().TrimStart('_').ToUpperInvariant();
            Database database = Document.Database;
            Point3d point;
            if (word.StartsWith("{") && word.EndsWith("}"))
            {
                foreach (string part in word.Trim('{', '}').Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    long handle;
                    if (!long.TryParse(part, NumberStyles.HexNumber, CultureInfo.InvariantCulture, out handle))
                        return null;
                    ObjectId id = database.GetObjectId(false, new Handle(handle), 0);
                    if (!id.IsNull && !id.IsErased)
                        ids.Add(id);
                }
            }
            else if (word == "ALL")
            {
                operation = new SelectOperationEventArgs(SelectionMode.All, new Point3dCollection(), true, false);
                foreach (Entity entity in database.Entities)
                    if (!entity.IsErased)
                        ids.Add(entity.ObjectId);
            }
            else if (word == "L" || word == "LAST")
            {
                operation = new SelectOperationEventArgs(SelectionMode.Last, new Point3dCollection(), true, false);
                ObjectId last = Internal.Utils.EntLast();
                if (!last.IsNull)
                    ids.Add(last);
            }
            else if (word == "P" || word == "PREVIOUS")
            {
                operation = new SelectOperationEventArgs(SelectionMode.Previous, new Point3dCollection(), true, false);
                SelectionSet previous = LiveSelection(previousSelection);
                if (previous != null)
                    ids.AddRange(previous.GetObjectIds());
            }
            else if (word == "W" || word == "WINDOW" || word == "C" || word == "CROSSING")
            {
                Point3d corner;
                if (!ReadCorner("Specify first corner: ", out point) || !ReadCorner("Specify opposite corner: ", out corner))
                    return null;
                bool crossing = word.StartsWith("C");
                operation = new SelectOperationEventArgs(crossing ? SelectionMode.CrossingWindow : SelectionMode.Window, new Point3dCollection(new[] { point, corner }), true, crossing);
                ids.AddRange(InBox(point, corner, crossing));
            }
            else if (TryParsePoint(text, out point))
            {
                Entity hit = EntityAt(point);
                if (hit != null || (Convert.ToInt32(Application.GetSystemVariable("PICKAUTO")) & 1) == 0)
                {
                    operation = new SelectOperationEventArgs(SelectionMode.Box, new Point3dCollection(new[] { point }), true, false);
                    if (hit != null)
                        ids.Add(hit.ObjectId);
                    return ids;
                }
                Point3d corner;
                if (!ReadCorner("Specify opposite corner: ", out corner))
                    return null;
                bool crossing = corner.X < point.X;
                operation = new SelectOperationEventArgs(SelectionMode.Box, new Point3dCollection(new[] { point, corner }), true, crossing);
                ids.AddRange(InBox(point, corner, crossing));
            }
            else
                return null;
            return ids;
        }

        /// <summary>
        /// A corner of a selection box (the opposite one raises PromptedForCorner); false for Enter,
        /// a cancel or text that is no point.
        /// </summary>
        bool ReadCorner(string prompt, out Point3d corner)
        {
            string text = CommandLine.ReadInput(prompt, false);
            corner = new Point3d();
            if (text == null || !TryParsePoint(text, out corner))
                return false;
            if (prompt.StartsWith("Specify opposite"))
                RaisePromptedForCorner(new PromptPointResult(PromptStatus.OK, corner, text));
            return true;
        }

        /// <summary>The entities inside the box (window), or also those crossing it (crossing).</summary>
        List<ObjectId> InBox(Point3d a, Point3d b, bool crossing)
        {
            var ids = new List<ObjectId>();
            double left = Math.Min(a.X, b.X), right = Math.Max(a.X, b.X), bottom = Math.Min(a.Y, b.Y), top = Math.Max(a.Y, b.Y);
            Point3d min, max;
            foreach (Entity entity in Document.Database.Entities)
                if (!entity.IsErased && entity.GetExtents(out min, out max)
                    && (crossing ? min.X <= right && max.X >= left && min.Y <= top && max.Y >= bottom
                                 : min.X >= left && max.X <= right && min.Y >= bottom && max.Y <= top))
                    ids.Add(entity.ObjectId);
            return ids;
        }
    }
}

namespace Autodesk.AutoCAD.Host
{
    public static partial class CommandLine
    {
        /// <summary>A point fed by RunCommand reads "x,y,z"; a selection set "{handle,...}".</summary>
        static partial void FormatItem(object item, ref string text)
        {
            if (item is Point3d)
            {
                Point3d p = (Point3d)item;
                text = string.Join(",", Array.ConvertAll(p.ToArray(), d => d.ToString("R", CultureInfo.InvariantCulture)));
            }
            var set = item as EditorInput.SelectionSet;
            if (set != null)
                text = "{" + string.Join(",", Array.ConvertAll(set.GetObjectIds(), id => id.Handle.ToString())) + "}";
        }
    }
}
