// Stand-in for AutoCAD (the host program): members of the application the macro recorder calls:
// its version, its main window, and the system variables the recorder reads and sets, with values
// of AutoCAD's types (short, string, point, vector).
using System;
using System.Collections.Generic;
using System.IO;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Windows;

namespace Autodesk.AutoCAD.ApplicationServices.Core
{
    public static partial class Application
    {
        static readonly Window mainWindow = new Window();

        /// <summary>The host's version: its assembly's.</summary>
        public static Version Version { get { return typeof(Application).Assembly.GetName().Version; } }

        /// <summary>The host has no window on screen: the window's handle is zero.</summary>
        public static Window MainWindow { get { return mainWindow; } }

        /// <summary>
        /// The macro recorder's variables. Macros are saved in ACTRECPATH (ActionRecorder in the
        /// host's folder for user files) and also searched in the folders of ACTPATH (none).
        /// </summary>
        static partial void AddSystemVariables(Dictionary<string, object> table)
        {
            table["ACTPATH"] = "";
            table["ACTRECPATH"] = Path.Combine(HostApplicationServices.Current.RoamableRootFolder, "ActionRecorder");
            table["CMDACTIVE"] = (short)0;
            table["CIRCLERAD"] = 0.0;
            table["CVPORT"] = (short)2;
            table["DYNMODE"] = (short)3;
            table["IPEMODE"] = (short)1;
            table["LASTPOINT"] = new Point3d(0, 0, 0);
            table["OSMODE"] = (short)4133;
            table["PICKADD"] = (short)2;
            table["PICKAUTO"] = (short)5;
            table["TEXTEVAL"] = (short)0;
            table["TILEMODE"] = (short)1;
            table["INSUNITS"] = (short)1;
            table["CANNOSCALE"] = "1:1";
            table["CTAB"] = "Model";
            table["UCSORG"] = new Point3d(0, 0, 0);
            table["UCSXDIR"] = new Vector3d(1, 0, 0);
            table["UCSYDIR"] = new Vector3d(0, 1, 0);
        }
    }
}

namespace Autodesk.AutoCAD.ApplicationServices
{
    public static partial class Application
    {
        public static Version Version { get { return Core.Application.Version; } }
    }
}
