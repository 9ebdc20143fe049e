/*
 * Holds one piece of application state in three forms: the value captured while recording (the
 * override), the value captured before playback (the original), and the live value that subclasses
 * read through Get and write through Set. GetAt copies the live value into one of the two stored
 * slots, SetAs writes a stored slot back, and HasChanged compares any two of the three. Only the
 * override value takes part in serialization. Types that are not serializable go through
 * SerializerUtil in both directions.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.Serialization;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Interop.Common;
using Autodesk.AutoCAD.Runtime;
using Microsoft.Win32;
using Microsoft.VisualBasic;
using QUADATOR = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using OpmModeFlags = Autodesk.AutoCAD.Internal.OPMModeFlags;

namespace Autodesk.AutoCAD.MacroRecorder
{
    [Serializable]
    abstract public class BaseStateItem<V>
        : IStateItem, ISerializable where V : class
    {
        protected V m_originalValue;
        protected V m_overrideValue;
        /// <summary>
        /// When true, GetAt(Recording) keeps the override given to the constructor instead of
        /// replacing it with the live value.
        /// </summary>
        protected bool m_bForceDefault;

        public BaseStateItem()
        {

        }

        public BaseStateItem(V overrideValue, bool bForceDefault)
        { 
            m_overrideValue = overrideValue;
            m_bForceDefault = bForceDefault;
        }
        /// <summary>
        /// Reads back what GetObjectData wrote. A stored value that SerializerUtil can turn back
        /// into its live form is converted; otherwise it is cast to V, and a failed cast leaves the
        /// override null. The original value and the force-default flag are not restored.
        /// </summary>
        protected BaseStateItem(SerializationInfo info, StreamingContext context)
        {
            // Override serialization for specific optional SysVar types
            object value = info.GetValue("m_overrideValue", typeof(object));
            object newOverride;
            if (value != null &&
                SerializerUtil.TryGetNonSeriliazableObject(value.GetType(), value, out newOverride))
                m_overrideValue = (V)newOverride;
            else
                try
                {
                    m_overrideValue = (V)value;
                }
                catch (InvalidCastException)
                {
                }
        }
        public virtual void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            if (typeof(V).IsSerializable)
            {
                info.AddValue("m_overrideValue", m_overrideValue);
            }
            else
            {
                // Override serilization for specific optional SysVar types
                object newOverride;
                SerializerUtil.TryCreateSeriliazableObject(typeof(V), m_overrideValue, out newOverride);
                info.AddValue("m_overrideValue", newOverride);
            }
        }

        /// <summary>
        /// Each flag picks a value: Recording picks the override, Playback the original, and
        /// Current a fresh Get. Two nulls count as unchanged and one null as changed; otherwise
        /// Equals decides. For example, an override of 1 against a live 0 gives true.
        /// </summary>
        public virtual bool HasChanged(StateFlag s1, StateFlag s2)
        {
            // A state compared with itself has not changed.
            if (s1.Equals(s2))
                return false;

            V value1 = default(V);
            V value2 = default(V);

            switch (s1)
            {
            case StateFlag.Recording:
                value1 = OverrideValue;
                break;
            case StateFlag.Playback:
                value1 = OriginalValue;
                break;
            case StateFlag.Current:
                value1 = (V)Get();
                break;
            }

            switch (s2)
            {
            case StateFlag.Recording:
                value2 = OverrideValue;
                break;
            case StateFlag.Playback:
                value2 = OriginalValue;
                break;
            case StateFlag.Current:
                value2 = (V)Get();
                break;
            }

            if (value1 == null && value2 == null)
                return false;
            if (value1 == null || value2 == null)
                return true;
            else
                return !value1.Equals(value2);
        }

        /// <summary>
        /// Current, or any other flag, leaves both stored slots untouched.
        /// </summary>
        public virtual void GetAt(StateFlag flag)
        {
            switch (flag)
            {
            case StateFlag.Recording:
                if (m_bForceDefault == false)
                    m_overrideValue = (V)Get();
                break;
            case StateFlag.Playback:
                m_originalValue = (V)Get();
                break;
            }
        }

        /// <summary>
        /// Returns null here, so until a subclass overrides this, Current compares as null and
        /// GetAt stores null.
        /// </summary>
        public virtual object Get()
        {
            return null;
        }


        /// <summary>
        /// Any flag other than Recording and Playback writes nothing.
        /// </summary>
        public void SetAs(StateFlag flag)
        {
            if (flag == StateFlag.Recording)
                Set(m_overrideValue);
            else if (flag == StateFlag.Playback)
                Set(m_originalValue);
        }

        protected virtual void Set(object value)
        {
        }

        public V OriginalValue { get { return m_originalValue; } }
        public V OverrideValue
        {
            get { return m_overrideValue; }
            set { m_overrideValue = value; }
        }
    };
}
