/*
 * A state item for one AutoCAD system variable, identified by its name. Get reads the variable's
 * current value through the application, and Set writes a value back. The name is serialized
 * together with the base class data.
 */
using System;
using System.Runtime.Serialization;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.ApplicationServices;
using AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace Autodesk.AutoCAD.MacroRecorder
{
    [Serializable]
    public class SysvarState : BaseStateItem<object>
    {
        protected string m_key = null;

        /// <summary>
        /// The key must be non-empty; the override value and the default flag are passed to the
        /// base.
        /// </summary>
        public SysvarState(string key, object overrideValue, bool bForceDefault)
            : base(overrideValue, bForceDefault)
        {
            DebugUtil.Assert(key != null);
            m_key = key;
            DebugUtil.Assert(!string.IsNullOrEmpty(m_key));
        }

        public SysvarState(string key)
        {
            DebugUtil.Assert(key != null);
            m_key = key;
            DebugUtil.Assert(!string.IsNullOrEmpty(m_key));
        }

        protected SysvarState(SerializationInfo info, StreamingContext context)
           : base(info, context)
        {
            // Reads the name back under the same key that GetObjectData writes.
            m_key = info.GetValue("m_key", typeof(string)) as string;
        }

        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            info.AddValue("m_key", m_key);
        }

        public string Sysvar
        {
            get {return m_key;}
        }

        public override object Get()
        {

            // Getting SysVars does not take much time
            // So there is no reason to delay it and provoke memory corruptions,
            //  in case we do it in another thread.
            //
            return AcApp.GetSystemVariable(m_key);
        }

        protected override void Set(object value)
        {
            // A null value means there is nothing to write; a value equal to the current one is
            // also skipped, so no redundant write is made.
            if (value == null)
                return;

            if (!value.Equals(Get()))
            {
                AcApp.SetSystemVariable(m_key, value);
            }
        }
    }
}
