// Stand-in for AutoCAD (the host program): Autodesk.AutoCAD.Interop.Common, the colour object of
// the host's automation interface (as the property palette gives colour values): a colour by index,
// by red/green/blue, ByLayer/ByBlock, or from a colour book.
using System;

namespace Autodesk.AutoCAD.Interop.Common
{
    public enum AcColorMethod
    {
        acColorMethodByLayer = 1,
        acColorMethodByBlock = 2,
        acColorMethodByRGB = 3,
        acColorMethodByACI = 4,
        acColorMethodForeground = 5,
    }

    public enum AcColor
    {
        acByBlock = 0,
        acRed = 1,
        acYellow = 2,
        acGreen = 3,
        acCyan = 4,
        acBlue = 5,
        acMagenta = 6,
        acWhite = 7,
        acByLayer = 256,
    }

    public interface IQuadatorAcCmColor
    {
        /// <summary>The method in the top byte; below it the index, or red, green and blue.</summary>
        int EntityColor { get; set; }
        AcColorMethod ColorMethod { get; set; }
        AcColor ColorIndex { get; set; }
        int Red { get; }
        int Green { get; }
        int Blue { get; }
        string ColorName { get; }
        string BookName { get; }
        void SetRGB(int red, int green, int blue);
        void SetColorBookColor(string bookName, string colorName);
    }

    public class QuadatorAcCmColor : IQuadatorAcCmColor
    {
        public QuadatorAcCmColor()
        {
            ColorMethod = AcColorMethod.acColorMethodByLayer;
            ColorIndex = AcColor.acByLayer;
        }

        public int EntityColor
        {
            get
            {
                int low = ColorMethod == AcColorMethod.acColorMethodByRGB ? (Red << 16) | (Green << 8) | Blue : (int)ColorIndex;
                return ((int)ColorMethod << 24) | low;
            }
            set
            {
                ColorMethod = (AcColorMethod)((value >> 24) & 0xFF);
                if (ColorMethod == AcColorMethod.acColorMethodByRGB)
                    SetRGB((value >> 16) & 0xFF, (value >> 8) & 0xFF, value & 0xFF);
                else
                    ColorIndex = (AcColor)(value & 0xFFFF);
                ColorName = BookName = null;
            }
        }

        public AcColorMethod ColorMethod { get; set; }
        public AcColor ColorIndex { get; set; }
        public int Red { get; private set; }
        public int Green { get; private set; }
        public int Blue { get; private set; }
        public string ColorName { get; private set; }
        public string BookName { get; private set; }

        public void SetRGB(int red, int green, int blue)
        {
            ColorMethod = AcColorMethod.acColorMethodByRGB;
            Red = red;
            Green = green;
            Blue = blue;
        }

        /// <summary>Keeps the names; the stand-in has no colour books, so the colour's RGB stays as it was.</summary>
        public void SetColorBookColor(string bookName, string colorName)
        {
            ColorMethod = AcColorMethod.acColorMethodByRGB;
            BookName = bookName;
            ColorName = colorName;
        }
    }
}
