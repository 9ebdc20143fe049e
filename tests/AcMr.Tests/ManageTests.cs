/*
 * Exercises the macro manager: renaming through a proxy, cloning, copying, saving under a new file
 * and removing. Each change is checked in four places together: the name list, the file on disk,
 * the command table and the registry command key. Further tests cover name validation and the most
 * recently used list with its events. The two helpers read one registry command value, giving null
 * when the key or value is missing. They also build a macro's path from the macro folder and the
 * manager's file extension.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Host;
using Autodesk.AutoCAD.MacroRecorder;
using Microsoft.Win32;
using Xunit;

namespace AcMr.Tests
{
    /// <summary>
    /// Managing macros through IMacroManager: the sorted list of names, creating, renaming,
    /// cloning, copying and removing macros with their files, commands and registry entries, the
    /// names a macro may take, and the most recently used list. Drawing in x from 20000.
    /// </summary>
    public class ManageTests
    {
        static string Registered(string name)
        {
            using (RegistryKey commands = Registry.CurrentUser.OpenSubKey(MacroManager.CommandKey))
                return commands == null ? null : commands.GetValue(name) as string;
        }

        static string File(string name)
        {
            return Path.Combine(Host.MacroFolder, name + MacroManager.MacroFileExt);
        }

        [Fact]
        public void Manage_CreateRenameCloneCopyAndRemoveKeepNamesFilesCommandsAndRegistryInStep()
        {
            var events = new List<string>();
            // Each event becomes "Id proxy-name original-name", with an empty middle part when
            // Proxy is null. The expected list at the end compares against these strings, so a
            // trailing space means no original name.
            MacroNameCollectionEventHandler heard = (sender, e) => events.Add(e.Id + " " + (e.Proxy == null ? "" : e.Proxy.Name) + " " + e.OriginalMacroName);
            Host.Macros.MacroCollectionModified += heard;
            try
            {
                string name = Host.Record("CIRCLE", "20000,0", "1");
                MacroProxy proxy = Host.Macros.GetProxy(name);

                // Setting Name on the proxy moves everything: the old file, command and registry
                // value go and the new ones exist. Two circles follow, one drawn while recording
                // and one by this play.
                proxy.Name = "T20Renamed";
                Assert.False(System.IO.File.Exists(File(name)));
                Assert.True(System.IO.File.Exists(File("T20Renamed")));
                Assert.Null(CommandLine.FindCommand(name));
                Assert.Null(Registered(name));
                Assert.Equal("T20Renamed", Registered("T20Renamed"));
                Host.Type("T20Renamed");
                Assert.Equal(2, Host.Entities.OfType<Circle>().Count(c => c.Center == new Point3d(20000, 0, 0)));

                // A clone gets a fresh name but stays out of the name list until SaveMacro with
                // Create registers it as a command.
                IMacroNode clone = Host.Macros.CloneMacro(Host.Macro("T20Renamed"));
                string cloneName = clone.Name;
                Assert.DoesNotContain(cloneName, Host.Macros.MacroNames);
                Assert.True(Host.Macros.SaveMacro(clone, SaveMacroFlag.Create));
                Assert.NotNull(CommandLine.FindCommand(cloneName));

                // A copy has no proxy. SaveMacroAs takes the name from the file name, so saving to
                // T20Copy both names and registers it T20Copy.
                IMacroNode copy = Host.Macros.CopyMacro(Host.Macro("T20Renamed"));
                Assert.Null(Host.Macros.GetProxy(copy));
                Host.Macros.SaveMacroAs(File("T20Copy"), copy);
                Assert.Equal("T20Copy", copy.Name);
                Assert.Equal("T20Copy", Registered("T20Copy"));
                // MacroNames must equal its own sorted order after these additions.
                Assert.Equal(Host.Macros.MacroNames.OrderBy(n => n).ToArray(), Host.Macros.MacroNames.ToArray());

                // The second argument decides the file: false leaves T20Copy on disk, true deletes
                // the clone's file. In both cases the name, command and registry value are
                // removed.
                Host.Macros.RemoveMacro("T20Copy", false);
                Assert.True(System.IO.File.Exists(File("T20Copy")));
                Host.Macros.RemoveMacro(cloneName, true);
                Assert.False(System.IO.File.Exists(File(cloneName)));
                foreach (string removed in new[] { "T20Copy", cloneName })
                {
                    Assert.DoesNotContain(removed, Host.Macros.MacroNames);
                    Assert.Null(CommandLine.FindCommand(removed));
                    Assert.Null(Registered(removed));
                }
                // A rename arrives as Modified with the new proxy name and the old name. Additions
                // and removals carry no original name.
                Assert.Equal(new[] { "Added " + name + " ", "Modified T20Renamed " + name, "Added " + cloneName + " ", "Added T20Copy ", "Removed T20Copy ", "Removed " + cloneName + " " },
                    events.ToArray());
            }
            finally
            {
                Host.Macros.MacroCollectionModified -= heard;
            }
        }

        [Fact]
        public void ValidateMacroName_EmptyBadCharactersTooLongInUseProtectedAndRecording()
        {
            // An open new macro makes its own name report InRecording. The finally block removes
            // it with false, so no file is deleted.
            IMacroNode recording = Host.Macros.CreateNewMacro();
            try
            {
                Assert.Equal(MacroNameStatus.Empty, Host.Macros.ValidateMacroName(""));
                Assert.Equal(MacroNameStatus.InvalidCharacters, Host.Macros.ValidateMacroName("T21 Name"));
                Assert.Equal(MacroNameStatus.InvalidCharacters, Host.Macros.ValidateMacroName("_T21"));
                // Thirty-one characters pass and thirty-two fail, so the limit is 31. A space or a
                // leading underscore is rejected.
                Assert.Equal(MacroNameStatus.OK, Host.Macros.ValidateMacroName(new string('T', 31)));
                Assert.Equal(MacroNameStatus.NameTooLong, Host.Macros.ValidateMacroName(new string('T', 32)));
                Assert.Equal(MacroNameStatus.MacroNameInUse, Host.Macros.ValidateMacroName("Harvested"));
                Assert.Equal(MacroNameStatus.ProtectedCommandName, Host.Macros.ValidateMacroName("LINE"));
                Assert.Equal(MacroNameStatus.InRecording, Host.Macros.ValidateMacroName(recording.Name));
            }
            finally
            {
                Host.Macros.RemoveMacro(recording.Name, false);
            }
        }

        [Fact]
        public void Mru_KeepsTheFourLastNewestFirstAndMovesAReplayedOneToTheFront()
        {
            var events = new List<string>();
            MacroMRUListEventHandler heard = (sender, e) => events.Add(e.Id + " " + e.MacroName);
            Host.Macros.MacroMRUListModified += heard;
            try
            {
                // Five names into a list of four: the oldest, T22a, drops out and is reported as
                // Removed, leaving the newest first.
                foreach (string name in new[] { "T22a", "T22b", "T22c", "T22d", "T22e" })
                    Host.Macros.AddToMRUList(name);
                Assert.Equal(new[] { "T22e", "T22d", "T22c", "T22b" }, Host.Macros.MRUList);

                // Adding a name already in the list moves it to the front instead of duplicating
                // it. The last event is ReIndexed for that name.
                Host.Macros.AddToMRUList("T22c");

                Assert.Equal(new[] { "T22c", "T22e", "T22d", "T22b" }, Host.Macros.MRUList);
                Assert.Contains("Removed T22a", events);
                Assert.Equal("ReIndexed T22c", events.Last());
            }
            finally
            {
                Host.Macros.MacroMRUListModified -= heard;
            }
        }

        [Fact]
        public void Rename_RekeysTheProxyAndRenamesTheMruEntryInPlace()
        {
            string name = Host.Record("CIRCLE", "23000,0", "1");
            Host.Type(name);
            MacroProxy proxy = Host.Macros.GetProxy(name);

            // The same proxy object is re-keyed under the new name. The MRU entry is renamed where
            // it stands, which is index 0 because of the play above.
            proxy.Name = "T23Renamed";

            Assert.Same(proxy, Host.Macros.GetProxy("T23Renamed"));
            Assert.Null(Host.Macros.GetProxy(name));
            Assert.Equal("T23Renamed", Host.Macro("T23Renamed").Name);
            Assert.Equal("T23Renamed", Host.Macros.MRUList[0]);
            Assert.DoesNotContain(name, Host.Macros.MRUList);
        }
    }
}
