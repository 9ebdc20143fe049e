/*
 * Records in-place text edits on MText and single-line text as macro nodes and replays them. The
 * abstract base turns the editor's exit status into a node type, holds the text, position, height,
 * rotation and style name that subclasses capture from the entity, and moves all fields through
 * BagExchangeData for saving and loading. Before playback, PreInvokeImp hands the recorded string
 * and a macro mode to IPEEventManager. Each subclass's InvokeImp then either runs a command or
 * builds a new entity from the captured data and posts it to the database, inside a
 * Util.SysVarHelper scope for IPEMODE. It finishes by invoking its child nodes.
 */
using System;
using System.Linq;
using System.Runtime.Serialization;

using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Internal.Reactors;

namespace Autodesk.AutoCAD.MacroRecorder {
    /// <summary>
    /// Base for the MText and text nodes; it holds the data both share, and subclasses fill the
    /// text and geometry fields in their own constructors.
    /// </summary>
    [Serializable]
    internal abstract class InPlaceEditNode : CommonNode, IInPlaceEditNode {
        #region Fields
        /// <summary>
        /// When true, playback asks IPEEventManager for mode 2 (show the editor) instead of mode 1,
        /// and the subclasses skip re-creating the text.
        /// </summary>
        protected bool m_paused = false;
        protected IPENodeType m_type;
        /// <summary>
        /// Set only by subclass constructors; PreInvokeImp forwards it to IPEEventManager before
        /// playback.
        /// </summary>
        protected string m_inPlaceEditString;
        protected IPEEventArgs.IPEExitStatus m_exitStatus;
        protected int m_originalIPEMode = 1;
        protected Point3d m_pt;
        protected double m_textHeight;
        protected double m_rotation;
        protected string m_styleName;
        #endregion
        #region Constructors
        
        /// <summary>
        /// Requires a non-null entity and only classifies the event here; subclasses check the
        /// entity type and copy its properties after this runs.
        /// </summary>
        public InPlaceEditNode(IPEEventArgs e) {
            if (e.Entity == null) {
                throw new ArgumentNullException("e.Entity");
            }
            // The mapping is not one-to-one by name: Text becomes TextString and Textfield becomes
            // Text, so check NodeType values against this switch. Any status not listed becomes
            // None.
            switch (e.ExitStatus) {
                case IPEEventArgs.IPEExitStatus.Mtext:
                    m_type = IPENodeType.MText;
                    // The unboxing cast needs IPEMODE to come back boxed as a short. A value of 0
                    // at record time marks the MText as suppressed, which sends playback down the
                    // entity-rebuild branch.
                    if ((short)Application.GetSystemVariable("IPEMODE") == 0)
                        m_type = IPENodeType.MText_Suppressed;
                    break;
                case IPEEventArgs.IPEExitStatus.MtextEdited:         //We ignore the result in this case always.
                    m_type = IPENodeType.MTextEdited;
                    break;
                case IPEEventArgs.IPEExitStatus.Table:
                    m_type = IPENodeType.Table;
                    break;
                case IPEEventArgs.IPEExitStatus.Text:
                    m_type = IPENodeType.TextString;
                    break;
                case IPEEventArgs.IPEExitStatus.Textfield:
                    m_type = IPENodeType.Text;
                    break;
                case IPEEventArgs.IPEExitStatus.TextCreated:
                    m_type = IPENodeType.ExtraTextCreated;
                    break;
                default:
                    m_type = IPENodeType.None;
                    break;
            }

           
            // The raw status is kept beside the mapped type because the mapping loses detail; for
            // example, Mtext becomes either MText or MText_Suppressed.
            m_exitStatus = e.ExitStatus;
        }
        protected InPlaceEditNode(SerializationInfo info, StreamingContext context) 
            : base(info, context) {
        }
        #endregion
        #region Protected methods
        /// <summary>
        /// One method serves both directions: with bSave true it writes each field under its key,
        /// and with false it reads the key back into the field. Keys must stay the same across
        /// versions of saved macros, and the base data is exchanged first.
        /// </summary>
        protected override void BagExchangeData(bool bSave) {
            base.BagExchangeData(bSave);
            BagExchangeDataHelper<bool>("m_paused", ref m_paused, bSave);
            BagExchangeDataHelper<IPENodeType>("m_type", ref m_type, bSave);
            BagExchangeDataHelper<string>("m_inPlaceEditString", ref m_inPlaceEditString, bSave);
           if ( bSave )
           {
               // On save the enum goes in as its int value; on load the same key is read straight
               // into the enum-typed field.
               int val = (int)m_exitStatus;
               BagExchangeDataHelper<int>("m_exitStatus",ref val, bSave);
           }
           else
            BagExchangeDataHelper<IPEEventArgs.IPEExitStatus>("m_exitStatus",ref m_exitStatus,bSave);
            BagExchangeDataHelper<string>("m_styleName", ref m_styleName, bSave);
            BagExchangeDataHelper<int>("m_originalIPEMode", ref m_originalIPEMode, bSave);
            BagExchangeDataHelper<Point3d>("m_pt", ref m_pt, bSave);
            BagExchangeDataHelper<double>("m_textHeight", ref m_textHeight, bSave);
            BagExchangeDataHelper<double>("m_rotation", ref m_rotation, bSave);
        }
        /// <summary>
        /// If the node cannot run, it reports the error and returns without calling the base, so
        /// nothing is pushed to the editor. Otherwise the string and mode are set before the base
        /// pre-invoke step runs.
        /// </summary>
        protected override void PreInvokeImp() {
            if (!this.CanInvokeImp) {
                RecorderServices.Instance().TaskDialogUtilities.Error(true, LocalResources.CANNOT_CONTINUE_PLAYBACK);
                return;
            }
            IPEEventManager.Instance().invokeSetIPEString(m_inPlaceEditString);
            IPEEventManager.Instance().invokeSetIPEMacroMode(this.Paused ? 2 : 1); //1: enable 2: show editor
            base.PreInvokeImp();
        }
        /// <summary>
        /// Looks the name up in the current drawing's text style table. If the name is not found,
        /// it falls back to the database's current text style, so playback still gets a usable
        /// style id.
        /// </summary>
        protected ObjectId FindTextStyle(string name) {
            Database db = Util.curDb();
            using (Transaction tr = db.TransactionManager.StartTransaction())
            using (var textStyleTable = (TextStyleTable)tr.GetObject(db.TextStyleTableId, OpenMode.ForRead)) {
                // A null name reaches this lookup when the style could not be read at record time
                // or the macro was saved without it.
                if (textStyleTable.Has(name)) {
                    return textStyleTable[name];
                } else {
                    return db.Textstyle;
                }
            }
        }
        #endregion
        #region Public Properties
        /// <summary>
        /// Always true, so the Paused setter never throws in these classes.
        /// </summary>
        public bool CanPause {
            get { return  true; }
        }
        public bool Paused {
            get { return m_paused; }
            set { if(!CanPause) throw new InvalidOperationException("Cannot pause"); m_paused = value; }
        }
        public string InPlaceEditString {
            get { return m_inPlaceEditString; }
        }
        public IPEEventArgs.IPEExitStatus ExitStatus {
            get { return m_exitStatus; }
        }
        /// <summary>
        /// Values that playback branches on: MText and MTextEdited make the MText node run a
        /// command, while ExtraTextCreated makes the text node rebuild a DBText.
        /// </summary>
        public enum IPENodeType {
            None,
            MText,
            Text,
            TextString,
            Table,
            MText_Suppressed,
            MTextEdited,
            ExtraTextCreated,
        }
        public IPENodeType NodeType {
            get { return m_type; }
        }
        public Point3d OriginalPoint {
            get { return m_pt; }
        }
        public double Height {
            get { return m_textHeight; }
        }
        public double Rotation {
            get { return m_rotation; }
        }
        public string StyleName {
            get
            {
                return m_styleName;
            }
        }
        #endregion
    }
    /// <summary>
    /// Captures the full layout of an MText (width, spacing, columns, background) so that playback
    /// can rebuild an equal MText when it does not replay through a command.
    /// </summary>
    [Serializable]
    internal class InPlaceEditMTextNode : InPlaceEditNode {
        #region Fields
        protected double m_width;
        protected AttachmentPoint m_attachment;
        protected double m_lineSpaceDistance;
        protected double m_lineSpaceFactor;
        protected LineSpacingStyle m_lineSpaceStyle;
        protected FlowDirection m_flowDirection;
        protected AnnotativeStates m_annotativeState;
        protected ColumnType m_columnType;
        /// <summary>
        /// These defaults stay in place when the captured MText has no columns or no background
        /// fill, because the constructor reads those properties only when they apply.
        /// </summary>
        protected int m_columnCount = 1; //normally 1
        protected bool m_columnFlowReversed;
        protected double m_columnGutterWidth = 1.0; //normally 1.0
        protected double m_columnWidth = 1.0; //normally 1.0
        protected bool m_columnAutoHeight = true;
        protected double m_height = 1.0; //normally 1.0
        protected bool m_backgroundFill;
        protected bool m_useBackgroundColor;
        protected double m_backgroundScaleFactor = 1.0; //normally 1.0
        protected Color m_backgroundFillColor;
        #endregion
        #region Constructors
        /// <summary>
        /// Throws ArgumentException unless the entity is an MText. The contents are taken with
        /// field codes, so fields survive the round trip.
        /// </summary>
        public InPlaceEditMTextNode(IPEEventArgs e)
            : base(e) {
            MText mtext = e.Entity as MText;
            if (mtext == null) {
                throw new ArgumentException("Unexpected type: " + e.Entity.GetType().FullName, "e.Entity");
            }
            m_inPlaceEditString = mtext.getMTextWithFieldCodes();
            m_pt = mtext.Location;
            m_textHeight = mtext.TextHeight;
            m_rotation = mtext.Rotation;
            // Reading the style name can throw; a null name later makes FindTextStyle fall back to
            // the current style.
            try {
                m_styleName = mtext.TextStyleName;
            } catch (Exception) {
                m_styleName = null;
            }
            m_width = mtext.Width;
            m_attachment = mtext.Attachment;
            m_lineSpaceDistance = mtext.LineSpaceDistance;
            m_lineSpaceFactor = mtext.LineSpacingFactor;
            m_lineSpaceStyle = mtext.LineSpacingStyle;
            m_flowDirection = mtext.FlowDirection;
            m_annotativeState = mtext.Annotative;
            m_columnType = mtext.ColumnType;
            // Column properties are read only for columned MText, and otherwise keep their
            // defaults; for example, NoColumns leaves ColumnCount at 1.
            if (m_columnType != ColumnType.NoColumns) {
                m_columnCount = mtext.ColumnCount;
                m_columnFlowReversed = mtext.ColumnFlowReversed;
                m_columnGutterWidth = mtext.ColumnGutterWidth;
                m_columnWidth = mtext.ColumnWidth;
                m_height = mtext.Height;
            }
            m_backgroundFill = mtext.BackgroundFill;
            if (m_backgroundFill) {
                m_useBackgroundColor = mtext.UseBackgroundColor;
                m_backgroundScaleFactor = mtext.BackgroundScaleFactor;
                m_backgroundFillColor = mtext.BackgroundFillColor;
            }
        }
        protected InPlaceEditMTextNode(SerializationInfo info, StreamingContext context)
            : base(info, context) {
        }
        #endregion
        #region Protected Methods
        /// <summary>
        /// Every field is exchanged even when the constructor did not capture it, so default values
        /// are saved as well.
        /// </summary>
        protected override void BagExchangeData(bool bSave) {
            base.BagExchangeData(bSave);
            BagExchangeDataHelper<double>("m_width", ref m_width, bSave);
            BagExchangeDataHelper<AttachmentPoint>("m_attachment", ref m_attachment, bSave);
            BagExchangeDataHelper<double>("m_lineSpaceDistance", ref m_lineSpaceDistance, bSave);
            BagExchangeDataHelper<double>("m_lineSpaceFactor", ref m_lineSpaceFactor, bSave);
            BagExchangeDataHelper<LineSpacingStyle>("m_lineSpaceStyle", ref m_lineSpaceStyle, bSave);
            BagExchangeDataHelper<FlowDirection>("m_flowDirection", ref m_flowDirection, bSave);
            BagExchangeDataHelper<AnnotativeStates>("m_annotativeState", ref m_annotativeState, bSave);
            BagExchangeDataHelper<ColumnType>("m_columnType", ref m_columnType, bSave);
            BagExchangeDataHelper<int>("m_columnCount", ref m_columnCount, bSave);
            BagExchangeDataHelper<bool>("m_columnFlowReversed", ref m_columnFlowReversed, bSave);
            BagExchangeDataHelper<double>("m_columnGutterWidth", ref m_columnGutterWidth, bSave);
            BagExchangeDataHelper<double>("m_columnWidth", ref m_columnWidth, bSave);
            BagExchangeDataHelper<bool>("m_columnAutoHeight", ref m_columnAutoHeight, bSave);
            BagExchangeDataHelper<double>("m_height", ref m_height, bSave);
            BagExchangeDataHelper<bool>("m_backgroundFill", ref m_backgroundFill, bSave);
            BagExchangeDataHelper<bool>("m_useBackgroundColor", ref m_useBackgroundColor, bSave);
            BagExchangeDataHelper<double>("m_backgroundScaleFactor", ref m_backgroundScaleFactor, bSave);
            BagExchangeDataHelper<Color>("m_backgroundFillColor", ref m_backgroundFillColor, bSave);
        }
        /// <summary>
        /// Sets IPEMODE to 1 when paused and to 0 otherwise, so the popup editor opens only when
        /// paused. Whichever path runs, macro mode is reset to 0 and the children are invoked
        /// afterwards.
        /// </summary>
        protected override InvokeStatus InvokeImp() {
            InvokeStatus res = this.CheckCanInvoke();
            if (res != InvokeStatus.OK) {
                return res;
            }
            using (new Util.SysVarHelper<short>("IPEMODE")) { //suppress popup editor
                Application.SetSystemVariable("IPEMODE", Paused ? 1 : 0);
                if (!Paused) {
                    // ASCTUAL Playback 
                    if (NodeType == IPENodeType.MTextEdited || NodeType == IPENodeType.MText)
                    {
                        CmdUtil.RunCommand("");
                    }

                    else
                    {
                        // For the other types, such as MText_Suppressed, an empty recorded string
                        // creates nothing; otherwise a new MText is built from the captured
                        // values.
                        if(!string.IsNullOrEmpty(this.InPlaceEditString))
                        {
                        MText mtext = new MText();
                        mtext.Location = this.m_pt;
                        mtext.TextHeight = this.m_textHeight;
                        mtext.Rotation = this.m_rotation;
                        mtext.Contents = this.m_inPlaceEditString;
                        mtext.TextStyleId = this.FindTextStyle(this.m_styleName);
                        mtext.Width = this.m_width;
                        mtext.Attachment = this.m_attachment;
                        mtext.LineSpaceDistance = this.m_lineSpaceDistance;
                        mtext.LineSpacingFactor = this.m_lineSpaceFactor;
                        mtext.LineSpacingStyle = this.m_lineSpaceStyle;
                        mtext.FlowDirection = this.m_flowDirection;
                        mtext.Annotative = m_annotativeState;
                        // Column settings are copied only under the same condition used when they
                        // were captured, so default values are never applied to the new MText.
                        if (m_columnType != ColumnType.NoColumns) {
                            mtext.ColumnType = this.m_columnType;
                            mtext.ColumnCount = this.m_columnCount;
                            mtext.ColumnFlowReversed = this.m_columnFlowReversed;
                            mtext.ColumnGutterWidth = this.m_columnGutterWidth;
                            mtext.ColumnWidth = this.m_columnWidth;
                            mtext.Height = this.m_height;
                        }
                        // Background fill is set only when it was on at record time, which leaves
                        // the new MText's own defaults in place otherwise.
                        if (this.m_backgroundFill) {
                            mtext.BackgroundFill = m_backgroundFill;
                            mtext.UseBackgroundColor = this.m_useBackgroundColor;
                            mtext.BackgroundFillColor = this.m_backgroundFillColor;
                            mtext.BackgroundScaleFactor = this.m_backgroundScaleFactor;
                        }
                        Util.PostEntityToDatabase(mtext);
                    }
                    }
                }
                IPEEventManager.Instance().invokeSetIPEMacroMode(0);
                return this.InvokeChildren();
            }
        }
        /// <summary>
        /// Both subclasses return the base class's full name, so MText and text nodes share one
        /// node id.
        /// </summary>
        public override string NodeId {
            get { return typeof(InPlaceEditNode).FullName; }
        }
        #endregion
    }
    /// <summary>
    /// Captures single-line text, including its alignment point and justification, for playback.
    /// </summary>
    [Serializable]
    internal class InPlaceEditTextNode : InPlaceEditNode {
        #region Fields
        protected Point3d m_ptAlignment;
        protected AttachmentPoint m_attachment;
        #endregion
        #region Constructors
        public InPlaceEditTextNode(IPEEventArgs e)
            : base(e) {
            DBText dbText = e.Entity as DBText;
            if (dbText == null) {
                throw new ArgumentException("Unexpected type: " + e.Entity.GetType().FullName, "e.Entity");
            }
            // extra steps for the item from the Content Layout IPE
            if (m_type == InPlaceEditNode.IPENodeType.ExtraTextCreated)
            {
                // Text from this path is stored as plain TextString, while the other types keep
                // field codes.
                m_inPlaceEditString = dbText.TextString;
            }
            else
            {
                m_inPlaceEditString = dbText.getTextWithFieldCodes();
            }
            
            m_pt = dbText.Position;
            m_textHeight = dbText.Height;
            m_rotation = dbText.Rotation;
            try {
                m_styleName = dbText.TextStyleName;
            } catch (Exception) {
                m_styleName = null;
            }
            // Justification is stored in an AttachmentPoint field and written back to Justify
            // during playback.
            m_ptAlignment = dbText.AlignmentPoint;
            m_attachment = dbText.Justify;
        }
        protected InPlaceEditTextNode(SerializationInfo info, StreamingContext context)
            : base(info, context) {
        }
        #endregion
        #region Protected Methods
        protected override void BagExchangeData(bool bSave) {
            base.BagExchangeData(bSave);
            BagExchangeDataHelper<AttachmentPoint>("m_attachment", ref m_attachment, bSave);
            BagExchangeDataHelper<Point3d>("m_ptAlignment", ref m_ptAlignment, bSave);
        }
        /// <summary>
        /// Unlike the MText node, this does not set IPEMODE inside the helper scope. Only
        /// ExtraTextCreated rebuilds a DBText; every other type runs the recorded string as a
        /// command. Macro mode is reset to 0 only in the rebuild branch.
        /// </summary>
        protected override InvokeStatus InvokeImp() {
            InvokeStatus res = this.CheckCanInvoke();
            if (res != InvokeStatus.OK) {
                return res;
            }
            using (new Util.SysVarHelper<short>("IPEMODE")) { //suppress popup editor
                if (!Paused) {
                    if (m_type == InPlaceEditNode.IPENodeType.ExtraTextCreated) {
                        DBText dbText = new DBText();
                        dbText.Position = this.m_pt;
                        dbText.Height = this.m_textHeight;
                        dbText.Rotation = this.m_rotation;
                        dbText.TextString = this.m_inPlaceEditString;
                        dbText.TextStyleId = this.FindTextStyle(this.m_styleName);
                        dbText.Justify = this.m_attachment;
                        // The alignment point is applied only for justifications other than
                        // BaseLeft; with BaseLeft, Position alone places the text.
                        if (this.m_attachment != AttachmentPoint.BaseLeft) {
                            dbText.AlignmentPoint = this.m_ptAlignment;
                        }
                        Util.PostEntityToDatabase(dbText);
                        IPEEventManager.Instance().invokeSetIPEMacroMode(0);
                    } else {
                        CmdUtil.RunCommand(this.m_inPlaceEditString);
                    }
                }
                return this.InvokeChildren();
            }
        }
        /// <summary>
        /// Returns the base class's name, the same id the MText node uses.
        /// </summary>
        public override string NodeId {
            get { return typeof(InPlaceEditNode).FullName; }
        }
        #endregion
    }
}
