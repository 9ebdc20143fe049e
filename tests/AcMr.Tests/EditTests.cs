/*
 * Tests that edit a recorded macro through its nodes, then play it back in the one drawing every
 * test shares. The first test records five commands and changes a point, several inputs, the
 * selection switches and the macro options while a NodeModified listener collects each modified
 * node. It then drops the ERASE step, saves with the Edit flag and checks what playback draws. The
 * second checks how a new point shifts the later points and how an @ value stays relative.
 */
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.MacroRecorder;
using Xunit;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace AcMr.Tests
{
    /// <summary>
    /// Editing a recorded macro: new values for its input nodes, its switches and its options,
    /// each heard by the recorder services (NodeModified); the edited macro plays the new values.
    /// Drawing in x from 24000.
    /// </summary>
    public class EditTests
    {
        [Fact]
        public void Edit_ValuesSwitchesAndOptionsReachTheServicesAndThePlayback()
        {
            // Draws the line that the recorded ERASE picks at 24005,60, so that step has an object
            // to select.
            Host.Type("LINE", "24000,60", "24010,60", "");
            string name = Host.Record("LINE", "24000,20", "@10,0", "", "COLOR", "1", "CIRCLE", "24000,40", "3", "CIRCLERAD", "2", "ERASE", "24005,60", "");
            IMacroNode macro = Host.Macro(name);
            INode[] steps = macro.Children.ToArray();
            var heard = new List<INode>();
            NodeModifiedEventHandler listener = (sender, e) => { if (e.Id == NodeModifiedEventArgs.EventId.Modified) heard.Add(e.Node); };
            RecorderServices.Instance().NodeModified += listener;
            try
            {
                // Steps follow the recorded commands LINE, COLOR, CIRCLE, CIRCLERAD, ERASE; the
                // circle's radius is its second input, after the centre.
                IGetPointNode start = (IGetPointNode)steps[0].Children[0];
                IGetInputNode colour = (IGetInputNode)steps[1].Children[0];
                IGetInputNode radius = (IGetInputNode)steps[2].Children[1];
                IGetInputNode value = (IGetInputNode)steps[3].Children[0];
                ISelectObjectsNode selection = (ISelectObjectsNode)steps[4].Children[0];

                start.SetValue("24100,20");
                radius.SetValue("5");
                colour.SetValue("3");
                value.SetValue("7");
                selection.UsePlaybackPickfirst = true;
                selection.UseInferredSelection = false;
                macro.MacroDescription = "T24 edited";
                macro.RestoreViewAtInput = false;
                macro.RestoreViewAfterPlayback = true;

                foreach (INode node in new INode[] { start, radius, colour, value })
                    Assert.Contains(node, heard);
                // Each of the two switch settings and the three macro options is heard once.
                Assert.Equal(2, heard.Count(n => n == selection));
                Assert.Equal(3, heard.Count(n => n == macro));
                Assert.True(selection.UsePlaybackPickfirst);
                Assert.False(selection.UseInferredSelection);
            }
            finally
            {
                RecorderServices.Instance().NodeModified -= listener;
            }
            // Drops the ERASE step before saving, so the edited macro plays only the first four
            // steps.
            macro.Children.RemoveAt(4);
            Assert.True(Host.Macros.SaveMacro(macro, SaveMacroFlag.Edit));

            // COLOR BYLAYER puts back the current colour, which the played COLOR step leaves at 3.
            Host.Type(name, "COLOR", "BYLAYER");

            Assert.Single(Host.Entities.OfType<Line>().Where(l => l.StartPoint == new Point3d(24100, 20, 0) && l.EndPoint == new Point3d(24110, 20, 0)));
            // Moving the start by 100 in x moves the later centre along too: 24000,40 becomes
            // 24100,40.
            Assert.Single(Host.Entities.OfType<Circle>().Where(c => c.Center == new Point3d(24100, 40, 0) && c.Radius == 5 && c.Color.ColorIndex == 3));
            Assert.Equal(7.0, Application.GetSystemVariable("CIRCLERAD"));
        }

        [Fact]
        public void SetValue_APointMovesTheLaterPointsAlongAndAnAtPointIsRelativeToTheOneBefore()
        {
            string name = Host.Record("LINE", "25000,0", "25010,0", "25010,10", "");
            GetPointNode[] points = Host.Macro(name).Children[0].Children.OfType<GetPointNode>().ToArray();

            points[0].SetValue("25000,5");
            points[2].SetValue("@0,20");

            // The start moved by 0,5, so 25010,0 becomes 25010,5; @0,20 counts from that point,
            // giving 25010,25.
            Assert.Equal(new Point3d(25010, 5, 0), points[1].Data);
            Assert.Equal(new Point3d(25010, 25, 0), points[2].Data);
            Assert.True(points[2].Relative);
            Assert.Equal("@0,20", points[2].GetValueAsString(true));
            points[2].Relative = false;
            Assert.Equal("25010,25", points[2].GetValueAsString(true));
        }
    }
}
