/*
 * Wraps an AutoCAD Color so it can pass through .NET serialization while writing only what is
 * needed to rebuild it. GetObjectData and the protected constructor must agree on keys: first a
 * flag for a named color, then either the book and color names, or the color method followed by
 * RGB bytes for ByColor or a color index for any other method.
 */
using Autodesk.AutoCAD.Colors;
using System;
using System.Runtime.Serialization;

namespace Autodesk.AutoCAD.MacroRecorder {
    [Serializable]
    internal class SerializableAcCmColor : ISerializable {
        /// <summary>
        /// Kept out of default field serialization; because the class implements ISerializable, the
        /// color is written and restored only through the key scheme below.
        /// </summary>
        [NonSerializedAttribute]
        private Color m_color;

        #region Public Functions
        public SerializableAcCmColor(Color color) { m_color = color; }

        public Color Data {
            get { return m_color; }
            set { m_color = value; }
        }
        #endregion

        #region Serialization
        // The special constructor is used to deserialize values. 
        protected SerializableAcCmColor(SerializationInfo info,
                                    StreamingContext context) {
            bool hasColorName = (bool)info.GetValue("HasColorName",
                                                     typeof(bool));
            // Named colors are rebuilt from their names alone, so the method and index keys are
            // never read on this branch; note that FromNames takes the name before the book.
            if (hasColorName) {
                string book = (string)info.GetValue("ColorBookName",
                                                     typeof(string));
                string name = (string)info.GetValue("ColorName",
                                                     typeof(string));
                m_color = Color.FromNames(name, book);
            } else {
                ColorMethod cm = (ColorMethod)info.GetValue("ColorMethod",
                                                    typeof(int));
                // For example, a ByColor value of 255,0,0 comes back from the three byte keys,
                // while a ByLayer or indexed color is rebuilt from its method plus the stored
                // index.
                if (cm == ColorMethod.ByColor) {
                   
                    byte r = (byte)info.GetValue("Red",
                               typeof(byte));
                    byte g = (byte)info.GetValue("Green",
                                typeof(byte));
                    byte b = (byte)info.GetValue("Blue",
                                typeof(byte));

                    m_color = Color.FromRgb(r, g, b);
                } else {
                    m_color = Color.FromColorIndex(cm, (short)
                        info.GetValue("ColorIndex", typeof(short)));
                }
            }
        }
                                            

        // Implement this method to serialize data. The method is called 
        // on serialization.
        public virtual void GetObjectData(SerializationInfo info, 
                                          StreamingContext context) {
            info.AddValue("HasColorName", m_color.HasColorName);
            if (m_color.HasColorName)
                info.AddValue("ColorBookName", m_color.BookName);
            if (m_color.HasColorName)
                info.AddValue("ColorName", m_color.ColorName);
            else {
                info.AddValue("ColorMethod", m_color.ColorMethod);
                if (m_color.ColorMethod == ColorMethod.ByColor) {
                    info.AddValue("Red", m_color.Red);
                    info.AddValue("Green", m_color.Green);
                    info.AddValue("Blue", m_color.Blue);
                } else {
                    info.AddValue("ColorIndex", m_color.ColorIndex);
                }
            }
        }
        #endregion
    }
}
