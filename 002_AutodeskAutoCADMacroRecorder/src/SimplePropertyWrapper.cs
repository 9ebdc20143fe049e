/*
 * Boxes a property value of type T behind IPropertyValueWrapper; the setter casts to T, so a value
 * of another type throws. ToString formats doubles as distances through
 * Converter.DistanceToString, other values with their own ToString, and null as an empty string.
 */
using Autodesk.AutoCAD.Runtime;
using System;
namespace Autodesk.AutoCAD.MacroRecorder {
    [Serializable]
    internal class SimplePropertyWrapper<T> : IPropertyValueWrapper {
        T m_value;

        #region Public Functions
        internal SimplePropertyWrapper(Object value) { Value = value; }
        #endregion


        #region Properties
        public object Value {
            get { return m_value; }
            set { m_value = (T)value; }
        }
        #endregion


        public override string ToString() {
            if (m_value is double) {
                return Converter.DistanceToString(Convert.ToDouble(m_value));
            }
            if (m_value != null)
              return m_value.ToString();
            return string.Empty;
        }
    }
}
