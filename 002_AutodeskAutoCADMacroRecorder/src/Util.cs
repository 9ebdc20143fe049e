using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Internal;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace Autodesk.AutoCAD.MacroRecorder
{
    /// <summary>
    /// Static helpers shared by the recorder: the current drawing and command, searches of the
    /// node tree in recording order, selection and prompt state, and number comparison.
    /// </summary>
    internal static class Util
    {
        /// <summary>
        /// Two doubles closer than this count as equal.
        /// </summary>
        private const double kFuzz = 1.0e-10;

        #region Document and database

        public static Document curDoc()
        {
            return Application.DocumentManager.MdiActiveDocument;
        }

        public static Database curDb()
        {
            Document doc = curDoc();
            return doc != null ? doc.Database : null;
        }

        /// <summary>
        /// Writes to the current drawing's command line; with no drawing the text is dropped.
        /// </summary>
        public static void print(string message)
        {
            Document doc = curDoc();
            if (doc != null)
                doc.Editor.WriteMessage(message);
        }

        public static void Trace(string message)
        {
            System.Diagnostics.Trace.WriteLine(message);
        }

        /// <summary>
        /// Appends the entity to the current space of the current drawing.
        /// </summary>
        public static ObjectId PostEntityToDatabase(Entity ent)
        {
            Database db = curDb();
            if (db == null || ent == null)
                return ObjectId.Null;
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                BlockTableRecord space = (BlockTableRecord)tr.GetObject(db.CurrentSpaceId, OpenMode.ForWrite);
                ObjectId id = space.AppendEntity(ent);
                tr.AddNewlyCreatedDBObject(ent, true);
                tr.Commit();
                return id;
            }
        }

        #endregion

        #region Commands

        /// <summary>
        /// The command running now (the innermost one), or "" at the Command: prompt.
        /// </summary>
        public static string CurrentCommand()
        {
            Document doc = curDoc();
            if (doc == null)
                return "";
            string cmd = doc.CommandInProgress;
            return cmd ?? "";
        }

        /// <summary>
        /// Drops the "_", "." and "'" prefixes, so "_.LINE" and "'ZOOM" name LINE and ZOOM.
        /// </summary>
        private static string BareCommandName(string cmd)
        {
            return cmd == null ? "" : cmd.TrimStart('_', '.', '\'').Trim();
        }

        /// <summary>
        /// True when the named command is the one running now; case and prefixes are ignored.
        /// </summary>
        public static bool IsCurrentCommand(string cmd)
        {
            string name = BareCommandName(cmd);
            if (name.Length == 0)
                return false;
            return string.Compare(BareCommandName(CurrentCommand()), name, StringComparison.OrdinalIgnoreCase) == 0;
        }

        /// <summary>
        /// Bit 4 of CMDACTIVE is set while a script runs.
        /// </summary>
        public static bool IsScriptActive
        {
            get { return (Convert.ToInt32(Application.GetSystemVariable("CMDACTIVE")) & 4) != 0; }
        }

        /// <summary>
        /// DYNMODE with dynamic input turned off: a positive value is negated, so the setting is
        /// kept but inactive; 0 and negative values come back as they are. Boxed as a short.
        /// </summary>
        public static object GetNegativeDynmode()
        {
            short dynmode = Convert.ToInt16(Application.GetSystemVariable("DYNMODE"));
            return (short)(dynmode > 0 ? -dynmode : dynmode);
        }

        /// <summary>
        /// The name under which a LISP command is registered while it is played back: "$n$" with
        /// n from 0 to 999, taken from the LISP name, so the same name always gives the same
        /// command and it cannot clash with a user's command.
        /// </summary>
        public static string GetUniqueLispCommandName(string lispName)
        {
            int hash = 0;
            foreach (char c in (lispName ?? "").ToUpperInvariant())
                hash = (hash * 31 + c) % 1000;
            return "$" + hash + "$";
        }

        /// <summary>
        /// A command whose effect is recorded by other nodes (a view change under ZOOM) is not
        /// fed its recorded input again; its view nodes replay the result.
        /// </summary>
        public static bool IsNoPlaybackCommand(INode cmd)
        {
            return cmd != null && FindChildNode<ViewNode>(cmd, true) != null;
        }

        #endregion

        #region Recorder

        /// <summary>
        /// The node that receives recorded nodes in the current drawing, or null when nothing is
        /// being recorded.
        /// </summary>
        public static INode GetActiveNode()
        {
            return GetActiveNode(curDoc());
        }

        public static INode GetActiveNode(Document doc)
        {
            if (doc == null)
                return null;
            IDocumentData data = RecorderServices.Instance().GetDocumentData(doc, true);
            if (data == null)
                return null;
            return data.MacroRecorder.ActiveNode;
        }

        #endregion

        #region Node tree

        public static INode GetRootNode(INode node)
        {
            if (node == null)
                return null;
            while (node.Parent != null)
                node = node.Parent;
            return node;
        }

        /// <summary>
        /// The macro that holds the node, the node itself when it is a macro.
        /// </summary>
        public static IMacroNode GetMacroNode(INode node)
        {
            for (INode n = node; n != null; n = n.Parent)
            {
                if (n is IMacroNode)
                    return (IMacroNode)n;
            }
            return null;
        }

        /// <summary>
        /// The nearest ancestor that is a command, a pickfirst selection or a macro.
        /// </summary>
        public static INode GetCommandNode(INode node)
        {
            if (node == null)
                return null;
            for (INode n = node.Parent; n != null; n = n.Parent)
            {
                if (n is ICommandNode || n is IMacroBaseNode)
                    return n;
            }
            return null;
        }

        /// <summary>
        /// Global name of the command the node belongs to (the node itself when it is a command),
        /// or "" outside any command.
        /// </summary>
        public static string GetNodeCommandNameGlobal(INode node)
        {
            for (INode n = node; n != null; n = n.Parent)
            {
                if (n is ICommandNode)
                    return ((ICommandNode)n).CommandNameGlobal;
            }
            return "";
        }

        /// <summary>
        /// Display name of the command the node belongs to; outside a command, the name of the
        /// macro that holds it.
        /// </summary>
        public static string GetNodeCommandNameDisplay(INode node)
        {
            for (INode n = node; n != null; n = n.Parent)
            {
                if (n is ICommandNode)
                    return ((ICommandNode)n).CommandNameDisplay;
                if (n is IMacroBaseNode)
                    return ((IMacroBaseNode)n).Name;
            }
            return "";
        }

        /// <summary>
        /// The nearest ancestor of type T, not counting the node itself.
        /// </summary>
        public static T FindParentNode<T>(INode node) where T : class
        {
            if (node == null)
                return null;
            for (INode n = node.Parent; n != null; n = n.Parent)
            {
                if (n is T)
                    return n as T;
            }
            return null;
        }

        /// <summary>
        /// The first direct child of type T.
        /// </summary>
        public static T FindChildNode<T>(INode node) where T : class
        {
            return FindChildNode<T>(node, false);
        }

        /// <summary>
        /// The first child of type T; with recursive set, the first descendant in recording order.
        /// </summary>
        public static T FindChildNode<T>(INode node, bool recursive) where T : class
        {
            if (node == null)
                return null;
            foreach (INode child in node.Children)
            {
                if (child is T)
                    return child as T;
                if (recursive)
                {
                    T found = FindChildNode<T>(child, true);
                    if (found != null)
                        return found;
                }
            }
            return null;
        }

        /// <summary>
        /// Index of child among parent's children; with recursive set, the index of the child of
        /// parent that holds it. -1 when it is not found.
        /// </summary>
        public static int FindChildIndex(INode parent, INode child, bool recursive)
        {
            if (parent == null || child == null)
                return -1;
            IList<INode> children = parent.Children;
            for (int i = 0; i < children.Count; i++)
            {
                if (object.ReferenceEquals(children[i], child))
                    return i;
            }
            if (recursive)
            {
                for (int i = 0; i < children.Count; i++)
                {
                    if (FindChildIndex(children[i], child, true) >= 0)
                        return i;
                }
            }
            return -1;
        }

        /// <summary>
        /// True when parent is the parent of child, or with recursive set any ancestor of it.
        /// </summary>
        public static bool IsParent(INode parent, INode child, bool recursive)
        {
            if (parent == null || child == null)
                return false;
            for (INode n = child.Parent; n != null; n = n.Parent)
            {
                if (object.ReferenceEquals(n, parent))
                    return true;
                if (!recursive)
                    break;
            }
            return false;
        }

        public static INode FindNextSibling(INode node)
        {
            if (node == null || node.Parent == null)
                return null;
            IList<INode> siblings = node.Parent.Children;
            int index = FindChildIndex(node.Parent, node, false);
            if (index < 0 || index + 1 >= siblings.Count)
                return null;
            return siblings[index + 1];
        }

        /// <summary>
        /// The closest earlier sibling of type T.
        /// </summary>
        public static T FindPreviousSibling<T>(INode node) where T : class
        {
            if (node == null || node.Parent == null)
                return null;
            IList<INode> siblings = node.Parent.Children;
            for (int i = FindChildIndex(node.Parent, node, false) - 1; i >= 0; i--)
            {
                if (siblings[i] is T)
                    return siblings[i] as T;
            }
            return null;
        }

        /// <summary>
        /// Adds the node and its descendants in recording order: a node comes before its
        /// children, and the children in turn.
        /// </summary>
        private static void AddInRecordingOrder(INode node, List<INode> list)
        {
            list.Add(node);
            foreach (INode child in node.Children)
                AddInRecordingOrder(child, list);
        }

        private static int IndexOfNode(List<INode> list, INode node)
        {
            for (int i = 0; i < list.Count; i++)
            {
                if (object.ReferenceEquals(list[i], node))
                    return i;
            }
            return -1;
        }

        /// <summary>
        /// The last node of type T recorded in the node's subtree, the node itself included.
        /// </summary>
        public static T FindLastRecordedNode<T>(INode node) where T : class
        {
            if (node == null)
                return null;
            List<INode> list = new List<INode>();
            AddInRecordingOrder(node, list);
            for (int i = list.Count - 1; i >= 0; i--)
            {
                if (list[i] is T)
                    return list[i] as T;
            }
            return null;
        }

        /// <summary>
        /// The closest node of type T recorded before this one in the whole macro.
        /// </summary>
        public static T FindPreviousRecordedNode<T>(INode node) where T : class
        {
            if (node == null)
                return null;
            List<INode> list = new List<INode>();
            AddInRecordingOrder(GetRootNode(node), list);
            for (int i = IndexOfNode(list, node) - 1; i >= 0; i--)
            {
                if (list[i] is T)
                    return list[i] as T;
            }
            return null;
        }

        /// <summary>
        /// The closest node of type T recorded after this one in the whole macro.
        /// </summary>
        public static T FindNextRecordedNode<T>(INode node) where T : class
        {
            if (node == null)
                return null;
            List<INode> list = new List<INode>();
            AddInRecordingOrder(GetRootNode(node), list);
            int index = IndexOfNode(list, node);
            if (index < 0)
                return null;
            for (int i = index + 1; i < list.Count; i++)
            {
                if (list[i] is T)
                    return list[i] as T;
            }
            return null;
        }

        /// <summary>
        /// The first descendant that waits for the user at playback.
        /// </summary>
        public static INode FindPausedChild(INode node)
        {
            if (node == null)
                return null;
            foreach (INode child in node.Children)
            {
                IPausable pausable = child as IPausable;
                if (pausable != null && pausable.Paused)
                    return child;
                INode found = FindPausedChild(child);
                if (found != null)
                    return found;
            }
            return null;
        }

        /// <summary>
        /// Removes the node and every node started after it from a stack of started nodes. False
        /// when the node is not in the list.
        /// </summary>
        public static bool RemoveNodeFromList(List<INode> list, INode node)
        {
            if (list == null || node == null)
                return false;
            for (int i = list.Count - 1; i >= 0; i--)
            {
                if (object.ReferenceEquals(list[i], node))
                {
                    list.RemoveRange(i, list.Count - i);
                    return true;
                }
            }
            return false;
        }

        #endregion

        #region Selection and prompts

        /// <summary>
        /// The pickfirst set of the current drawing, or null when there is none.
        /// </summary>
        public static SelectionSet GetImplied()
        {
            Document doc = curDoc();
            if (doc == null)
                return null;
            PromptSelectionResult res = doc.Editor.SelectImplied();
            if (res.Status != PromptStatus.OK)
                return null;
            return res.Value;
        }

        /// <summary>
        /// Adds the objects of the pickfirst set to ids; false when nothing is selected.
        /// </summary>
        public static bool GetSelection(ref ObjectIdCollection ids)
        {
            SelectionSet ss = GetImplied();
            if (ss == null || ss.Count == 0)
                return false;
            if (ids == null)
                ids = new ObjectIdCollection();
            foreach (ObjectId id in ss.GetObjectIds())
                ids.Add(id);
            return true;
        }

        // Number of selection-set and entity prompts open now, kept from the editors' prompt
        // events (see WatchPrompts).
        private static int m_selectionDepth = 0;
        private static int m_entSelDepth = 0;
        private static List<Editor> m_watchedEditors = new List<Editor>();

        /// <summary>
        /// True while a "Select objects" prompt is open.
        /// </summary>
        public static bool IsSelectionActive
        {
            get { return m_selectionDepth > 0; }
        }

        /// <summary>
        /// True while a single-entity ("Select object") prompt is open.
        /// </summary>
        public static bool IsEntSelActive
        {
            get { return m_entSelDepth > 0; }
        }

        /// <summary>
        /// Follows the drawing's selection and entity prompts so IsSelectionActive and
        /// IsEntSelActive are known while recording and playing back. Each editor is watched once.
        /// </summary>
        public static void WatchPrompts(Document doc)
        {
            if (doc == null)
                return;
            Editor ed = doc.Editor;
            if (ed == null || m_watchedEditors.Contains(ed))
                return;
            m_watchedEditors.Add(ed);
            ed.PromptingForSelection += new PromptSelectionOptionsEventHandler(ed_PromptingForSelection);
            ed.PromptedForSelection += new PromptSelectionResultEventHandler(ed_PromptedForSelection);
            ed.PromptingForEntity += new PromptEntityOptionsEventHandler(ed_PromptingForEntity);
            ed.PromptedForEntity += new PromptEntityResultEventHandler(ed_PromptedForEntity);
        }

        private static void ed_PromptingForSelection(object sender, PromptSelectionOptionsEventArgs e)
        {
            m_selectionDepth++;
        }

        private static void ed_PromptedForSelection(object sender, PromptSelectionResultEventArgs e)
        {
            if (m_selectionDepth > 0)
                m_selectionDepth--;
        }

        private static void ed_PromptingForEntity(object sender, PromptEntityOptionsEventArgs e)
        {
            m_entSelDepth++;
        }

        private static void ed_PromptedForEntity(object sender, PromptEntityResultEventArgs e)
        {
            if (m_entSelDepth > 0)
                m_entSelDepth--;
        }

        /// <summary>
        /// Before recorded picks are replayed, shows the view they were made in (centre and height
        /// kept by the first selection point node), so the picks land on the same objects.
        /// </summary>
        public static void ZoomForSelect(INode node)
        {
            Document doc = curDoc();
            if (doc == null)
                return;
            SelectObjectsPointNode pointNode = node as SelectObjectsPointNode;
            if (pointNode == null)
                pointNode = FindChildNode<SelectObjectsPointNode>(node, true);
            if (pointNode == null || FuzzZero(pointNode.ViewHeight))
                return;
            using (ViewTableRecord view = doc.Editor.GetCurrentView())
            {
                if (FuzzEqual(view.Height, pointNode.ViewHeight) && view.CenterPoint.IsEqualTo(pointNode.ViewCenter))
                    return;
                // Keeps the window's proportions.
                double aspect = FuzzZero(view.Height) ? 1.0 : view.Width / view.Height;
                view.Height = pointNode.ViewHeight;
                view.Width = pointNode.ViewHeight * aspect;
                view.CenterPoint = pointNode.ViewCenter;
                doc.Editor.SetCurrentView(view);
            }
        }

        #endregion

        #region Numbers

        public static bool FuzzZero(double value)
        {
            return Math.Abs(value) < kFuzz;
        }

        public static bool FuzzEqual(double a, double b)
        {
            return FuzzZero(a - b);
        }

        #endregion

        /// <summary>
        /// Keeps a system variable's value at construction and writes it back on Dispose if it was
        /// changed meanwhile: using (new Util.SysVarHelper&lt;short&gt;("IPEMODE")) { ... }.
        /// </summary>
        internal class SysVarHelper<T> : IDisposable
        {
            private string m_name;
            private T m_value;

            public SysVarHelper(string name)
            {
                m_name = name;
                m_value = (T)Convert.ChangeType(Application.GetSystemVariable(name), typeof(T));
            }

            public T Value
            {
                get { return m_value; }
            }

            public void Dispose()
            {
                T current = (T)Convert.ChangeType(Application.GetSystemVariable(m_name), typeof(T));
                if (!object.Equals(current, m_value))
                    Application.SetSystemVariable(m_name, m_value);
            }
        }
    }
}
