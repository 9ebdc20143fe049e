// Stand-in for AutoCAD (the host program): Autodesk.AutoCAD.Colors, a colour given by index (ACI),
// by red/green/blue, by a colour book name, or ByLayer/ByBlock, and its conversion from text.
using System;
using System.ComponentModel;
using System.Globalization;

namespace Autodesk.AutoCAD.Colors
{
    /// <summary>How a colour is given.</summary>
    public enum ColorMethod
    {
        /// <summary>
        /// The stub numbers these methods 1 to 5, unlike AutoCAD, whose ColorMethod values start at
        /// 192 (0xC0) for ByLayer, so a value stored as a plain number does not carry over between
        /// the two.
        /// </summary>
        ByLayer = 1,
        ByBlock = 2,
        ByColor = 3,
        ByAci = 4,
        Foreground = 5,
    }

    public sealed class Color
    {
        static readonly string[] IndexNames = { "red", "yellow", "green", "cyan", "blue", "magenta", "white" };

        readonly ColorMethod method;
        readonly short index;
        readonly byte red, green, blue;
        readonly string colorName, bookName;

        Color(ColorMethod method, short index, byte red, byte green, byte blue, string colorName, string bookName)
        {
            this.method = method;
            this.index = index;
            this.red = red;
            this.green = green;
            this.blue = blue;
            this.colorName = colorName;
            this.bookName = bookName;
        }

        public static Color FromRgb(byte red, byte green, byte blue)
        {
            return new Color(ColorMethod.ByColor, 0, red, green, blue, null, null);
        }

        /// <summary>An index colour (1-255), or ByLayer (256) / ByBlock (0) by their method.</summary>
        public static Color FromColorIndex(ColorMethod colorMethod, short colorIndex)
        {
            return new Color(colorMethod, colorIndex, 0, 0, 0, null, null);
        }

        /// <summary>A named colour of a colour book (kept by its names; it has no RGB here).</summary>
        public static Color FromNames(string colorName, string bookName)
        {
            return new Color(ColorMethod.ByColor, 0, 0, 0, 0, colorName, bookName);
        }

        public ColorMethod ColorMethod { get { return method; } }
        public short ColorIndex { get { return index; } }
        public byte Red { get { return red; } }
        public byte Green { get { return green; } }
        public byte Blue { get { return blue; } }
        public string ColorName { get { return colorName; } }
        public string BookName { get { return bookName; } }
        public bool HasColorName { get { return !string.IsNullOrEmpty(colorName); } }

        /// <summary>"red", "BYLAYER", "42", "10,20,30" or the colour book name.</summary>
        public string ColorNameForDisplay
        {
            get
            {
                if (HasColorName)
                    return colorName;
                switch (method)
                {
                    case ColorMethod.ByLayer:
                        return "BYLAYER";
                    case ColorMethod.ByBlock:
                        return "BYBLOCK";
                    case ColorMethod.ByColor:
                        return red + "," + green + "," + blue;
                    default:
                        return index >= 1 && index <= IndexNames.Length ? IndexNames[index - 1] : index.ToString(CultureInfo.InvariantCulture);
                }
            }
        }

        internal static int IndexOfName(string name)
        {
            return Array.IndexOf(IndexNames, name.ToLowerInvariant()) + 1;
        }

        public override string ToString() { return ColorNameForDisplay; }

        public override bool Equals(object obj)
        {
            var other = obj as Color;
            return other != null && other.method == method && other.index == index && other.red == red
                && other.green == green && other.blue == blue && other.colorName == colorName && other.bookName == bookName;
        }

        public override int GetHashCode() { return ToString().GetHashCode(); }
    }

    /// <summary>
    /// Text to colour: an index (1-255), a name ("red"... "white"), "BYLAYER", "BYBLOCK" or
    /// "r,g,b". Other text throws.
    /// </summary>
    public class ColorConverter : TypeConverter
    {
        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
        {
            return sourceType == typeof(string) || base.CanConvertFrom(context, sourceType);
        }

        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            var text = value as string;
            if (text == null)
                return base.ConvertFrom(context, culture, value);
            text = text.Trim();
            if (string.Compare(text, "BYLAYER", StringComparison.OrdinalIgnoreCase) == 0)
                return Color.FromColorIndex(ColorMethod.ByLayer, 256);
            if (string.Compare(text, "BYBLOCK", StringComparison.OrdinalIgnoreCase) == 0)
                return Color.FromColorIndex(ColorMethod.ByBlock, 0);
            short index;
            if (short.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out index) && index >= 1 && index <= 255)
                return Color.FromColorIndex(ColorMethod.ByAci, index);
            int named = Color.IndexOfName(text);
            if (named > 0)
                return Color.FromColorIndex(ColorMethod.ByAci, (short)named);
            string[] parts = text.Split(',');
            byte r, g, b;
            if (parts.Length == 3 && byte.TryParse(parts[0].Trim(), out r) && byte.TryParse(parts[1].Trim(), out g) && byte.TryParse(parts[2].Trim(), out b))
                return Color.FromRgb(r, g, b);
            throw new FormatException("Not a colour: " + text);
        }
    }
}
