using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Host;
using Autodesk.AutoCAD.MacroRecorder;
using Xunit;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace AcMr.Tests
{
    /// <summary>
    /// Plays the host program (acad.exe) for the recorder's tests, once per test run: its user
    /// files and registry in a temporary folder, one drawing, the built-in commands, then AcMr.dll
    /// and the example plug-in (RECORD, REQUEST, STOP) loaded as NETLOAD does, and lines typed at
    /// its command line. Before the load, ACTRECPATH holds three macro files: Harvested.actm, and
    /// -Bad.actm and LINE.actm, whose names cannot be commands.
    /// </summary>
    internal static class Host
    {
        internal static readonly string Home = Path.Combine(Path.GetTempPath(), "AcMr.Tests-" + Guid.NewGuid().ToString("N"));

        /// <summary>What the command line showed while the plug-ins loaded.</summary>
        internal static readonly string LoadTranscript;

        static Host()
        {
            // ACTRECPATH lies under the application data folder; Mono keeps HKEY_CURRENT_USER under
            // the home folder it read at its start, so the registry is moved to the run's folder too.
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Home, ".config"));
            FieldInfo userStore = typeof(Microsoft.Win32.Registry).Assembly.GetType("Microsoft.Win32.KeyHandler")
                ?.GetField("user_store", BindingFlags.NonPublic | BindingFlags.Static);
            if (userStore != null)
                userStore.SetValue(null, Path.Combine(Home, ".mono/registry"));
            string folder = (string)Application.GetSystemVariable("ACTRECPATH");
            Directory.CreateDirectory(folder);
            foreach (string name in new[] { "Harvested", "-Bad", "LINE" })
                File.WriteAllText(Path.Combine(folder, name + ".actm"), "");
            Application.DocumentManager.Add("Drawing1.dwg");
            CommandLine.AddBuiltInCommands();
            string here = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            LoadTranscript = Capture(() =>
            {
                Program.Load(Path.Combine(here, "AcMr.dll"));
                Program.Load(Path.Combine(here, "RecorderExample.dll"));
            });
        }

        internal static IMacroManager Macros
        {
            get { return RecorderServices.Instance().Macros; }
        }

        /// <summary>The folder macros are saved in (ACTRECPATH).</summary>
        internal static string MacroFolder
        {
            get { return (string)Application.GetSystemVariable("ACTRECPATH"); }
        }

        /// <summary>Types the lines at the command line until they run out; returns what it showed.</summary>
        internal static string Type(params string[] lines)
        {
            return Capture(() =>
            {
                Console.SetIn(new StringReader(string.Join("\n", lines) + "\n"));
                CommandLine.Run();
            });
        }

        static string Capture(Action action)
        {
            var output = new StringWriter();
            TextReader savedIn = Console.In;
            TextWriter savedOut = Console.Out;
            Console.SetOut(output);
            try
            {
                action();
            }
            finally
            {
                Console.SetIn(savedIn);
                Console.SetOut(savedOut);
            }
            return output.ToString();
        }

        /// <summary>Records the lines between RECORD and STOP into a new macro, which STOP saves; returns its name.</summary>
        internal static string Record(params string[] lines)
        {
            string transcript = Type(new[] { "RECORD" }.Concat(lines).Concat(new[] { "STOP" }).ToArray());
            Match recording = Regex.Match(transcript, @"Recording (\w+)\.");
            Assert.True(recording.Success, transcript);
            Assert.Contains("Saved " + recording.Groups[1].Value + " to ", transcript);
            return recording.Groups[1].Value;
        }

        internal static IMacroNode Macro(string name)
        {
            return Macros.GetMacro(name, true);
        }

        /// <summary>The drawing's entities that are not erased.</summary>
        internal static List<Entity> Entities
        {
            get { return Application.DocumentManager.MdiActiveDocument.Database.Entities.Where(e => !e.IsErased).ToList(); }
        }

        /// <summary>Asserts that the parts stand in the transcript in this order.</summary>
        internal static void AssertInOrder(string transcript, params string[] parts)
        {
            int at = 0;
            foreach (string part in parts)
            {
                int found = transcript.IndexOf(part, at, StringComparison.Ordinal);
                Assert.True(found >= 0, "Not found after position " + at + ": " + part + "\n" + transcript);
                at = found + part.Length;
            }
        }
    }
}
