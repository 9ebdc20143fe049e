/*
 * Records one answer typed at a command's prompt and replays it, either by sending the stored
 * value back as command-line text or by pausing so the user can answer. The monitor-based
 * constructor captures the value, input mode, return status, prompt text, initget flags and
 * keyword table from a CommandLineMonitor, and BagExchangeData saves and restores these same
 * fields. During playback, CanInvokeImp and InvokeImp check that the expected command is active.
 * InvokeImp then calls InvokeInteractive when the node is paused; otherwise it turns the value
 * into replay text with GetValueAsString(false) and passes it to CmdUtil.RunCommand. Editors
 * change the node through SetValue or ConvertToDefaultValueNode. Both parse text according to
 * InputMode, and DefaultValue does the same for the default shown in angle brackets inside the
 * prompt.
 */
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Internal.PreviousInput;
using System.Runtime.Serialization;
using Autodesk.AutoCAD.Runtime;
using System.ComponentModel;
using System.Text.RegularExpressions;

namespace Autodesk.AutoCAD.MacroRecorder
{
    /// <summary>
    /// Models an input given at the command line to a command (e.g. PLINE, RECTANGLE).
    /// 
    /// The node contains methods to replay the input to the command, either as the
    /// recorded value or by pausing for the user's input.
    /// </summary>
    /// 
    [Serializable]
    internal class GetInputNode : CommandLineNode, IGetInputNode
    {
        #region Constructors

        /// <summary>
        /// Every other constructor chains here, so each node starts with the command that is
        /// running when it is created. SetParentImp later clears that name once a parent shows it
        /// is redundant.
        /// </summary>
        public GetInputNode()
        {
            m_expectedCommand = Util.CurrentCommand();
        }

        /// <summary>
        /// Creates a CommandLineNode instance from a GetInputEventArgs event instance
        /// </summary>
        public GetInputNode(CommandLineMonitor monitor, GetInputEventArgs e)
            : this()
        {
            // The event's value, mode and status are taken first, because the block below may
            // rewrite all three for the angle-or-point and distance-or-point modes.
            m_data = e.Value;
            m_mode = e.Mode;
            m_resturnStatus = e.ReturnStatus;

            /* in modes 4096 (angle) and 8192 (distance):
                - an OK reply is kept as a point if the monitor reports a point,
                  otherwise as the string that was typed (mode 64)
                - an error status is kept as none
            */
            if (this.m_mode == InputModes.AngleOrPoint || this.m_mode == InputModes.DistanceOrPoint)
            {
                if (this.m_resturnStatus == PromptStatus.OK)
                {
                    // If the monitor saw a point come back, m_data keeps the event value and only
                    // the mode changes to Point, so GetValueAsString later formats it as
                    // coordinates.
                    if (monitor.CurrentPointOutFlag == true)
                    {
                        this.m_mode = InputModes.Point;
                    }
                    else
                    {
                        // Otherwise the exact text the user typed replaces the event value, so
                        // replay sends that same text back to the prompt.
                        this.m_mode = InputModes.String;
                        this.m_data = monitor.CurrentStringOut;
                    }
                }
                // This test is separate from the OK test above. An Error status becomes None,
                // which IsEnter reports as a plain Enter.
                if (this.m_resturnStatus == PromptStatus.Error)
                {
                    this.m_resturnStatus = PromptStatus.None;
                }
            }

            m_prompt = monitor.CurrentPrompt;
            // Newlines are removed because the default-value regex's trailing group uses '.',
            // which does not cross a newline. A null prompt is stored as an empty string.
            m_prompt = (m_prompt != null) ? m_prompt.Replace("\n", "") : "";
            m_initgetFlags = monitor.CurrentInitgetFlags;
            m_inputControlFlags = monitor.CurrentInputControlFlags;
            // The monitor's keyword string becomes a local-to-global table. It is used for display
            // and for matching the prompt's default against keywords.
            m_keywords = ParseKeywords(monitor.CurrentKeywordsIn);
        }




        /// <summary>
        /// Creates a GetInputNode instance from a value, an input mode and a return status
        /// </summary>
        public GetInputNode(Object value, InputModes mode, PromptStatus status)
            : this()
        {
            // Builds a node without a prompt, so ExtractDefault fails and DefaultValue,
            // DefaultValueDisplay and ConvertToDefaultValueNode all treat the node as having no
            // default.
            m_data = value;
            m_mode = mode;
            m_resturnStatus = status;

            this.m_prompt = null;
            this.m_initgetFlags = 0;
            this.m_inputControlFlags = 0;
            // Only a keyword answer needs the keyword table. It is read from the current
            // document's command-line monitor at the moment of construction.
            if (status == PromptStatus.Keyword)
            {
                CommandLineMonitorServices cmdLine = CommandLineMonitorServices.Instance();
                CommandLineMonitor monitor = cmdLine.GetCommandLineMonitor(Util.curDoc());
                m_keywords = GetInputNode.ParseKeywords(monitor.CurrentKeywordsIn);
            }
            else
                this.m_keywords = null;
        }

        /// <summary>
        /// Deserialization constructor. It adds nothing to the base constructor.
        /// </summary>
        protected GetInputNode(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }

        #endregion Constructors

        #region Serialization

        /// <summary>
        /// When bSave is true this writes every field under its string key, and otherwise it reads
        /// the fields back. The base class fields are exchanged first.
        /// </summary>
        protected override void BagExchangeData(bool bSave)
        {
            base.BagExchangeData(bSave);
            BagExchangeDataHelper<bool>("m_paused", ref m_paused, bSave);
            BagExchangeDataHelper<String>("m_prompt", ref m_prompt, bSave);
            BagExchangeDataHelper<int>("m_initgetFlags", ref m_initgetFlags, bSave);
            BagExchangeDataHelper<PromptStatus>("m_resturnStatus", ref m_resturnStatus, bSave);
            BagExchangeDataHelper<Dictionary<String, String>>("m_keywords", ref m_keywords, bSave);
            BagExchangeDataHelper<String>("m_expectedCommand", ref m_expectedCommand, bSave);

            if (bSave)
            {
                // Both enum fields are written through int locals. Reading goes through the
                // enum-typed overload below, so the stored value is an integer in both directions.
                int inputControlFlags = (int)m_inputControlFlags;//serilaize as an integer for expected behavior
                BagExchangeDataHelper<int>("m_inputControlFlags", ref inputControlFlags, bSave);
                int mode = (int)m_mode;//serilaize as an integer for expected behavior
                BagExchangeDataHelper<int>("m_mode", ref mode, bSave);
            }
            else
            {
                this.BagExchangeDataHelper<InputControlFlags>
                    ("m_inputControlFlags", ref m_inputControlFlags, bSave);
                this.BagExchangeDataHelper<InputModes>
                    ("m_mode", ref m_mode, bSave);
            }
        }
        #endregion Serialization

        #region Instance Methods

        /// <summary>
        /// Once the node is attached, the recorded command name is kept only if it adds
        /// information. It is cleared when the owning command node is a macro or pickfirst node, or
        /// when it names the same command ignoring case. For example, a recorded "LINE" under a
        /// command node named "line" is cleared, and ExpectedPlaybackCommand then falls back to the
        /// node's own command.
        /// </summary>
        protected override void SetParentImp(INode parent)
        {
            base.SetParentImp(parent);
            if (Parent == null)
                return;

            //if the node has expected command, check if it matches parent command
            //we keep the expected command in case it doesn't match (e.g. normalized command, scattered...)
            if (string.IsNullOrEmpty(m_expectedCommand))
                return;
            INode cmdNode = Util.GetCommandNode(this);
            // A node with a parent but no command node above it breaks the expected structure. The
            // debug check flags that case and the name is left untouched.
            if (!DebugUtil.Verify(cmdNode != null))
                return;
            if (cmdNode is IMacroNode || cmdNode is IPickfirstNode)
            {
                //there is no sense to keep the expected command on macro's child or pickfirst node
                m_expectedCommand = "";
                return;
            }
            else if (cmdNode is ICommandNode)
            {
                String commandName = (cmdNode as ICommandNode).CommandNameGlobal;
                if (string.Compare(m_expectedCommand, commandName, true) == 0)
                {
                    m_expectedCommand = "";
                    return;
                }
            }
        }

        //returns the command name used to verify that this node can execute
        protected String ExpectedPlaybackCommand
        {
            // A recorded command name that survived SetParentImp wins. Otherwise the name comes
            // from the command node above this one.
            get
            {
                if (!string.IsNullOrEmpty(m_expectedCommand))
                    return m_expectedCommand;
                return Util.GetNodeCommandNameGlobal(this);
            }
        }

        /// <summary>
        /// Trims spaces at both ends and collapses every run of spaces to one before splitting. For
        /// example, "  Yes   No " gives ["Yes","No"] and an empty string gives [""]. Only the space
        /// character is handled; tabs are left in place.
        /// </summary>
        private static String[] splitAtSpaces(String s)
        {
            s = s.Trim(' ');
            while (s.Contains("  "))
            {
                s = s.Replace("  ", " ");
            }

            return s.Split(' ');
        }

        /// <summary>
        /// The keyword string is split at '_'. The part before it holds the global names and the
        /// part after it holds the local names, and the result maps each local name to the global
        /// name at the same position. For example, "Yes No_Ja Nein" gives {Ja: Yes, Nein: No},
        /// while "Yes No" with no underscore maps each word to itself. Text after a second
        /// underscore is ignored. A null or empty string gives an empty table, not null.
        /// </summary>
        protected static Dictionary<String, String> ParseKeywords(String keywordstring)
        {
            Dictionary<String, String> keywordDictionary = new Dictionary<String, String>();
            if (String.IsNullOrEmpty(keywordstring))
            {
                return keywordDictionary;
            }

            String[] keywordsArray = keywordstring.Split('_');
            String globalKeywordsString = keywordsArray[0];
            String localKeywordsString = (keywordsArray.Length > 1 ? keywordsArray[1] : keywordsArray[0]);

            String[] globalKeywords = splitAtSpaces(globalKeywordsString);
            String[] localKeywords = splitAtSpaces(localKeywordsString);

            // If the lists differ in length, release builds pair only up to the shorter list and
            // drop the rest, which avoids indexing past either array. A repeated local name keeps
            // the last global name given for it.
            DebugUtil.Assert(localKeywords.Length == globalKeywords.Length);
            int count = (globalKeywords.Length <= localKeywords.Length ? globalKeywords.Length : localKeywords.Length);
            for (int i = 0; i < count; ++i)
            {
                keywordDictionary[localKeywords[i]] = globalKeywords[i];
            }

            return keywordDictionary;
        }

        /// <summary>
        /// The getter never returns null. The setter stores null as "" and fires a modification
        /// event only when the text actually changes.
        /// </summary>
        public virtual string Prompt
        {
            get
            {
                if (m_prompt == null)
                {
                    return "";
                }

                return m_prompt;
            }

            set
            {
                if (value == m_prompt)
                {
                    return;
                }
                m_prompt = (value != null) ? value : "";
                FireNodeModified();
            }
        }

        /// <summary>
        /// For an Enter answer whose prompt has a parsable default, the "&lt;default&gt;" part is
        /// removed, since the answer already was that default. For example, "Specify radius
        /// &lt;5.0000&gt;: " is shown as "Specify radius: ". All other answers show the full
        /// prompt.
        /// </summary>
        public virtual string PromptDisplay
        {
            get
            {
                if (!(IsEnter && DefaultValue != null))
                {
                    return Prompt;
                }

                string promptNoDef;
                string defaultValue;
                if (ExtractDefault(m_prompt, out promptNoDef, out defaultValue))
                {
                    return promptNoDef;
                }
                else
                {
                    return Prompt;
                }
            }
        }

        /// <summary>
        /// Every assignment fires a modification event, even when the value is unchanged.
        /// </summary>
        public virtual int InitGetFlags
        {
            get { return m_initgetFlags; }
            set
            {
                m_initgetFlags = value;
                FireNodeModified();
            }
        }

        public virtual PromptStatus ReturnStatus
        {
            get
            {
                return m_resturnStatus;
            }
            set
            {
                m_resturnStatus = value;
                FireNodeModified();
            }
        }

        /// <summary>
        /// Returns the raw text between the angle brackets, but only when DefaultValue could
        /// convert it. Since DefaultValue has already parsed the prompt successfully, the debug
        /// check expects extraction to succeed here.
        /// </summary>
        public virtual string DefaultValueDisplay
        {
            get
            {
                if (DefaultValue == null)
                {
                    return null;
                }

                string noDef;
                string defaultValue;
                if (DebugUtil.Verify(ExtractDefault(m_prompt, out noDef, out defaultValue)))
                {
                    return defaultValue;
                }

                return null;
            }
        }

        /// <summary>
        /// Parses the default shown in the prompt into the type the input mode expects, and returns
        /// null when there is no default or when conversion fails. Text that equals a stored global
        /// keyword is returned as the matching table key before any conversion. The prompt is
        /// parsed again on every read.
        /// </summary>
        public virtual object DefaultValue
        {
            get
            {
                string promptNoDef;
                string defaultValue;
                if (!ExtractDefault(m_prompt, out promptNoDef, out defaultValue))
                {
                    return null;
                }

                string trimmedDefaultValue = defaultValue;
                if (String.IsNullOrEmpty(trimmedDefaultValue))
                {
                    return null;
                }

                string GlobalKeyword = GetGlobalKeyword(trimmedDefaultValue);
                if (!String.IsNullOrEmpty(GlobalKeyword))
                {
                    //this is a keyword

                    return (GlobalKeyword);
                }

                Object value = trimmedDefaultValue;
                try
                {
                    //convert preliminary before using the converssions
                    switch (InputMode)
                    {
                        // The first pass turns angle and distance text into numbers using the
                        // current unit settings, so that text like "5.0000" becomes a double
                        // before the coercion pass below.
                        case InputModes.Angle:  //supported angle formats
                        case InputModes.Orientation:
                        case InputModes.Elevation:
                            {
                                value = Converter.StringToRawAngle(trimmedDefaultValue);
                            }
                            break;

                        case InputModes.Distance: //supported distance formats
                        case InputModes.Offset:
                        case InputModes.Thickness:
                            {
                                value = Converter.StringToDistance(trimmedDefaultValue);
                            }
                            break;
                    }

                    //conversions
                    switch (InputMode)
                    {
                        // The second pass forces the final type. Angle and distance values become
                        // doubles, and a color index becomes an int, so "7" gives 7.
                        case InputModes.Angle:  //supported angle formats
                        case InputModes.Orientation:
                        case InputModes.Elevation:
                        case InputModes.Distance: //supported distance formats
                        case InputModes.Offset:
                        case InputModes.Thickness:
                            {
                                value = Convert.ToDouble(value);
                            }
                            break;


                        case InputModes.ColorIndex:
                            {
                                value = Convert.ToInt32(value);
                            }
                            break;

                        case InputModes.Point:     //supported point format
                        case InputModes.Point2d:
                        case InputModes.PointPerp:
                        case InputModes.PointWCSorUCS:
                            {
                                PointConverter3d converter = new PointConverter3d();
                                value = converter.ConvertFromString(trimmedDefaultValue);
                            }
                            break;

                        // Text with a comma is read as a flat point, so "3,4" gives (3,4) and
                        // "3,4,1" throws because Z is not zero, which makes the result null. Text
                        // without a comma is a distance stored in X, so "7" gives (7,0).
                        case InputModes.Point2dOrDistance:
                            {
                                if (trimmedDefaultValue.Contains(","))
                                {
                                    PointConverter3d converter = new PointConverter3d();
                                    Point3d p3 = (Point3d)converter.ConvertFromString(trimmedDefaultValue);
                                    if (!Util.FuzzZero(p3.Z))
                                    {
                                        throw new System.InvalidCastException();
                                    }
                                    value = new Point2d(p3.X, p3.Y);
                                }
                                else
                                {
                                    double dX = Converter.StringToDistance(trimmedDefaultValue);
                                    value = new Point2d(dX, 0.0);
                                }
                            }
                            break;

                        case InputModes.WorldCoordsWithColorOrNone:
                            {
                                //If there is a regex for that. It's a number (( \(text\) )|( \(number\)))
                                //We'll compare and take only the input for the first space
                                Regex rgxWorld = new Regex(@"^\d+\s\([A-Za-z]+\)$");
                                // A default made of digits, one space and a word in parentheses,
                                // such as "12 (text)", is cut to its number "12" before the color
                                // converter parses it.
                                if (rgxWorld.IsMatch(trimmedDefaultValue))
                                {
                                    string[] strArray = splitAtSpaces(trimmedDefaultValue);
                                    trimmedDefaultValue = strArray[0];
                                }
                                ColorConverter converter = new ColorConverter();
                                value = converter.ConvertFromString(trimmedDefaultValue);
                            }
                            break;

                        case InputModes.String:
                        case InputModes.Keyword:
                            {
                                value = trimmedDefaultValue;
                            }
                            break;

                        // Any mode not listed makes the debug assertion fire and yields no
                        // default.
                        default:
                            {
                                DebugUtil.Assert(false, "Unexpected Input Mode");
                                value = null;
                            }
                            break;
                    }
                }
                catch (System.Exception)
                {
                    // Every conversion failure, whether a parse error or the InvalidCastException
                    // thrown above, ends as "no default" rather than an error.
                    value = null;
                }

                return value;
            }
        }



        /// <summary>
        /// A cancel is never an Enter. A None status always counts as Enter, whatever the data.
        /// Otherwise only an empty string counts, so null data with an OK status does not.
        /// </summary>
        public virtual bool IsEnter
        {
            get
            {
                if (IsCancel)
                {
                    return false;
                }

                if (ReturnStatus == PromptStatus.None)
                {
                    return true;
                }

                string s = m_data as string;
                return (s != null && s.Length == 0);
            }
        }

        public virtual bool IsCancel
        {
            get
            {
                return (ReturnStatus == PromptStatus.Cancel);
            }
        }

        public virtual InputModes InputMode
        {
            get
            {
                return m_mode;
            }
        }

        //Angular Converter
        static private string ConvertAngleToString(double value, bool bForDisplay)
        {
            // Display text uses the converter's default angle formatting. Replay text uses the
            // current angular unit format with precision 15, so the value sent back loses as few
            // digits as possible.
            if (bForDisplay)
            {
                return Converter.RawAngleToString(value);
            }
            else
            {
                return Converter.RawAngleToString(value, AngularUnitFormat.Current, 15);
            }
        }

        //Distance Converter
        static private string ConvertDistanceToString(double value, bool bForDisplay)
        {
            // Same split as for angles: default formatting for display, and the current distance
            // unit format with precision 15 for replay.
            if (bForDisplay)
            {
                return Converter.DistanceToString(value);
            }
            else
            {
                return Converter.DistanceToString(value, DistanceUnitFormat.Current, 15);
            }
        }

        /// <summary>
        /// On failure promptNoDef is the unchanged prompt and def is "". The regex needs at least
        /// one non-'&lt;' character before the '&lt;'. Its lookbehind keeps trailing spaces out of
        /// prompt1, so "Radius &lt;5&gt;: " gives "Radius: " and "5".
        /// </summary>
        private static bool ExtractDefault(string prompt, out string promptNoDef, out string def)
        {
            def = "";
            promptNoDef = prompt;
            if (String.IsNullOrEmpty(prompt))
            {
                return false;
            }

            Match m = m_rgxDefaultKeyword.Match(prompt);
            if (!m.Success)
            {
                return false;
            }

            promptNoDef = m.Result("${prompt1}${prompt2}");
            def = m.Groups["default"].Value;
            return true;
        }

        /// <summary>
        /// Builds the text for an answer. With bForDisplay true it is the label shown in the
        /// editor; otherwise it is the exact text replay sends to the command line.
        /// </summary>
        public virtual string GetValueAsString(bool bForDisplay)
        {
            if (IsEnter)
            {
                // For replay an Enter is an empty input line, and a cancel is null.
                return (bForDisplay ? LocalResources.GET_INPUT_KEY_ENTER : "");
            }
            else if (IsCancel)
            {
                return (bForDisplay ? LocalResources.GET_INPUT_KEY_CANCEL : null);
            }

            if (m_data is String)
            {
                string s = m_data as string;

                //Handle keyword translation
                if (ReturnStatus == PromptStatus.Keyword)
                {
                    string globalKeyword = "";
                    Dictionary<String, String> dictionary = null;
                    // Display uses the table recorded with the node. Replay parses the keywords of
                    // the prompt active now, so local names are resolved against the current
                    // prompt. The recorded table is the fallback when no monitor exists.
                    if (bForDisplay)
                    {
                        dictionary = m_keywords;
                    }
                    else
                    {
                        CommandLineMonitor monitor = CommandLineMonitorServices.Instance().GetCommandLineMonitor(Util.curDoc());
                        dictionary = (monitor != null) ? ParseKeywords(monitor.CurrentInitgetKeywords) : m_keywords;
                    }

                    if (dictionary.TryGetValue(s, out globalKeyword))
                    {
                        //local keyword
                        s = globalKeyword;

                        // For replay, the global keyword is reduced to its first run of characters
                        // that are not lowercase letters. Lowercase letters before that run are
                        // skipped. For example, "LType" gives "LT", "eXit" gives "X", and an
                        // all-lowercase keyword is sent in full because the run stays empty.
                        if (!bForDisplay)
                        {
                            string nonOpts = "";
                            foreach (char c in globalKeyword)
                            {
                                if (Char.IsLetter(c) && !Char.IsUpper(c))
                                {
                                    if (nonOpts.Length > 0)
                                    {
                                        break;
                                    }
                                    continue;
                                }
                                nonOpts += c;
                            }

                            if (!string.IsNullOrEmpty(nonOpts))
                                s = nonOpts;
                        }
                    }
                }
                // String data that is not a known local keyword is returned as recorded.
                return s;
            }

            // Non-string data such as numbers and points is formatted according to the recorded
            // mode.
            return GetValueAsString(m_data, m_mode, bForDisplay);
        }

        /// <summary>
        /// Formats a typed value for the given mode. A null value throws, and so does a runtime
        /// type that does not fit the mode, which keeps stored data and mode consistent.
        /// </summary>
        protected string GetValueAsString(Object value, InputModes mode, bool bForDisplay)
        {
            if (value == null)
            {
                throw new ArgumentNullException("value");
            }

            Type type = value.GetType();

            switch (mode)
            {
                case InputModes.Angle:  //supported angle formats
                case InputModes.Orientation:
                case InputModes.Elevation:
                    {
                        if (type != typeof(double))
                        {
                            throw new ArgumentException("Invalid type", "value");
                        }
                        return ConvertAngleToString(Convert.ToDouble(value), bForDisplay);
                    }

                case InputModes.Distance: //supported distance formats
                    {
                        if (type != typeof(double))
                        {
                            throw new ArgumentException("Invalid type", "value");
                        }

                        return ConvertDistanceToString(Convert.ToDouble(value), bForDisplay);
                    }

                // Offset and thickness are written with plain Convert.ToString, not with the
                // unit-aware distance formatting.
                case InputModes.Offset:
                case InputModes.Thickness:
                    {
                        if (type != typeof(double))
                        {
                            throw new ArgumentException("Invalid type", "value");
                        }

                        return Convert.ToString(value);
                    }

                case InputModes.ColorIndex:
                    {
                        // A color index may be stored as either a 32-bit or a 64-bit integer.
                        if (type != typeof(Int32) && type != typeof(Int64))
                        {
                            throw new ArgumentException("Invalid type", "value");
                        }

                        return Convert.ToString(value);
                    }

                case InputModes.Point:     //supported point format
                case InputModes.Point2d:
                case InputModes.PointPerp:
                case InputModes.PointWCSorUCS:
                    {
                        string prefix = "";
                        Vector3d vector;
                        // A Point3d is written as absolute coordinates. A Vector3d is written as a
                        // relative offset with the "@" prefix.
                        if (type == typeof(Point3d))
                        {
                            vector = ((Point3d)value).GetAsVector();
                        }
                        else if (type == typeof(Vector3d))
                        {
                            vector = (Vector3d)value;
                            prefix = "@";
                        }
                        else
                        {
                            throw new ArgumentException("Invalid type", "value");
                        }

                        String strX = ConvertDistanceToString(vector.X, bForDisplay);
                        String strY = ConvertDistanceToString(vector.Y, bForDisplay);
                        String strZ = ConvertDistanceToString(vector.Z, bForDisplay);
                        // A Z of exactly zero is left out. For example, Vector3d(1,2,0) is written
                        // as "@1,2" with each coordinate in distance format.
                        if (vector.Z == 0.0)
                        {
                            return prefix + String.Format("{0},{1}", strX, strY);
                        }
                        return prefix + String.Format("{0},{1},{2}", strX, strY, strZ);
                    }
                case InputModes.Point2dOrDistance:
                    {
                        if (type != typeof(Point2d))
                        {
                            throw new ArgumentException("Invalid type", "value");
                        }

                        Vector2d vector = ((Point2d)value).GetAsVector();

                        string x = "";
                        string y = "";
                        bool isNoneX = true;
                        bool isNoneY = true;

                        // A coordinate that is zero within tolerance counts as absent, so a single
                        // non-zero coordinate reads back as a distance. For example, (5,0) gives
                        // "5", while (0,0) gives "".
                        if (!Util.FuzzZero(vector.X))
                        {
                            x = Convert.ToString(vector.X);
                            isNoneX = false;
                        }

                        if (!Util.FuzzZero(vector.Y))
                        {
                            y = Convert.ToString(vector.Y);
                            isNoneY = false;
                        }

                        String prefix = "";
                        // Only a point with both coordinates present gets the "@" prefix, and only
                        // in replay text. For example, (3,4) is replayed as "@3,4" and displayed
                        // as "3,4".
                        if (!bForDisplay && !isNoneX && !isNoneY)
                        {
                            prefix = "@";
                        }

                        if (isNoneX || isNoneY)
                        {
                            return String.Format("{0}", isNoneX ? y : x);
                        }

                        return prefix + String.Format("{0},{1}", x, y);
                    }

                // An unexpected mode makes the debug assertion fire but still returns the value's
                // ToString.
                default:
                    {
                        DebugUtil.Assert(false);
                        return value.ToString();
                    }
            }
        }

        protected override bool CanInvokeImp
        {
            get
            {
                // The node can run when the base allows it and its expected command is active.
                // Failing that, a lisp command parent whose own command is active also allows it.
                if (base.CanInvokeImp && Util.IsCurrentCommand(ExpectedPlaybackCommand))
                    return true;

                //perhaps we need to look one level up (e.g. line is the current command, but we are inside REC)
                LispCommandNode lispParent = Parent as LispCommandNode;
                if (lispParent != null && Util.IsCurrentCommand(lispParent.CommandNameGlobal))
                {
                    return true;
                }

                return false;
            }
        }

        protected override InvokeStatus InvokeImp()
        {
            // The invoke check runs first. A missing document or editor then cancels the node.
            InvokeStatus checkInvokeStatus = CheckCanInvoke();
            if (checkInvokeStatus != InvokeStatus.OK)
                return checkInvokeStatus;

            Document doc = Util.curDoc();
            Editor ed = DebugUtil.Verify(doc != null) ? doc.Editor : null;
            if (!DebugUtil.Verify(ed != null))
            {
                return InvokeStatus.Cancel;
            }

            if (this is SelectObjectsModeNode)
            {
                return (this as SelectObjectsModeNode).InvokeImp();
            }

            // When the command node above has input playback turned off, the node reports success
            // without sending anything.
            if (Parent is ICommandNode && !Util.FindParentNode<ICommandNode>(this).PlaybackInput)
            {
                //this is a part of a sub-macro command - return success without doing anything
                return InvokeStatus.OK;
            }


            // The display name is read up front but only used in the failure message below.
            string commandName = Util.GetNodeCommandNameDisplay(this);
            if (Paused)
            {
                return InvokeInteractive();
            }

            // Replay sends the same text GetValueAsString produces for editing with bForDisplay
            // false, so any format change there changes what the command receives.
            object input = GetValueAsString(false);
            checkInvokeStatus = RunCommandInput(input);
            // A failed replay is reported as a skippable error naming the command, and whatever
            // the error handler returns becomes this node's result.
            if (checkInvokeStatus == InvokeStatus.Cancel)
            {
                String message = LocalResources.COMMAND_FAILED + " ";
                return ErrorHandler(ErrorType.Skippable, message + commandName + "\n", true, false);
            }
            return checkInvokeStatus;
        }

        /// <summary>
        /// Waits for the user to answer the prompt. Any status except Cancel, including Enter or an
        /// error, counts as success.
        /// </summary>
        protected virtual InvokeStatus InvokeInteractive()
        {
            Document doc = Util.curDoc();
            Editor ed = DebugUtil.Verify(doc != null) ? doc.Editor : null;
            if (!DebugUtil.Verify(ed != null))
            {
                return InvokeStatus.Cancel;
            }

            PromptStatus status = CmdUtil.PauseForInput(this);
            return (status != PromptStatus.Cancel) ? InvokeStatus.OK : InvokeStatus.Cancel;
        }

        /// <summary>
        /// Sends the input through CmdUtil.RunCommand. A Cancel status counts as success only when
        /// this node recorded a cancel, because cancelling was then the intended answer.
        /// </summary>
        protected virtual InvokeStatus RunCommandInput(Object input)
        {
            Document doc = Util.curDoc();
            Editor ed = DebugUtil.Verify(doc != null) ? doc.Editor : null;
            if (!DebugUtil.Verify(ed != null))
            {
                return InvokeStatus.Cancel;
            }

            PromptStatus status;
            status = CmdUtil.RunCommand(input);
            if (status == PromptStatus.OK)
            {
                return InvokeStatus.OK;
            }

            if (status == PromptStatus.Cancel && IsCancel)
            {
                return InvokeStatus.OK;
            }

            return InvokeStatus.Cancel;
        }

        /// <summary>
        /// Returns the table key whose value equals the given text, comparing case-sensitively. It
        /// returns null when the text is empty, no table exists, or there is no match. The
        /// ContainsValue check means the loop runs only when a match exists.
        /// </summary>
        private String GetGlobalKeyword(String localKeyword)
        {
            String globalKeyword = null;
            if (!String.IsNullOrEmpty(localKeyword) && m_keywords != null && m_keywords.ContainsValue(localKeyword))
            {
                foreach (String key in m_keywords.Keys)
                {
                    if (string.Compare(m_keywords[key], localKeyword) == 0)
                    {
                        globalKeyword = key;
                        break;
                    }
                }
            }

            return globalKeyword;
        }

        /// <summary>
        /// Replaces the recorded answer with the prompt's default and marks it as a normal OK
        /// answer. It returns false and changes nothing when the prompt has no convertible default.
        /// </summary>
        public virtual bool ConvertToDefaultValueNode()
        {
            if (DefaultValue == null)
            {
                return false;
            }

            if (DefaultValue is string)
            {
                // m_keywords is null when the node was built without a keyword status or loaded
                // without keywords; such a default is then no keyword.
                if (m_keywords != null && m_keywords.ContainsKey(DefaultValue.ToString()))
                {
                    // A string default that is a local keyword switches the node to keyword mode,
                    // so later edits and display treat it as a keyword.
                    if (m_mode != InputModes.Keyword)
                        m_mode = InputModes.Keyword;
                }
            }

            // DefaultValue is read again after any mode change, so the stored data is parsed under
            // the final mode.
            m_data = DefaultValue;
            m_resturnStatus = PromptStatus.OK;

            NodeModifiedEventArgs args = new NodeModifiedEventArgs(this,
                NodeModifiedEventArgs.EventId.Modified);
            FireNodeModified(args);

            return true;
        }

        #endregion Instance Methods

        #region Instance Properties

        /// <summary>
        /// The Paused setter checks this before allowing a pause. This class always allows it.
        /// </summary>
        public virtual bool CanPause
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Setting the current value again does nothing. Pausing a node that cannot pause throws. A
        /// real change fires a modification event.
        /// </summary>
        public virtual bool Paused
        {
            get
            {
                return m_paused;
            }
            set
            {
                if (m_paused == value)
                {
                    return;
                }

                if (value && !CanPause)
                {
                    throw new InvalidOperationException("Cannot pause");
                }

                m_paused = value;
                FireNodeModified();
            }
        }
        #endregion Instance Properties

        #region IEditable Members

        public virtual bool IsEditable
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Applies an edited value given as text. The localized Enter and Cancel labels are matched
        /// ignoring case and clear the data. Any other text is parsed into the type required by
        /// InputMode, or into the type already stored. On failure the old status is restored and
        /// the exception is rethrown.
        /// </summary>
        public virtual void SetValue(object newValue)
        {
            PromptStatus oldStatus = ReturnStatus;
            try
            {
                if (newValue == null)
                {
                    throw new ArgumentNullException("newValue");
                }

                string strNewValue = newValue.ToString().Trim();

                //handle enter
                if (String.Compare(strNewValue, LocalResources.GET_INPUT_KEY_ENTER, true) == 0)
                {
                    ReturnStatus = PromptStatus.None;
                    m_data = null;
                    return;
                }

                //handle cancel
                if (String.Compare(strNewValue, LocalResources.GET_INPUT_KEY_CANCEL, true) == 0)
                {
                    ReturnStatus = PromptStatus.Cancel;
                    m_data = null;
                    return;
                }

                //convert preliminary before using the converssions
                switch (InputMode)
                {
                    case InputModes.Angle:  //supported angle formats
                    case InputModes.Orientation:
                    case InputModes.Elevation:
                        {
                            newValue = Converter.StringToRawAngle(strNewValue);
                            break;
                        }

                    case InputModes.Distance: //supported distance formats
                    case InputModes.Offset:
                    case InputModes.Thickness:
                        {
                            newValue = Converter.StringToDistance(strNewValue);
                            break;
                        }
                }

                // With no stored data, as after an Enter or Cancel, the type comes from InputMode
                // alone. A previous Enter or Cancel status becomes OK first, otherwise the new
                // value would still read as that key.
                if (m_data == null)
                {
                    //Someone implicitly set new data for this node
                    //check we have right value and status for Cancel or Enter
                    if (IsEnter || IsCancel)
                    {
                        ReturnStatus = PromptStatus.OK;
                    }

                    //convert type according to the input mode
                    switch (InputMode)
                    {
                        //conversions
                        case InputModes.Angle:  //supported angle formats
                        case InputModes.Orientation:
                        case InputModes.Elevation:
                        case InputModes.Distance: //supported distance formats
                        case InputModes.Offset:
                        case InputModes.Thickness:
                            {
                                newValue = Convert.ToDouble(newValue);
                                break;
                            }

                        case InputModes.ColorIndex:
                            {
                                newValue = Convert.ToInt32(newValue);
                                break;
                            }

                        case InputModes.Point:     //supported point format
                        case InputModes.Point2d:
                        case InputModes.PointPerp:
                        case InputModes.PointWCSorUCS:
                            {
                                PointConverter3d converter = new PointConverter3d();
                                newValue = converter.ConvertFromString(strNewValue);
                                break;
                            }

                        case InputModes.Point2dOrDistance:
                            {
                                if (strNewValue.Contains(","))
                                {
                                    PointConverter3d converter = new PointConverter3d();
                                    Point3d p3 = (Point3d)converter.ConvertFromString(strNewValue);
                                    if (!Util.FuzzZero(p3.Z))
                                    {
                                        throw new System.InvalidCastException();
                                    }
                                    newValue = new Point2d(p3.X, p3.Y);
                                }
                                else
                                {
                                    double dX = Converter.StringToDistance(strNewValue);
                                    newValue = new Point2d(dX, 0.0);
                                }
                            }
                            break;

                        case InputModes.WorldCoordsWithColorOrNone:
                            {
                                ColorConverter converter = new ColorConverter();
                                newValue = converter.ConvertFromString(strNewValue);
                                break;
                            }

                        // Choosing a keyword also marks the status as a keyword answer, which
                        // GetValueAsString needs in order to translate the keyword on replay.
                        case InputModes.Keyword:
                            {
                                ReturnStatus = PromptStatus.Keyword;
                                newValue = newValue.ToString();
                                break;
                            }

                        default:
                            {
                                newValue = newValue.ToString();
                                break;
                            }
                    }

                    m_data = newValue;
                    return;
                }

                //Someone explicitly set the data for this node.
                //Check the right type
                if (m_data.GetType() == newValue.GetType())
                {
                    m_data = newValue;
                    return;
                }

                //Allow a convert between point and distance
                if ((InputMode == InputModes.Point2dOrDistance) &&
                    (m_data.GetType() == typeof(Point2d)))
                {
                    // A Point2d holding a distance has exactly one coordinate that is zero within
                    // tolerance. Comma text is accepted only when both stored coordinates are
                    // non-zero, and its Z must be exactly zero.
                    string strPoint = newValue.ToString().Trim();
                    Point2d data_point = (Point2d)m_data;

                    if (strPoint.Contains(","))
                    {
                        if (Util.FuzzZero(data_point.X) || Util.FuzzZero(data_point.Y))
                        {
                            throw new System.InvalidCastException();
                        }

                        PointConverter3d converter = new PointConverter3d();
                        Point3d point = (Point3d)converter.ConvertFromString(strPoint);
                        if (point.Z != 0.0)
                        {
                            throw new System.InvalidCastException();
                        }
                        m_data = new Point2d(point.X, point.Y);
                    }
                    else
                    {
                        // Plain text replaces the zero coordinate. For example, a stored (5,0)
                        // given "6" becomes (6,0), and a stored (0,4) becomes (0,6). When both
                        // coordinates are non-zero the edit throws.
                        double possibleDistance = Converter.StringToDistance(strPoint);
                        if (Util.FuzzZero(data_point.X))
                        {
                            m_data = new Point2d(data_point.X, possibleDistance);
                        }
                        else if (Util.FuzzZero(data_point.Y))
                        {
                            m_data = new Point2d(possibleDistance, data_point.Y);
                        }
                        else
                        {
                            throw new System.InvalidCastException();
                        } //end if no y data
                    }//end if string contains comma
                    return;
                }

                // Any other pairing is converted to the stored data's type, and this throws when
                // no conversion exists.
                m_data = Convert.ChangeType(newValue, m_data.GetType());
            }
            catch (System.Exception e)
            {
                // m_data is only assigned after a conversion succeeds, so the status, possibly
                // already set to OK or Keyword above, is the only thing to roll back.
                ReturnStatus = oldStatus;

                //rethrow
                throw e;
            }
            finally
            {
                // Runs on every exit, including the Enter and Cancel paths and failed edits, so
                // listeners always refresh after an edit attempt.
                NodeModifiedEventArgs args = new NodeModifiedEventArgs(this,
                    NodeModifiedEventArgs.EventId.Modified);
                FireNodeModified(args);
            }
        }

        #endregion IEditable Members

        #region Instance Member Data

        protected bool m_paused = false;
        protected String m_prompt = "";
        protected int m_initgetFlags = 0;
        /// <summary>
        /// Starts as None, which IsEnter reads as Enter until a status is set.
        /// </summary>
        protected PromptStatus m_resturnStatus = PromptStatus.None;
        protected InputControlFlags m_inputControlFlags = 0;
        /// <summary>
        /// Stays null unless a constructor, deserialization or ConvertToDefaultValueNode's sources
        /// provide a table. Its keys are local keyword names and its values are global names.
        /// </summary>
        protected Dictionary<String, String> m_keywords = null;
        protected InputModes m_mode = InputModes.NoInput;
        /// <summary>
        /// Empty means ExpectedPlaybackCommand uses the command node above this one.
        /// </summary>
        protected String m_expectedCommand = "";

        //<prompt1: text> <whitespace> <l_brace> <default: text> <r_brace> <prompt2: text>
        private static Regex m_rgxDefaultKeyword = new Regex(
            @"^(?'prompt1'[^<]+)(?<!\s+)\s*<(?'default'[^>]+)>(?'prompt2'.*)", RegexOptions.Compiled);

        #endregion Instance Member Data
    }
}
