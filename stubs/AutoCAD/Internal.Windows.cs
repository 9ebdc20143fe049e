// Stand-in for AutoCAD (the host program): Autodesk.AutoCAD.Internal.Windows, the notification
// balloon of the host's status bar. The host has no status bar: a balloon's text goes to the
// command line.
using System;
using Autodesk.AutoCAD.Host;

namespace Autodesk.AutoCAD.Internal.Windows
{
    /// <summary>A balloon: its id, source, title, text, further text and icon (a WPF image, unused here).</summary>
    public class InfoBalloonEventArgs : EventArgs
    {
        public InfoBalloonEventArgs(string id, string source, string title, string content, string contentExtended, object icon)
        {
            Id = id;
            Source = source;
            Title = title;
            Content = content;
            ContentExtended = contentExtended;
        }

        public string Id { get; private set; }
        public string Source { get; private set; }
        public string Title { get; private set; }
        public string Content { get; private set; }
        public string ContentExtended { get; private set; }
    }

    public class InfoBalloonManager
    {
        static readonly InfoBalloonManager manager = new InfoBalloonManager();

        public static InfoBalloonManager GetManager() { return manager; }

        /// <summary>Writes the balloon's title and text on the command line.</summary>
        public void ShowInfoBalloon(InfoBalloonEventArgs e)
        {
            CommandLine.WriteLine(e.Source + ": " + e.Title);
            CommandLine.WriteLine(e.Content);
            if (!string.IsNullOrEmpty(e.ContentExtended))
                CommandLine.WriteLine(e.ContentExtended);
        }
    }
}
