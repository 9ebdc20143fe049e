// Stand-in for AutoCAD (the host program): Autodesk.AutoCAD.EditorInput, the drawing's editor:
// messages on the command line and prompts answered from it (queued text first, then standard input).
using System;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Host;

namespace Autodesk.AutoCAD.EditorInput
{
    /// <summary>How a prompt ended.</summary>
    public enum PromptStatus
    {
        None,
        OK,
        Cancel,
        Error,
        Keyword,
    }

    /// <summary>What a prompt shows.</summary>
    public partial class PromptOptions
    {
        public PromptOptions(string message)
        {
            Message = message;
        }

        public string Message { get; set; }
    }

    public partial class PromptStringOptions : PromptOptions
    {
        public PromptStringOptions(string message) : base(message)
        {
        }

        /// <summary>When set, only Enter ends the answer; otherwise a space ends it too.</summary>
        public bool AllowSpaces { get; set; }
        public string DefaultValue { get; set; }
        public bool UseDefaultValue { get; set; }
    }

    /// <summary>A prompt's status and the text answered.</summary>
    public partial class PromptResult
    {
        public PromptResult(PromptStatus status, string stringResult)
        {
            Status = status;
            StringResult = stringResult;
        }

        public PromptStatus Status { get; internal set; }
        public string StringResult { get; internal set; }
    }

    /// <summary>The command line of a drawing.</summary>
    public partial class Editor
    {
        internal Editor(Document document)
        {
            Document = document;
        }

        public Document Document { get; private set; }

        public void WriteMessage(string message, params object[] parameter)
        {
            CommandLine.Write(parameter == null || parameter.Length == 0 ? message : string.Format(message, parameter));
        }

        public PromptResult GetString(string message)
        {
            return GetString(new PromptStringOptions(message));
        }

        /// <summary>
        /// Reads one answer after showing the message. Enter alone gives the default value when
        /// one is used; a cancel (^C, or the end of the input) gives Cancel. The drawing's command
        /// line monitor hears the answer (InputEnded, String).
        /// </summary>
        public PromptResult GetString(PromptStringOptions options)
        {
            var monitor = Internal.PreviousInput.CommandLineMonitorServices.Instance().GetCommandLineMonitor(Document);
            monitor.SetPrompt(options.Message, null, Internal.PreviousInput.InputControlFlags.None);
            string text = CommandLine.ReadInput(options.Message, options.AllowSpaces);
            if (text != null && text.Length == 0 && options.UseDefaultValue)
                text = options.DefaultValue;
            var result = text == null ? new PromptResult(PromptStatus.Cancel, null) : new PromptResult(PromptStatus.OK, text);
            monitor.RaiseInputEnded(text, Internal.PreviousInput.InputModes.String, result.Status);
            return result;
        }
    }
}
