/*
 * Checks what loading the recorder registers and what unloading it writes back. The first test
 * reads the macro names and the command table as they are after load. The second records and plays
 * a macro, then deletes the recorder's registry root. It then calls Terminate and reads the
 * description, the command and the MRU keys back.
 */
using Autodesk.AutoCAD.Host;
using Autodesk.AutoCAD.MacroRecorder;
using Autodesk.AutoCAD.Runtime;
using Microsoft.Win32;
using Xunit;

namespace AcMr.Tests
{
    /// <summary>Loading (Initialize) and unloading (Terminate) the recorder in the host.</summary>
    public class LoadTests
    {
        [Fact]
        public void Initialize_RegistersTheValidMacroFilesAndRejectsInvalidNames()
        {
            // Harvested is a valid macro file and is registered as an ActionMacro command. A name
            // starting with a hyphen is rejected, and so is LINE, which keeps its own command
            // group. The load transcript counts two rejected files.
            Assert.Contains("Harvested", Host.Macros.MacroNames);
            Assert.Equal(CommandFlags.ActionMacro, CommandLine.FindCommand("Harvested").Flags & CommandFlags.ActionMacro);
            Assert.DoesNotContain("-Bad", Host.Macros.MacroNames);
            Assert.Null(CommandLine.FindCommand("-Bad"));
            Assert.DoesNotContain("LINE", Host.Macros.MacroNames);
            Assert.Equal("ACAD_MAIN", CommandLine.FindCommand("LINE").GroupName);
            Assert.Contains("2 action macro file(s) could not be loaded", Host.LoadTranscript);
        }

        [Fact]
        public void Terminate_WritesTheRegistryEntryWithCommandsAndMru()
        {
            string name = Host.Record("LINE", "1100,0", "1110,0", "");
            Host.Type(name);
            // Deleting the root first (false: no error if it is absent) shows that the keys read
            // below are written by Terminate itself.
            Registry.CurrentUser.DeleteSubKeyTree(MacroManager.RegRoot, false);

            ((IExtensionApplication)new ThisApplication()).Terminate();

            using (RegistryKey root = Registry.CurrentUser.OpenSubKey(MacroManager.RegRoot))
                Assert.Equal("AutoCAD Action Commands", root.GetValue("DESCRIPTION"));
            using (RegistryKey commands = Registry.CurrentUser.OpenSubKey(MacroManager.CommandKey))
            {
                Assert.Equal(name, commands.GetValue(name));
                Assert.Equal("Harvested", commands.GetValue("Harvested"));
            }
            using (RegistryKey mru = Registry.CurrentUser.OpenSubKey(MacroManager.MRUKey))
                Assert.Equal(name, mru.GetValue(name));
        }
    }
}
