// Stand-in for AutoCAD (the host program): Autodesk.AutoCAD.EditorInput types the macro recorder
// calls: the options and results of point, keyword, selection and nested-entity prompts, the
// prompt events' arguments, and selection sets.
using System;
using System.Collections;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.EditorInput
{
    public class PromptPointOptions : PromptOptions
    {
        public PromptPointOptions(string message) : base(message)
        {
        }
    }

    public class PromptPointResult : PromptResult
    {
        public PromptPointResult(PromptStatus status, Point3d value, string stringResult) : base(status, stringResult)
        {
            Value = value;
        }

        public Point3d Value { get; private set; }
    }

    /// <summary>The keywords a prompt accepts (global names) and the one Enter gives.</summary>
    public class KeywordCollection : IEnumerable
    {
        readonly List<string> keywords = new List<string>();

        public void Add(string globalName) { keywords.Add(globalName); }

        public string Default { get; set; }

        public IEnumerator GetEnumerator() { return keywords.GetEnumerator(); }

        /// <summary>The keyword the answer names (whole or its start, any case), or null.</summary>
        internal string Match(string answer)
        {
            if (string.IsNullOrEmpty(answer))
                return null;
            answer = answer.TrimStart('_');
            foreach (string keyword in keywords)
                if (keyword.StartsWith(answer, StringComparison.OrdinalIgnoreCase))
                    return keyword;
            return null;
        }
    }

    public class PromptKeywordOptions : PromptOptions
    {
        readonly KeywordCollection keywords = new KeywordCollection();

        public PromptKeywordOptions(string message) : base(message)
        {
        }

        public KeywordCollection Keywords { get { return keywords; } }

        /// <summary>The message (shown as given) and the keywords, separated by spaces.</summary>
        public void SetMessageAndKeywords(string messageAndKeywords, string globalKeywords)
        {
            // The message is kept as given, and the space-separated global names are added without
            // checking them against the bracketed keywords in the message. AutoCAD's
            // SetMessageAndKeywords throws when those two lists disagree.
            Message = messageAndKeywords;
            foreach (string keyword in globalKeywords.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries))
                keywords.Add(keyword);
        }
    }

    /// <summary>Picks one entity; with UseNonInteractivePickPoint the pick is at the given point, without asking.</summary>
    public class PromptNestedEntityOptions : PromptOptions
    {
        public PromptNestedEntityOptions(string message) : base(message)
        {
        }

        public bool AllowNone { get; set; }
        public bool UseNonInteractivePickPoint { get; set; }
        public Point3d NonInteractivePickPoint { get; set; }
    }

    public class PromptNestedEntityResult : PromptResult
    {
        public PromptNestedEntityResult(PromptStatus status, ObjectId objectId) : base(status, null)
        {
            ObjectId = objectId;
        }

        public ObjectId ObjectId { get; private set; }
    }

    public class PromptSelectionOptions
    {
        public bool AllowSubSelections { get; set; }
        public bool SingleOnly { get; set; }
    }

    /// <summary>A prompt for one entity ("Select object:").</summary>
    public class PromptEntityOptions : PromptOptions
    {
        public PromptEntityOptions(string message) : base(message)
        {
        }
    }

    public class PromptEntityResult : PromptResult
    {
        public PromptEntityResult(PromptStatus status, ObjectId objectId, Point3d pickedPoint) : base(status, null)
        {
            ObjectId = objectId;
            PickedPoint = pickedPoint;
        }

        public ObjectId ObjectId { get; private set; }
        public Point3d PickedPoint { get; private set; }
    }

    public class PromptSelectionResult
    {
        public PromptSelectionResult(PromptStatus status, SelectionSet value)
        {
            Status = status;
            Value = value;
        }

        public PromptStatus Status { get; private set; }
        public SelectionSet Value { get; private set; }
    }

    public delegate void PromptPointResultEventHandler(object sender, PromptPointResultEventArgs e);
    public delegate void PromptSelectionOptionsEventHandler(object sender, PromptSelectionOptionsEventArgs e);
    public delegate void PromptSelectionResultEventHandler(object sender, PromptSelectionResultEventArgs e);
    public delegate void PromptEntityOptionsEventHandler(object sender, PromptEntityOptionsEventArgs e);
    public delegate void PromptEntityResultEventHandler(object sender, PromptEntityResultEventArgs e);

    public class PromptEntityOptionsEventArgs : EventArgs
    {
        public PromptEntityOptionsEventArgs(PromptEntityOptions options)
        {
            Options = options;
        }

        public PromptEntityOptions Options { get; private set; }
    }

    public class PromptEntityResultEventArgs : EventArgs
    {
        public PromptEntityResultEventArgs(PromptEntityResult result)
        {
            Result = result;
        }

        public PromptEntityResult Result { get; private set; }
    }

    public class PromptPointResultEventArgs : EventArgs
    {
        public PromptPointResultEventArgs(PromptPointResult result)
        {
            Result = result;
        }

        public PromptPointResult Result { get; private set; }
    }

    public class PromptSelectionOptionsEventArgs : EventArgs
    {
        public PromptSelectionOptionsEventArgs(PromptSelectionOptions options)
        {
            Options = options;
        }

        public PromptSelectionOptions Options { get; private set; }
    }

    public class PromptSelectionResultEventArgs : EventArgs
    {
        public PromptSelectionResultEventArgs(PromptSelectionResult result)
        {
            Result = result;
        }

        public PromptSelectionResult Result { get; private set; }
    }

    /// <summary>How an object came into a selection.</summary>
    public enum SelectionMethod
    {
        Unavailable = 0,
        NonGraphical = 5,
        SubEntity = 6,
    }

    public class SelectedSubObject
    {
        public SelectedSubObject(FullSubentityPath path, SelectionMethod selectionMethod, IntPtr gsMarker)
        {
            FullSubentityPath = path;
            SelectionMethod = selectionMethod;
            GraphicsSystemMarkerPtr = gsMarker;
        }

        public FullSubentityPath FullSubentityPath { get; private set; }
        public SelectionMethod SelectionMethod { get; private set; }
        public IntPtr GraphicsSystemMarkerPtr { get; private set; }
    }

    public class SelectedObject
    {
        readonly SelectedSubObject[] subentities;

        public SelectedObject(ObjectId id, SelectionMethod selectionMethod, IntPtr gsMarker)
        {
            ObjectId = id;
            SelectionMethod = selectionMethod;
            GraphicsSystemMarkerPtr = gsMarker;
        }

        public SelectedObject(ObjectId id, SelectedSubObject[] subSelections)
            : this(id, SelectionMethod.SubEntity, IntPtr.Zero)
        {
            subentities = subSelections;
        }

        public ObjectId ObjectId { get; private set; }
        public SelectionMethod SelectionMethod { get; private set; }
        public IntPtr GraphicsSystemMarkerPtr { get; private set; }

        /// <summary>The subentities picked, null when the whole object was.</summary>
        public SelectedSubObject[] GetSubentities() { return subentities; }
    }

    /// <summary>Selected objects, in the order they were selected.</summary>
    public class SelectionSet : IEnumerable
    {
        readonly List<SelectedObject> objects;

        internal SelectionSet(IEnumerable<SelectedObject> objects)
        {
            this.objects = new List<SelectedObject>(objects);
        }

        public static SelectionSet FromObjectIds(ObjectId[] ids)
        {
            var list = new List<SelectedObject>();
            foreach (ObjectId id in ids)
                list.Add(new SelectedObject(id, SelectionMethod.NonGraphical, IntPtr.Zero));
            return new SelectionSet(list);
        }

        public int Count { get { return objects.Count; } }

        public ObjectId[] GetObjectIds()
        {
            return objects.ConvertAll(o => o.ObjectId).ToArray();
        }

        public IEnumerator GetEnumerator() { return objects.GetEnumerator(); }
    }
}
