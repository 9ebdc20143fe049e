/*
 * Records actions that come from sources other than typed input. These are system variables,
 * layout control, zoom, viewports and UCS, in-place text, tool palette drops and the property
 * palette. Each test checks the node kinds recorded, puts the drawing back and plays the macro
 * again. Other tests cover the view delta arithmetic, the select, reselect and base point
 * commands, and the recorder services: event source types, flags, error handling and document
 * events. State changed on the host is undone in finally blocks.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Host;
using Autodesk.AutoCAD.MacroRecorder;
using Xunit;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace AcMr.Tests
{
    /// <summary>
    /// The recorder's other event sources (system variables, layouts, views and viewports, UCS,
    /// in-place text, the tool and property palettes), its selection and base point commands, and
    /// its services. Drawing in x from 26000; the view, UCS, layouts and viewports are put back.
    /// </summary>
    public class SourcesTests
    {
        /// <summary>
        /// Read afresh on each access, so it always gives the editor of whichever document is
        /// active at that moment.
        /// </summary>
        static Editor Editor
        {
            get { return Application.DocumentManager.MdiActiveDocument.Editor; }
        }

        [Fact]
        public void Sources_SysvarsLayoutsViewViewportAndUcsAreRecordedAndPlayedBack()
        {
            ViewTableRecord view = Editor.GetCurrentView();
            // Typed before playback and again in finally: deletes the test layout, sets PICKADD to
            // 2, returns to one viewport and sets the world UCS.
            string[] putBack = { "LAYOUT", "D", "T26Sheet", "PICKADD", "2", "VPORTS", "1", "UCS", "W" };
            try
            {
                string name = Host.Record("LAYOUT_CONTROL", "N", "T26Sheet", "LAYOUT_CONTROL", "S", "T26Sheet", "LAYOUT_CONTROL", "C", "T26Sheet", "T26Copy",
                    "LAYOUT_CONTROL", "R", "T26Copy", "T26Plan", "LAYOUT_CONTROL", "D", "T26Plan", "PICKADD", "1",
                    "ZOOM", "W", "26000,0", "26020,20", "VPORTS", "2", "^R", "UCS", "26000,0", "");
                INode[] steps = Host.Macro(name).Children.ToArray();
                // Each LAYOUT_CONTROL call records one layout event node, in order. The switch
                // also shows as a CTAB system variable node carrying the layout name. CTAB and
                // PICKADD are the only system variable nodes at the top level or one level down.
                Assert.Equal(new[] { LayoutEventType.Created, LayoutEventType.Switched, LayoutEventType.Copied, LayoutEventType.Renamed, LayoutEventType.Removed },
                    steps.OfType<ILayoutEventNode>().Select(l => l.EventType).ToArray());
                Assert.Equal("T26Sheet", ((ISysvarNode)steps[2]).Value);
                Assert.Equal(new[] { "CTAB", "PICKADD" }, steps.Concat(steps.SelectMany(s => s.Children)).OfType<ISysvarNode>().Select(s => s.Name).ToArray());
                // The zoom step holds one view node, the viewport change is a step of its own, and
                // the UCS command ends with a UCS node.
                Assert.Single(steps[7].Children.OfType<ViewNode>());
                Assert.IsType<ViewportChangeNode>(steps[9]);
                Assert.IsType<UcsNode>(steps[10].Children.Last());
                Host.Type(putBack);
                Editor.SetCurrentView(view);

                Host.Type(name);

                // After playback the copied and renamed layouts are gone and T26Sheet exists,
                // found case-insensitively, and is current. The zoom window from 26000,0 to
                // 26020,20 gives centre 26010,10 and height 20.
                Assert.Equal("T26Sheet", ViewCommands.FindLayout("t26sheet"));
                Assert.Null(ViewCommands.FindLayout("T26Copy") ?? ViewCommands.FindLayout("T26Plan"));
                Assert.Equal("T26Sheet", Application.GetSystemVariable("CTAB"));
                Assert.Equal((short)1, Application.GetSystemVariable("PICKADD"));
                Assert.Equal(new Point2d(26010, 10), Editor.GetCurrentView().CenterPoint);
                Assert.Equal(20.0, Editor.GetCurrentView().Height);
                Assert.Equal((short)3, Application.GetSystemVariable("CVPORT"));
                Assert.Equal(new Point3d(26000, 0, 0), Application.GetSystemVariable("UCSORG"));
            }
            finally
            {
                Host.Type(putBack);
                Editor.SetCurrentView(view);
            }
        }

        [Fact]
        public void ViewDelta_TwoFlipsOfAFlagChainedLeaveItAsItWas()
        {
            var off = new SerializableSlimView(new ViewTableRecord());
            var on = new SerializableSlimView(new ViewTableRecord { PerspectiveEnabled = true });

            // A delta is the difference of two views. Adding on minus off and then off minus on
            // flips PerspectiveEnabled twice, so a view that starts off must end off.
            SerializableSlimView view = new SerializableSlimView(new ViewTableRecord()) + ((on - off) + (off - on));

            Assert.False(view.PerspectiveEnabled);
        }

        [Fact]
        public void Sources_InPlaceTextAndToolPaletteDropsAreRecordedAndPlayedBack()
        {
            // MTEXT and TEXT record their typed text as in-place edit nodes. Each tool palette
            // drop becomes a top-level item node named after the tool.
            string name = Host.Record("MTEXT", "27000,0", "27010,5", "T27 note", "TEXT", "27000,10", "T27 line",
                "TOOLPALETTES", "Circle", "27000,20", "TOOLPALETTES", "Note", "27000,30");
            INode[] steps = Host.Macro(name).Children.ToArray();
            Assert.Equal("T27 note", steps[0].Children.OfType<IInPlaceEditNode>().Single().InPlaceEditString);
            Assert.Equal("T27 line", steps[1].Children.OfType<IInPlaceEditNode>().Single().InPlaceEditString);
            Assert.Equal(new[] { "Circle", "Note" }, steps.Skip(2).Cast<IToolPaletteItemNode>().Select(t => t.Name).ToArray());

            Host.Type(name);

            Assert.Equal(2, Host.Entities.OfType<MText>().Count(m => m.Location == new Point3d(27000, 0, 0) && m.Contents == "T27 note"));
            Assert.Equal(2, Host.Entities.OfType<DBText>().Count(t => t.Position == new Point3d(27000, 10, 0) && t.TextString == "T27 line"));
            Assert.Equal(2, Host.Entities.OfType<Circle>().Count(c => c.Center == new Point3d(27000, 20, 0)));
            // The Note tool's text is expected as NOTE at its drop point, once from recording and
            // once from playback.
            Assert.Equal(2, Host.Entities.OfType<MText>().Count(m => m.Location == new Point3d(27000, 30, 0) && m.Contents == "NOTE"));
        }

        [Fact]
        public void InPlaceText_TheTextStyleIsSavedWithTheMacro()
        {
            string name = Host.Record("MTEXT", "27500,0", "27510,5", "T27 style", "TEXT", "27500,10", "T27 style");

            // Reading the saved file back shows that each in-place edit node stores the Standard
            // text style.
            using (FileStream file = File.OpenRead(Path.Combine(Host.MacroFolder, name + MacroManager.MacroFileExt)))
                Assert.Equal(new[] { "Standard", "Standard" }, BaseNode.Load(file).Children.Select(c => c.Children.OfType<InPlaceEditNode>().Single().StyleName));
        }

        [Fact]
        public void PropertyPalette_SetsTheValueAndOpensAPaletteStepButItsComPropertyNodeFailsUnderMono()
        {
            Host.Type("MTEXT", "28000,0", "28010,5", "T28", "28000,0");

            // The PROPERTIES step sets the height to 4. The transcript is expected to show a
            // propertyChanged handler failing on an invalid property identifier.
            string transcript = Host.Type("RECORD", "PROPERTIES", "MText", "TextHeight", "4", "STOP");

            Host.AssertInOrder(transcript, "Object type [All/MText] <All>: MText", "TextHeight set to 4.",
                "A handler of propertyChanged failed: System.ArgumentException: Invalid property identifier");
            Assert.Equal(4.0, Host.Entities.OfType<MText>().Single(m => m.Contents == "T28").TextHeight);
            // Clearing the implied selection keeps a pickfirst set from carrying over into later
            // tests.
            Editor.SetImpliedSelection((ObjectId[])null);
            // The recording begun by RECORD is read from the document's recorder root node. It
            // holds one property palette node with no children.
            IMacroNode macro = (IMacroNode)RecorderServices.Instance().GetDocumentData().MacroRecorder.RootNode;
            Assert.IsAssignableFrom<IPropertyPaletteNode>(macro.Children.Single());
            Assert.Empty(macro.Children[0].Children);
        }

        [Fact]
        public void SelectCommands_SelectSetsPickfirstReselectReplacesTheNodeAndSavesBasePointSetsLastpoint()
        {
            Host.Type("LINE", "29000,0", "29010,0", "", "LINE", "29000,5", "29010,5", "");
            // ACMRSELECT picks the line at y 0 and ERASE uses it as pickfirst. Setting
            // ReselectNode lets ACMRRESELECT replace that selection with a pick at 29005,5 and
            // save the macro.
            string name = Host.Record("ACMRSELECT", "29005,0", "", "ERASE");
            Commands.ReselectNode = (ISelectObjectsNode)Host.Macro(name).Children[0];

            Host.Type("ACMRRESELECT", "29005,5", "");

            // ReselectNode is cleared once used, and the file on disk now holds the new point.
            Assert.Null(Commands.ReselectNode);
            using (FileStream file = File.OpenRead(Path.Combine(Host.MacroFolder, name + MacroManager.MacroFileExt)))
            {
                INode saved = BaseNode.Load(file).Children[0];
                Assert.IsAssignableFrom<IPickfirstNode>(saved);
                Assert.Equal(new Point3d(29005, 5, 0), ((ICommandLineNode)saved.Children[0].Children[0]).Data);
            }
            // Playing the macro erases the other line, then ACMRBASEPOINT sets LASTPOINT to the
            // point typed after it.
            Host.Type(name, "ACMRBASEPOINT", "29003,4");
            Assert.Empty(Host.Entities.OfType<Line>().Where(l => l.StartPoint.X == 29000));
            Assert.Equal(new Point3d(29003, 4, 0), Application.GetSystemVariable("LASTPOINT"));
        }

        [Fact]
        public void Services_AHandlerLeftOnOneRecordEventKeepsTheSourcesHookedForTheNextRecording()
        {
            IEventSourceManager sources = RecorderServices.Instance().GetDocumentData().EventSourceManager;
            RecordEventHandler listener = (sender, e) => { };
            // A test listener stays on RecordItem across two recordings. The second recording must
            // still capture exactly its one CIRCLE.
            sources.RecordItem += listener;
            try
            {
                Host.Record("CIRCLE", "31000,0", "1");
                string name = Host.Record("CIRCLE", "31000,10", "1");

                Assert.Single(Host.Macro(name).Children);
            }
            finally
            {
                sources.RecordItem -= listener;
            }
        }

        /// <summary>A node of the caller's own, not a BaseNode.</summary>
        class PlainNode : INode
        {
            /// <summary>
            /// Every member is a fixed stub, and the class does not derive from BaseNode.
            /// </summary>
            public event NodeModifiedEventHandler NodeModified { add { } remove { } }
            public INode Parent { get { return null; } }
            public IList<INode> Children { get { return new List<INode>(); } }
            public string NodeId { get { return "T32"; } }
            public bool Visible { get { return true; } }
        }

        [Fact]
        public void Services_ANodeModifiedEventOfANodeThatIsNoBaseNodeIsPassedOverWhileRecording()
        {
            var services = (RecorderServices)RecorderServices.Instance();
            Host.Type("RECORD");
            // While a recording runs, an extra source type is added and NodeModified is fired for
            // a PlainNode. The test only requires that this completes without throwing.
            services.EventSourceTypes.Add(typeof(MacroCommandInputEventSource));
            try
            {
                var node = new PlainNode();
                services.FireNodeModified(node, new NodeModifiedEventArgs(node, NodeModifiedEventArgs.EventId.SilentInvoke));
            }
            finally
            {
                services.EventSourceTypes.Remove(typeof(MacroCommandInputEventSource));
                Host.Type("STOP");
            }
        }

        /// <summary>An event source that counts how often the recorder turns it on.</summary>
        public class CountingSource : EventSource
        {
            /// <summary>
            /// Static, so the count is shared by every instance the recorder makes from the type.
            /// It is reset to 0 before use.
            /// </summary>
            internal static int Enabled;

            public override void EnableLowLevelMonitor() { Enabled++; }

            public override void DisableLowLevelMonitor() { }
        }

        /// <summary>
        /// An error handler that reports Skippable and answers Continue from HandleIt. The
        /// write-only setters discard their values.
        /// </summary>
        class SkippableError : IErrorHandler
        {
            public string Description { get; set; }
            public ErrorType Severity { get; set; }
            public bool CanRequestUserAssistance { get; set; }
            public InvokeStatus ReturnStatus { get; set; }
            public int RequestUserAssistence { get; set; }
            public bool ShowCmdLineHistory { set { } }
            public bool BatchMacroProcessing { set { } }
            public InvokeStatus HandleIt(bool bfromOPM) { return InvokeStatus.Continue; }
        }

        [Fact]
        public void Services_EventSourceTypesFlagsErrorsAndDocumentEvents()
        {
            IRecorderServices services = RecorderServices.Instance();
            IDocumentData data = services.GetDocumentData();
            var documents = new List<string>();
            CurrentDocumentChangedEventHandler heard = (sender, e) => documents.Add(e.Id + " " + e.docData.Doc.Name);
            services.CurrentDocumentChanged += heard;
            try
            {
                CountingSource.Enabled = 0;
                services.EventSourceTypes.Add(typeof(CountingSource));
                Host.Record("CIRCLE", "30000,0", "1");
                // One recording turns the added source on exactly once. Removing the type also
                // drops its instance from the document's source manager.
                Assert.Equal(1, CountingSource.Enabled);
                services.EventSourceTypes.Remove(typeof(CountingSource));
                Assert.DoesNotContain(data.EventSourceManager, s => s is CountingSource);

                services.RecorderFlags = RecorderFlags.DisableRecording;
                IMacroNode macro = services.Macros.CreateNewMacro();
                // With DisableRecording set, starting a recording throws
                // InvalidOperationException. The flags return to EnableAll here and again in
                // finally.
                Assert.Throws<InvalidOperationException>(() => data.MacroRecorder.StartRecording(macro));
                services.Macros.RemoveMacro(macro.Name, false);
                services.RecorderFlags = RecorderFlags.EnableAll;

                // A null error and an Error-severity error both give Cancel, while the skippable
                // handler gives Continue.
                Assert.Equal(InvokeStatus.Cancel, services.HandleError(null, false));
                Assert.Equal(InvokeStatus.Cancel, services.HandleError(new ErrorManager(ErrorType.Error, "T30"), false));
                Assert.Equal(InvokeStatus.Continue, services.HandleError(new SkippableError { Severity = ErrorType.Skippable }, false));

                Host.Type("NEW", "CLOSE");
                // NEW then CLOSE reports opened, switched, closing and switched back, and the
                // first document keeps the same data object.
                Assert.Equal(new[] { "Opened Drawing2.dwg", "Switched Drawing2.dwg", "Closing Drawing2.dwg", "Switched Drawing1.dwg" }, documents);
                Assert.Same(data, services.GetDocumentData());
            }
            finally
            {
                services.CurrentDocumentChanged -= heard;
                services.RecorderFlags = RecorderFlags.EnableAll;
            }
        }
    }
}
