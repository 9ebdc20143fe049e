/*
 * Records and replays one change made in the property palette. The node keeps the property's
 * identity (name, type, categories, control class id) and its value. COMObjectToObject converts
 * that value from COM form into wrappers: SimplePropertyWrapper for scalars, QuadatorColorType for
 * colors and CollectionPropertyWrapper for arrays. On playback, InvokeImp rebuilds a property
 * identifier through Host, picks a selection mode from the kind of parent node, and hands
 * identifier, value and selected objects to Utils.InvokeOpmSetPropertyValue. PropertyPaletteNode
 * groups such nodes, runs them as children and flushes graphics afterwards; its zero-selection
 * flag steers the mode its children use.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Runtime.Serialization;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Interop.Common;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Runtime;
using Microsoft.VisualBasic;
using OpmModeFlags = Autodesk.AutoCAD.Internal.OPMModeFlags;

namespace Autodesk.AutoCAD.MacroRecorder
{
    [Serializable]
    class CollectionPropertyWrapper : IPropertyValueWrapper
    {
        /// <summary>
        /// Wrapped elements in array order; each one wraps one converted element of the recorded
        /// array.
        /// </summary>
        List<IPropertyValueWrapper> m_value;

        internal CollectionPropertyWrapper(List<IPropertyValueWrapper> coll)
        {
            m_value = coll;
        }

        public object Value
        {
            // Rebuilds a typed array from the element values. If every element value has exactly
            // the first element's type and that type lives in the System namespace, the array uses
            // that type, so two wrapped doubles give a double[]. A double mixed with a string, or
            // COM color objects, give an object[]. An empty or null list yields null.
            get
            {
                DebugUtil.Assert(m_value != null && m_value.Count >= 1);
                if (m_value == null || m_value.Count < 1)
                    return null;

                Type elemType = (AllElementsAreTheSameType()) ?
                    m_value[0].Value.GetType() : typeof(object);

                // The ArrayList starts empty; the zero-length array only seeds it, and ToArray
                // below fixes the element type.
                ArrayList ar = new ArrayList((ICollection)Array.CreateInstance(elemType, 0));
                for (int i = 0; i < m_value.Count; ++i)
                    ar.Add(m_value[i].Value);
                return ar.ToArray(elemType);
            }
            // Assignments are ignored; the elements are fixed when the wrapper is constructed.
            set
            {
            }
        }

        /// <summary>
        /// Joins the elements' own text with ", " and drops the last separator, so elements showing
        /// 1 and 2 give "1, 2". An empty list gives an empty string.
        /// </summary>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization", "CA1305:SpecifyIFormatProvider", MessageId = "System.String.Format(System.String,System.Object,System.Object)")]
        public override string ToString()
        {
            string sAll = string.Empty;
            if (m_value != null && m_value.Count > 0)
            {
                foreach (object p in m_value)
                {
                    sAll = sAll + p.ToString() + ", ";
                }

                // Remove trailing separator
                sAll = sAll.Substring(0, sAll.Length - 2);
            }
            return sAll;
        }

        /// <summary>
        /// Compares exact runtime types, not assignability. It rejects any first type outside the
        /// System namespace, so only built-in element types produce a typed array.
        /// </summary>
        bool AllElementsAreTheSameType()
        {
            DebugUtil.Assert(m_value != null && m_value.Count > 0);
            if (m_value == null || m_value.Count == 0)
                return false;

            Type t = m_value[0].Value.GetType();
            string sNamespace = typeof(object).Namespace;
            if (t.Namespace != sNamespace)
                return false;

            foreach (IPropertyValueWrapper elem in m_value)
            {
                if (elem.Value.GetType() != t)
                    return false;
            }
            return true;
        }
    }

    [Serializable]
    class QuadatorColorType : IPropertyValueWrapper
    {
        /// <summary>
        /// These three fields are all that serialization keeps of a color; the COM object itself is
        /// not serialized and is rebuilt on demand.
        /// </summary>
        protected string m_strBookName;
        protected string m_strColorName;
        protected int m_nEntityColor;
        [System.NonSerialized()]
        protected object m_ComObject;

        internal QuadatorColorType(object value)
        {
            Value = value;
        }

        public object Value
        {
            get
            {
                // After deserialization m_ComObject is null, so a new color object is created from
                // the saved entity color. The color book entry is applied only when both book and
                // color name were saved.
                if (m_ComObject == null)
                {
                    IQuadatorAcCmColor o = new QuadatorAcCmColor();
                    o.EntityColor = m_nEntityColor;
                    if (m_strBookName != null && m_strColorName != null)
                        o.SetColorBookColor(m_strBookName, m_strColorName);
                    m_ComObject = o;
                }
                return m_ComObject;
            }
            set
            {
                // Only IQuadatorAcCmColor values are accepted. Anything else throws, so a recorded
                // color always has the three fields filled.
                IQuadatorAcCmColor o = value as IQuadatorAcCmColor;
                if (o == null)
                    throw new InvalidCastException("Unable to cast to QuadatorAcCmColor");

                m_ComObject = value;
                m_strBookName = o.BookName;
                m_strColorName = o.ColorName;
                m_nEntityColor = o.EntityColor;
            }
        }

        /// <summary>
        /// Reads Value, so a deserialized color is rebuilt first. It then chooses the display text
        /// by color method and, for index colors, by index.
        /// </summary>
        public override string ToString()
        {
            IQuadatorAcCmColor acCmColor = Value as IQuadatorAcCmColor;
            switch (acCmColor.ColorMethod)
            {
            case AcColorMethod.acColorMethodByACI:
            case AcColorMethod.acColorMethodForeground:
                switch (acCmColor.ColorIndex)
                {
                case AcColor.acRed:
                case AcColor.acYellow:
                case AcColor.acGreen:
                case AcColor.acCyan:
                case AcColor.acBlue:
                case AcColor.acMagenta:
                case AcColor.acWhite:
                    {
                        Color clr = Color.FromColorIndex((ColorMethod)acCmColor.ColorMethod, (short)acCmColor.ColorIndex);
                        return clr.ColorNameForDisplay;
                    }
                case AcColor.acByBlock:
                    return Utilities.GetReservedString(ReservedStringEnumType.ByBlock, true);
                case AcColor.acByLayer:
                    return Utilities.GetReservedString(ReservedStringEnumType.ByLayer, true);
                // Any index other than the seven named ones and ByBlock/ByLayer is shown through
                // the COLOR_OTHER template around the index color's display name.
                default:
                    {
                        Color clr = Color.FromColorIndex((ColorMethod)acCmColor.ColorMethod, (short)acCmColor.ColorIndex);
                        string resstr = LocalResources.COLOR_OTHER;
                        return String.Format(resstr, clr.ColorNameForDisplay);
                    }
                }
            case AcColorMethod.acColorMethodByBlock:
                return Utilities.GetReservedString(ReservedStringEnumType.ByBlock, true);
            case AcColorMethod.acColorMethodByLayer:
                return Utilities.GetReservedString(ReservedStringEnumType.ByLayer, true);
            // Any other method, such as an RGB color, shows its color book name when both names
            // are set. Otherwise it shows the display name built from its red, green and blue
            // components.
            default:
                if (acCmColor.BookName != null && acCmColor.ColorName != null)
                    return acCmColor.ColorName;
                else
                {
                    Color clr = Color.FromRgb((byte)acCmColor.Red,
                        (byte)acCmColor.Green, (byte)acCmColor.Blue);
                    return clr.ColorNameForDisplay;
                }
            }
        }
    }

    [Serializable]
    class PropertyInspectorNode : CommonNode,
        IPropertyInspectorNode
    {
        /// <summary>
        /// Converted value; null when the value given to the constructor was null or could not be
        /// converted.
        /// </summary>
        protected IPropertyValueWrapper m_value;
        protected string m_name;
        /// <summary>
        /// The current palette name, a tab, then the identifier's categories; Host passes this
        /// combined string back on playback.
        /// </summary>
        protected string m_categories;
        protected UInt16 m_type;
        protected Guid m_controlGuid;
        /// <summary>
        /// Display text captured at recording; it stays empty unless the identifier supplied a
        /// non-empty one.
        /// </summary>
        protected string m_valueAsString = string.Empty;
        /// <summary>
        /// Extra OPM mode bits OR'ed into the mode chosen during playback; 0 adds none.
        /// </summary>
        protected int m_mode;

        /// <summary>
        /// Copies the identity of a live property identifier; anything that is not an
        /// IAcPiPropertyIdentifier is rejected with ArgumentException.
        /// </summary>
        public PropertyInspectorNode(object host, object value, int mode = 0)
        {
            IAcPiPropertyIdentifier iid = host as IAcPiPropertyIdentifier;
            if (iid == null)
                throw new ArgumentException("Invalid property identifier", "host");

            m_name = iid.Name;
            m_type = iid.Type;
            IAcPpPaletteSet iPpPaletteSet = new AcPpPaletteSet();

            string strPaletteName = string.Empty;
            // Without a current palette, the categories are stored with no palette prefix.
            if (iPpPaletteSet != null)
            {
                IAcPpPalette iPalette = iPpPaletteSet.GetPalette(
                   iPpPaletteSet.CurrentIndex);
                if (iPalette != null)
                    strPaletteName = iPalette.Name + "\t";
            }
            m_categories = strPaletteName + iid.Categories;
            m_controlGuid = iid.ControlCLSID;
            Value = value;
            m_mode = mode;

            if (!string.IsNullOrEmpty(iid.ValueAsString))
                m_valueAsString = iid.ValueAsString;
        }


        //deserialize
        protected PropertyInspectorNode(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }

        /// <summary>
        /// Each field moves in or out of the property bag under its own key, with the direction
        /// chosen by bSave; base data is handled first.
        /// </summary>
        protected override void BagExchangeData(bool bSave)
        {
            base.BagExchangeData(bSave);

            BagExchangeDataHelper<IPropertyValueWrapper>("m_value", ref m_value, bSave);
            BagExchangeDataHelper("m_name", ref m_name, bSave);
            BagExchangeDataHelper("m_type", ref m_type, bSave);
            BagExchangeDataHelper("m_categories", ref m_categories, bSave);
            BagExchangeDataHelper("m_controlGuid", ref m_controlGuid, bSave);
            BagExchangeDataHelper("m_valueAsString", ref m_valueAsString, bSave);
            BagExchangeDataHelper("m_mode", ref m_mode, bSave);
        }

        /// <summary>
        /// Replays the recorded change. Under a command node no selection is used. Under an object
        /// filter node, implied selection must be active and must contain an entity of the filter's
        /// class. Under a zero-selection palette node the zero-selection mode is used; otherwise
        /// the current implied selection is used. The status of the OPM call decides whether the
        /// children run or an error is reported.
        /// </summary>
        [SuppressMessage("Microsoft.Globalization", "CA1305:SpecifyIFormatProvider", MessageId = "System.String.Format(System.String,System.Object)")]
        protected override InvokeStatus InvokeImp()
        {
            InvokeStatus status = CheckCanInvoke();

            if (status != InvokeStatus.OK)
                return status;

            // Host builds a new identifier on each read; this one is only checked for null and
            // then released.
            object host = Host;
            if (host == null)
                throw new ArgumentException("Empty property object", "host");
            // Host creates a new COM object on each read, so this one is released at once.
            Marshal.ReleaseComObject(host);

            string sErrMsg = null;
            Guid filterCLSID = Guid.Empty;
            ObjectIdCollection objIds = new ObjectIdCollection();

            // OPM mode
            OpmModeFlags opmMode = OpmModeFlags.OPM_MODE_SELECTION;
            if (Parent is ICommandNode)
            {
                opmMode = OpmModeFlags.OPM_MODE_NO_SELECTION;
            }
            else if (Parent is IOPMObjectFilterNode)
            {
                IOPMObjectFilterNode opmParent = Parent as IOPMObjectFilterNode;
                DebugUtil.Assert(opmParent != null);
                if (opmParent == null)
                    return InvokeStatus.Cancel;

                filterCLSID = opmParent.EntityCLSID;
                opmMode = OpmModeFlags.OPM_MODE_SELECTION;
                // A missing implied selection cancels here, whereas the fallback branch below
                // returns Continue.
                if (!Utils.ImpliedSelectionIsActive)
                    return InvokeStatus.Cancel;
                if (Util.GetSelection(ref objIds) == false)
                    return InvokeStatus.Cancel;

                using (Transaction trans =
                    Util.curDb().TransactionManager.StartTransaction())
                {
                    try
                    {
                        bool bFound = false;

                        // Each selected object is opened read-only, including objects on locked
                        // layers. The loop stops at the first entity whose class id equals the
                        // filter's.
                        foreach (ObjectId id in objIds)
                        {
                            if (trans.GetObject(id, OpenMode.ForRead, false, true) 
                                    is Autodesk.AutoCAD.DatabaseServices.Entity ent)
                            {
                                if (ent.ClassID == filterCLSID)
                                {
                                    bFound = true;
                                    break;
                                }
                            }
                        }
                        if (bFound == false)
                        {
                            string sObjName = opmParent.EntityName;
                            string strTemplate = LocalResources.OPMERROR_FILTER_OBJECT_NOT_FOUND;
                            sErrMsg = string.Format(strTemplate, sObjName);
                            return WannaContinue(ErrorType.Skippable, sErrMsg);
                        }
                    }
                    finally
                    {
                        // Runs on every exit, including the early return above; nothing was opened
                        // for write.
                        trans.Commit();
                    }
                }
            }
            else if (Parent is IPropertyPaletteNode &&
                ((IPropertyPaletteNode)Parent).IsZeroSelection)
            {
                opmMode = OpmModeFlags.OPM_MODE_ZERO_SELECTION;
            }
            else
            {
                opmMode = OpmModeFlags.OPM_MODE_SELECTION;
                if (!Utils.ImpliedSelectionIsActive)
                    return InvokeStatus.Continue;
                if (Util.GetSelection(ref objIds) == false)
                    return InvokeStatus.Continue;
            }

            // A recorded m_mode of 0 keeps the chosen mode unchanged; any set bits are added to
            // it.
            opmMode |= (OpmModeFlags)m_mode;

            OPMStatus nStatus;
            // A second identifier is built here, passed to the OPM call, and then released until
            // its reference count reaches zero.
            IAcPiPropertyIdentifier iid = Host as IAcPiPropertyIdentifier;
            nStatus = Utils.InvokeOpmSetPropertyValue(iid, Value, objIds, filterCLSID, opmMode);

            // Release the COM object completely
            int cret;
            do
            {
                cret = Marshal.ReleaseComObject(iid);
            } while (cret > 0);
            iid = null;

            // An invalid value, property or name, and a failed or invalid object, are reported as
            // skippable errors through WannaContinue. Success runs the children, and any other
            // status cancels.
            switch (nStatus)
            {
            case OPMStatus.OPM_INVALID_VALUE:
            case OPMStatus.OPM_INVALID_PROPERTY_TO_SET:
            case OPMStatus.OPM_INVALID_PROPERTY_NAME:
                {
                    string strTemplate = LocalResources.OPMERROR_INVALID_PROPERTY;
                    sErrMsg = string.Format(strTemplate, Name);
                    return WannaContinue(ErrorType.Skippable, sErrMsg);
                }
            case OPMStatus.OPM_FAILED:
            case OPMStatus.OPM_INVALID_OBJECT:
                {
                    string strTemplate = LocalResources.OPMERROR_FAILED;
                    sErrMsg = string.Format(strTemplate, Name);
                    return WannaContinue(ErrorType.Skippable, sErrMsg);
                }
            default:
                DebugUtil.Assert(false);
                return InvokeStatus.Cancel;
            case OPMStatus.OPM_OK:
                return InvokeChildren();
            }
        }
        /// <summary>
        /// Shared route for the skippable errors above; the message already carries the property or
        /// entity name.
        /// </summary>
        protected InvokeStatus WannaContinue(ErrorType errType, string sErrMsg)
        {
            return ErrorHandler(errType, sErrMsg, false, true);
        }

        public object Host
        {
            // Each read creates a new COM identifier filled from the stored fields, and the caller
            // releases it, as InvokeImp does. The stored categories include the palette prefix
            // added in the constructor.
            get
            {
                IAcPiPropertyIdentifier host = (IAcPiPropertyIdentifier)
                    new AcPiPropertyIdentifier();
                host.Name = m_name;
                host.Type = m_type;
                host.ControlCLSID = m_controlGuid;
                host.Categories = m_categories;
                return host;
            }
        }

        public object Value
        {
            get
            {
                if (m_value != null)
                    return m_value.Value;
                return null;
            }
            set
            {
                // Every assignment replaces the wrapper, converting the COM value again.
                m_value = COMObjectToObject(value);
            }
        }

        /// <summary>
        /// Picks a wrapper from the Visual Basic type name of the value, which calls Int32 Integer,
        /// Int64 Long and Int16 Short. Colors get QuadatorColorType. Arrays fall to the default
        /// branch, where each element is converted recursively, so a double[] of two items becomes
        /// a CollectionPropertyWrapper of two SimplePropertyWrapper&lt;double&gt;. Any other type
        /// asserts in debug builds and returns null, leaving the node without a value.
        /// </summary>
        internal IPropertyValueWrapper COMObjectToObject(object value)
        {
            if (value == null)
                return null;

            string typeName = Information.TypeName(value);

            switch (typeName)
            {
            case "Boolean":
                return new SimplePropertyWrapper<bool>(value);
            case "Double":
                return new SimplePropertyWrapper<double>(value);
            case "String":
                return new SimplePropertyWrapper<string>(value);
            case "Integer":
                return new SimplePropertyWrapper<int>(value);
            case "Long":
                return new SimplePropertyWrapper<long>(value);
            case "Short":
                return new SimplePropertyWrapper<short>(value);
            case "Byte":
                return new SimplePropertyWrapper<byte>(value);
            case "Char":
                return new SimplePropertyWrapper<char>(value);
            case "IQuadatorAcCmColor":
                return new QuadatorColorType(value);
            case "Nothing":
                return null;
            default:
                if (value.GetType().IsSubclassOf(typeof(Array)))
                {
                    Array arr = value as Array;
                    if (arr != null)
                    {
                        var wrapCollPtr = new List<IPropertyValueWrapper>(arr.Length);
                        foreach (object o in arr)
                        {
                            IPropertyValueWrapper elem = COMObjectToObject(o);
                            // An element of a type that is not listed drops the whole array.
                            if (elem == null)
                                return null;
                            wrapCollPtr.Add(elem);
                        }
                        return new CollectionPropertyWrapper(wrapCollPtr);
                    }
                }
                break;
            }

            DebugUtil.Assert(false, "Unable to convert type: " + typeName);
            return null;
        }

        public string ValueAsString
        {
            get
            {
                // If no display text was captured, this falls back to the wrapped value's text,
                // which is empty when no value was kept.
                if (string.IsNullOrEmpty(m_valueAsString))
                    return (m_value != null) ? m_value.ToString() : string.Empty;
                return m_valueAsString;
            }
            set
            {
                m_valueAsString = value;
            }
        }

        public string Name
        {
            get
            {
                // Note: 160 = NBSP
                // if last character is NBSP display value
                if (m_name[m_name.Length - 1] == 160)
                    return ValueAsString;
                return m_name;
            }
        }

        public string Categories { get { return m_categories; } }
        public UInt16 Type { get { return m_type; } }
    }

    [Serializable]
    class PropertyPaletteNode
        : CommonNode,
          IPropertyPaletteNode
    {
        /// <summary>
        /// Read by child PropertyInspectorNode instances during playback to choose the
        /// zero-selection OPM mode.
        /// </summary>
        bool m_isZeroSelection;

        public PropertyPaletteNode()
        {
        }

        //deserialize
        protected PropertyPaletteNode(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }

        protected override void BagExchangeData(bool bSave)
        {
            base.BagExchangeData(bSave);

            BagExchangeDataHelper("m_isZeroSelection", ref m_isZeroSelection, bSave);
        }

        /// <summary>
        /// Runs the recorded property changes. A Continue result counts as success, while any other
        /// non-OK result is returned at once and skips the graphics flush.
        /// </summary>
        protected override InvokeStatus InvokeImp()
        {
            InvokeStatus nStatus = CheckCanInvoke();
            if (nStatus != InvokeStatus.OK)
                return nStatus;

            nStatus = InvokeChildren();
            if (InvokeStatus.Continue == nStatus)
                nStatus = InvokeStatus.OK;
            else if (nStatus != InvokeStatus.OK)
                return nStatus;

            // Redraws once, after all children have applied their changes.
            Utils.FlushGraphics();
            return nStatus;
        }

        public bool IsZeroSelection
        {
            get{ return m_isZeroSelection; }
            set { m_isZeroSelection = value; }
        }
    }
}
