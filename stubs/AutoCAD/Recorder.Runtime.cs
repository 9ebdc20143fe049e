// Stand-in for AutoCAD (the host program): Autodesk.AutoCAD.Runtime types the macro recorder
// calls: conversion of distances and angles to and from text, and the host's services and module
// loader.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;

namespace Autodesk.AutoCAD.Runtime
{
    /// <summary>Units of distances: decimal only here.</summary>
    public enum DistanceUnitFormat
    {
        Current = -1,
    }

    /// <summary>Units of angles: decimal degrees only here.</summary>
    public enum AngularUnitFormat
    {
        Current = -1,
    }

    /// <summary>Distances are decimal numbers; angles are degrees on the command line and radians in code.</summary>
    public static class Converter
    {
        /// <summary>Four decimals (as LUPREC 4 shows).</summary>
        public static string DistanceToString(double value)
        {
            return DistanceToString(value, DistanceUnitFormat.Current, 4);
        }

        public static string DistanceToString(double value, DistanceUnitFormat format, int precision)
        {
            return Format(value, precision);
        }

        public static double StringToDistance(string value)
        {
            return Parse(value);
        }

        /// <summary>Radians to degrees, no decimals (as AUPREC 0 shows).</summary>
        public static string RawAngleToString(double value)
        {
            return RawAngleToString(value, AngularUnitFormat.Current, 0);
        }

        public static string RawAngleToString(double value, AngularUnitFormat format, int precision)
        {
            return Format(value * 180.0 / Math.PI, precision);
        }

        /// <summary>Degrees to radians.</summary>
        public static double StringToRawAngle(string value)
        {
            return Parse(value) * Math.PI / 180.0;
        }

        static string Format(double value, int precision)
        {
            return Math.Round(value, Math.Max(0, Math.Min(15, precision))).ToString("0." + new string('#', Math.Max(1, precision)), CultureInfo.InvariantCulture);
        }

        /// <summary>A decimal number in the invariant culture; other text throws FormatException.</summary>
        static double Parse(string value)
        {
            return double.Parse(value.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture);
        }
    }

    /// <summary>The host's services (by name) and its loader of native modules.</summary>
    public static class SystemObjects
    {
        static readonly Hashtable services = new Hashtable();
        static readonly DynamicLinker dynamicLinker = new DynamicLinker();

        public static Hashtable ServiceDictionary { get { return services; } }

        public static DynamicLinker DynamicLinker { get { return dynamicLinker; } }
    }

    /// <summary>Loads the host's native modules (.arx): the host has none, so loading one only keeps its name.</summary>
    public class DynamicLinker
    {
        readonly List<string> loaded = new List<string>();

        /// <summary>True; the module is then listed as loaded.</summary>
        public bool LoadModule(string fileName, bool printError, bool asCommand)
        {
            if (!loaded.Contains(fileName))
                loaded.Add(fileName);
            return true;
        }
    }
}
