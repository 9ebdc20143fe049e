/*
 * Records command sequences, inspects the node tree built for each macro and plays it back,
 * checking the transcript and the entities drawn. Host.Record returns the new macro's name, and
 * Host.Type feeds input and returns the transcript. Host.Macro gives the tree, whose top-level
 * children are command nodes holding their input nodes. Most counts expect two entities: one drawn
 * while recording and one drawn by playback. The helpers pick children of one type, read a
 * command-line node's data as a point, and count matching entities.
 */
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.Text;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Internal.PreviousInput;
using Autodesk.AutoCAD.MacroRecorder;
using Xunit;

namespace AcMr.Tests
{
    /// <summary>
    /// Recording commands with their input, playing a macro by its name, saving and loading it,
    /// and the rules of playback: relative points after a pause, selection, default values and
    /// failed steps. Each test works in a part of the drawing of its own (x from 1000 times its
    /// number).
    /// </summary>
    public class RecordPlayTests
    {
        static T[] Children<T>(INode node) where T : class
        {
            return node.Children.OfType<T>().ToArray();
        }

        static Point3d Point(INode node)
        {
            return (Point3d)((ICommandLineNode)node).Data;
        }

        static int Count<T>(System.Func<T, bool> where) where T : Entity
        {
            return Host.Entities.OfType<T>().Count(where);
        }

        [Fact]
        public void Record_CommandsWithPointsDistanceColourKeywordSelectionStringsEnterCancelAndLisp()
        {
            // One recording covers the input kinds: a relative point, Enter, a keyword, a distance
            // and a true colour. It also covers a pick and a window selection, a cancel (^C),
            // strings typed to DEFUN, and a call of the command DEFUN creates.
            string name = Host.Record(
                "LINE", "3000,0", "@10,0", "",
                "CIRCLE", "3000,20", "D", "4",
                "COLOR", "T", "10,20,30",
                "ERASE", "3005,0", "W", "2990,15", "3010,25", "",
                "LINE", "3000,40", "^C",
                "DEFUN", "T3RING", "CIRCLE 3000,50 3",
                "T3RING");

            INode[] commands = Host.Macro(name).Children.ToArray();
            Assert.Equal(new[] { "LINE", "CIRCLE", "COLOR", "ERASE", "LINE", "DEFUN", "T3RING" }, commands.Cast<ICommandNode>().Select(c => c.CommandNameDisplay));
            GetPointNode[] line = Children<GetPointNode>(commands[0]);
            Assert.Equal(new Point3d(3000, 0, 0), Point(line[0]));
            // The relative point is stored as its absolute result, 3000 + 10 = 3010. Relative is
            // set, so the display string shows @10,0 again.
            Assert.Equal(new Point3d(3010, 0, 0), Point(line[1]));
            Assert.True(line[1].Relative);
            Assert.Equal("@10,0", line[1].GetValueAsString(true));
            Assert.True(line[2].IsEnter);
            IGetInputNode[] circle = Children<IGetInputNode>(commands[1]);
            // Typing D is stored as a Keyword status with the full keyword Diameter, followed by a
            // distance node of 4.
            Assert.Equal(PromptStatus.Keyword, circle[1].ReturnStatus);
            Assert.Equal("Diameter", circle[1].Data);
            Assert.IsType<GetDistanceNode>(circle[2]);
            Assert.Equal(4.0, circle[2].Data);
            Assert.Equal(Color.FromRgb(10, 20, 30), Children<GetColorNode>(commands[2]).Single().Data);
            SelectObjectsNode selection = Children<SelectObjectsNode>(commands[3]).Single();
            SelectObjectsModeNode[] modes = Children<SelectObjectsModeNode>(selection);
            // Each selection mode becomes its own child node holding the points it used. The pick
            // holds its one point and the window holds both corners, the second being 3010,25.
            Assert.Equal("Box Pick Add Obj #: 1", modes[0].GetValueAsString(true));
            Assert.Equal(new Point3d(3005, 0, 0), Point(modes[0].Children[0]));
            Assert.Equal("Window Add Obj #: 2", modes[1].GetValueAsString(true));
            Assert.Equal(new Point3d(3010, 25, 0), Point(modes[1].Children[1]));
            Assert.True(((IGetInputNode)selection.Children.Last()).IsEnter);
            Assert.True(Children<GetPointNode>(commands[4]).Last().IsCancel);
            IGetInputNode[] strings = Children<IGetInputNode>(commands[5]);
            // DEFUN's name and body are both String-mode input. The call of T3RING is a
            // LispCommandNode with no children.
            Assert.Equal(new object[] { "T3RING", "CIRCLE 3000,50 3" }, strings.Select(i => i.Data));
            Assert.All(strings, i => Assert.Equal(InputModes.String, i.InputMode));
            Assert.IsType<LispCommandNode>(commands[6]);
            Assert.Empty(commands[6].Children);
        }

        [Fact]
        public void Record_MacroPlayedWhileRecordingBecomesANestedMacroThatPlaysBack()
        {
            string inner = Host.Record("CIRCLE", "4000,0", "1");

            // Playing the inner macro while recording nests it as a MacroCommandNode named with
            // the upper-cased inner name. That node holds the inner CIRCLE command.
            string outer = Host.Record(inner, "CIRCLE", "4000,10", "2");
            Host.Type(outer);

            INode[] steps = Host.Macro(outer).Children.ToArray();
            Assert.Equal("Action macro " + inner.ToUpperInvariant(), ((MacroCommandNode)steps[0]).Name);
            CommandNode nested = (CommandNode)steps[0].Children.Single();
            Assert.Equal("CIRCLE", nested.CommandNameGlobal);
            Assert.Equal(new Point3d(4000, 0, 0), Point(nested.Children[0]));
            Assert.Equal("CIRCLE", ((CommandNode)steps[1]).CommandNameGlobal);
            // There are three circles at 4000,0: the inner recording, its nested play during the
            // outer recording, and the outer's playback. The outer's own circle appears twice.
            Assert.Equal(3, Count<Circle>(c => c.Center == new Point3d(4000, 0, 0) && c.Radius == 1));
            Assert.Equal(2, Count<Circle>(c => c.Center == new Point3d(4000, 10, 0) && c.Radius == 2));
        }

        [Fact]
        public void Play_SendsTheRecordedCommandsAndInputAgainAndAddsTheMacroToTheMru()
        {
            // T5RING is defined before recording, so the macro holds only its call. In the
            // transcript the call follows a "Command: '_.$" line and draws at 5000,50.
            Host.Type("DEFUN", "T5RING", "CIRCLE 5000,50 3");
            string name = Host.Record("LINE", "5000,0", "@10,0", "", "CIRCLE", "5000,20", "2", "COLOR", "1", "T5RING", "COLOR", "BYLAYER");

            string transcript = Host.Type(name);

            // Commands are sent with the _. prefix, and the relative point comes back as absolute
            // 5010,0. The run ends with the playback-complete message.
            Host.AssertInOrder(transcript, "Command: " + name, "Command: _.LINE", "Specify first point: 5000,0", "Specify next point: 5010,0", "Specify next point: \n",
                "Command: _.CIRCLE", "Specify center point for circle: 5000,20", "2\n", "Command: _.COLOR", "<BYLAYER>: 1\n",
                "Command: '_.$", "Specify center point for circle: 5000,50", "Command: _.COLOR", "Action macro playback complete.");
            Assert.Equal(2, Count<Line>(l => l.StartPoint == new Point3d(5000, 0, 0) && l.EndPoint == new Point3d(5010, 0, 0)));
            Assert.Equal(2, Count<Circle>(c => c.Center == new Point3d(5000, 20, 0) && c.Radius == 2));
            // The ring is colour 1 because COLOR 1 is in effect when T5RING runs, both at
            // recording and at playback. COLOR BYLAYER resets it afterwards.
            Assert.Equal(2, Count<Circle>(c => c.Center == new Point3d(5000, 50, 0) && c.Color.ColorIndex == 1));
            Assert.Equal(name, Host.Macros.MRUList[0]);
        }

        [Fact]
        public void Save_WritesTheMacroFileThatLoadsAndPlaysAgain()
        {
            string name = Host.Record("CIRCLE", "6000,0", "1");
            string file = Path.Combine(Host.MacroFolder, name + ".actm");
            Assert.True(File.Exists(file));
            string copy = Path.Combine(Host.MacroFolder, "T6Copy.actm");
            // Loading the copied file registers a second macro under the file's name, T6Copy,
            // which can then be typed.
            File.Copy(file, copy);

            IMacroNode loaded = Host.Macros.LoadMacro(copy);
            Host.Type("T6Copy");

            CommandNode circle = (CommandNode)loaded.Children.Single();
            Assert.Equal("CIRCLE", circle.CommandNameGlobal);
            Assert.Equal(new Point3d(6000, 0, 0), Point(circle.Children[0]));
            Assert.Equal(2, Count<Circle>(c => c.Center == new Point3d(6000, 0, 0) && c.Radius == 1));
        }

        [Fact]
        public void Load_RefusesAFileThatHoldsATypeNoMacroHolds()
        {
            var stream = new MemoryStream();
            // A StringBuilder is a valid serialised object but not a node type, so BaseNode.Load
            // must throw SerializationException instead of returning it.
            new BinaryFormatter().Serialize(stream, new StringBuilder("T6"));
            stream.Position = 0;

            Assert.Throws<SerializationException>(() => BaseNode.Load(stream));
        }

        [Fact]
        public void Pause_AsksTheUserForTheInputAndTheRelativePointsFollowIt()
        {
            // REQUEST makes the first point paused. On playback the typed 7200,50 replaces it, and
            // the recorded @10,0 is applied to that, giving 7210,50.
            string name = Host.Record("REQUEST", "LINE", "7000,0", "@10,0", "");
            Assert.True(Children<GetPointNode>(Host.Macro(name).Children[0])[0].Paused);

            string transcript = Host.Type(name, "7200,50");

            Host.AssertInOrder(transcript, "Specify first point: 7200,50", "Specify next point: 7210,50");
            Assert.Equal(1, Count<Line>(l => l.StartPoint == new Point3d(7200, 50, 0) && l.EndPoint == new Point3d(7210, 50, 0)));
        }

        [Fact]
        public void Pause_ABasePointNotPausedSuppliesItsRecordedPoint()
        {
            string name = Host.Record("ACMRBASEPOINT", "7500,5");
            IPausable basePoint = Host.Macro(name).Children.OfType<GetBasePointNode>().Single();
            // With Paused cleared, playback supplies the recorded 7500,5 without prompting. The
            // LINE typed before leaves LASTPOINT at 7510,50, so the assertion sees the macro's
            // point.
            basePoint.Paused = false;
            Host.Type("LINE", "7500,50", "7510,50", "");

            Host.Type(name);

            Assert.Equal(new Point3d(7500, 5, 0), Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("LASTPOINT"));
        }

        [Fact]
        public void Selection_ReplaysPicksAndWindowsAtTheirPointsAndPickfirstWithTheSetAtPlayback()
        {
            string[] lines = { "LINE", "8000,0", "8010,0", "", "LINE", "8000,5", "8010,5", "" };
            Host.Type(lines);
            Host.Type("CIRCLE", "8050,0", "1", "CIRCLE", "8060,0", "1");
            string picks = Host.Record("ERASE", "8005,0", "W", "7995,4", "8015,6", "");
            // Picking 8050,1 before ERASE makes a pickfirst selection. On playback the set picked
            // beforehand (8060,1) is erased, not the recorded one.
            string pickfirst = Host.Record("8050,1", "ERASE");
            Assert.True(Children<SelectObjectsNode>(Host.Macro(pickfirst).Children[0]).Single().UsedPickfirstAtRecordTime);
            // The lines were erased while recording. Drawing them again gives the replayed pick
            // and window something to find at the recorded points.
            Host.Type(lines);

            Host.Type(picks, "8060,1", pickfirst);

            Assert.Equal(0, Count<Line>(l => l.StartPoint.X == 8000));
            Assert.Equal(0, Count<Circle>(c => c.Center.Y == 0 && (c.Center.X == 8050 || c.Center.X == 8060)));
        }

        [Fact]
        public void DefaultValue_EnterRecordedOnADefaultConvertsToThatValue()
        {
            Host.Type("CIRCLE", "9000,0", "2");
            // Enter accepts the default radius 2 left by the previous circle. Converting the node
            // fixes that value, so setting CIRCLERAD to 5 does not change the played radius.
            string name = Host.Record("CIRCLE", "9000,10", "");
            GetDistanceNode radius = Children<GetDistanceNode>(Host.Macro(name).Children[0]).Single();
            Assert.True(radius.IsEnter);
            Assert.Equal(2.0, radius.DefaultValue);

            Assert.True(radius.ConvertToDefaultValueNode());
            Host.Type("CIRCLERAD", "5", name);

            Assert.Equal(2, Count<Circle>(c => c.Center == new Point3d(9000, 10, 0) && c.Radius == 2));
        }

        [Fact]
        public void DefaultValue_AStringDefaultOfANodeWithoutKeywordsConvertsToo()
        {
            // The default is read from the angle brackets in the prompt, T9b, and replaces the
            // recorded T9.
            var input = new GetInputNode("T9", InputModes.String, PromptStatus.OK) { Prompt = "Enter name <T9b>: " };

            Assert.True(input.ConvertToDefaultValueNode());
            Assert.Equal("T9b", input.Data);
        }

        [Fact]
        public void Failure_AStepThatFindsNothingStopsThePlaybackAndIsReported()
        {
            Host.Type("LINE", "10000,0", "10010,0", "");
            string name = Host.Record("ERASE", "10005,0", "");

            // The line was erased while recording, so the replayed pick finds nothing. Playback is
            // cancelled and reported as failed, the macro stays off the MRU list, and the LINE
            // typed after it still runs.
            string transcript = Host.Type(name, "LINE", "10000,20", "10010,20", "");

            Host.AssertInOrder(transcript, "Command: _.ERASE", "Select objects: 10005,0", "0 found", "*Cancel*", "Command " + name.ToUpperInvariant() + " failed:", "Command: LINE");
            Assert.DoesNotContain("playback complete", transcript);
            Assert.DoesNotContain(name, Host.Macros.MRUList);
            Assert.Equal(1, Count<Line>(l => l.StartPoint == new Point3d(10000, 20, 0)));
        }

        [Fact]
        public void Failure_AnExceptionDuringPlaybackStillEndsThePlayback()
        {
            string name = Host.Record("CIRCLE", "11000,0", "1");
            // Throwing at BeforeInvoked ends playback by an exception. The proxy must not be left
            // in the ePlayback state.
            NodeModifiedEventHandler failing = (sender, e) => { if (e.Id == NodeModifiedEventArgs.EventId.BeforeInvoked) throw new System.InvalidOperationException("T11"); };
            RecorderServices.Instance().NodeModified += failing;
            try
            {
                Host.Type(name);
            }
            finally
            {
                RecorderServices.Instance().NodeModified -= failing;
            }

            Assert.NotEqual(MacroProxy.StatusFlag.ePlayback, Host.Macros.GetProxy(name).Status);
        }
    }
}
