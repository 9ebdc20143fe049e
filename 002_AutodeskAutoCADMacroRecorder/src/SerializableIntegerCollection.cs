/*
 * Persists an IntegerCollection by flattening it into a ListImp<int> exchanged as field 0, after
 * the base class has exchanged its own data. Saving copies the values out in enumeration order,
 * and loading replaces m_data with a fresh collection filled in that same order, so [3, 7, 7]
 * round-trips with its order and duplicates kept.
 */
using Autodesk.AutoCAD.Geometry;
using System;
using System.Runtime.Serialization;

namespace Autodesk.AutoCAD.MacroRecorder {
    [Serializable]
    internal sealed class SerializableIntegerCollection
                        : SerializableProperty<IntegerCollection> {
        public SerializableIntegerCollection(IntegerCollection o) : base(o) {

        }

        public SerializableIntegerCollection(SerializationInfo info,
                                    StreamingContext context)
                        : base(info, context) {

        }

        protected override void PropExchangeData(bool bSave) {
            base.PropExchangeData(bSave);
            ListImp<int> ids = new ListImp<int>();
            if (bSave) {
                int id;
                IntegerCollectionEnumerator it = m_data.GetEnumerator();
                while (it.MoveNext()) {
                    id = it.Current;
                    ids.Add(id);
                }
                ExchangeField(0, ref ids, true);
            } else {
                ExchangeField(0, ref ids, false);
                m_data = new IntegerCollection();
                foreach (int id in ids) {
                    m_data.Add(id);
                }
            }
        }
    }
}
