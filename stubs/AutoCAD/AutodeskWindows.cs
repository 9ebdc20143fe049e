// Stand-in for AutoCAD (the host program): Autodesk.Windows, the task dialog. The host has no
// windows: a dialog shows its text on the command line and returns no button (0), so its caller
// takes its default choice.
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.Host;

namespace Autodesk.Windows
{
    public class TaskDialog
    {
        /// <summary>
        /// The dialog named in the definition file; its text is made of the values of the
        /// variables (the definition file is not read).
        /// </summary>
        public static TaskDialog CreateFromFile(string fileName, string dialogName, Dictionary<string, string> variables)
        {
            var dialog = new TaskDialog { WindowTitle = dialogName, ContentText = "" };
            if (variables != null)
                foreach (string value in variables.Values)
                    dialog.ContentText += value + "\n";
            return dialog;
        }

        public string WindowTitle { get; set; }
        public string ContentText { get; set; }

        /// <summary>
        /// Writes the text, if any, on the command line after the dialog's name (without its
        /// "ActionRecorder" start); returns 0: no button was pressed.
        /// </summary>
        public int Show(IntPtr parentHwnd)
        {
            if (!string.IsNullOrEmpty(ContentText))
                CommandLine.Write(WindowTitle.Replace("ActionRecorder", "") + ": " + (ContentText.EndsWith("\n") ? ContentText : ContentText + "\n"));
            return 0;
        }
    }
}
