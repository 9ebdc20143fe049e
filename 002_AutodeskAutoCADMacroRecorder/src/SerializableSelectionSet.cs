/*
 * Persists a SelectionSet by wrapping each SelectedObject in a SerializableSelectedObject and
 * exchanging the resulting list as field 0, after the base class data. The save and load branches
 * use the same field slot, so the list written on save is the one the load branch reads back.
 */
using Autodesk.AutoCAD.EditorInput;
using System;
using System.Runtime.Serialization;

namespace Autodesk.AutoCAD.MacroRecorder {
    [Serializable]
    internal sealed class SerializableSelectionSet
                        : SerializableProperty<SelectionSet> {
        public SerializableSelectionSet(SelectionSet o) : base(o) {

        }

        public SerializableSelectionSet(SerializationInfo info,
                                    StreamingContext context)
                        : base(info, context) {

        }

        protected override void PropExchangeData(bool bSave) {
            base.PropExchangeData(bSave);
            ListImp<SerializableSelectedObject> l =
                        new ListImp<SerializableSelectedObject>();
            if (bSave) {
                foreach (SelectedObject o in m_data)
                    l.Add(new SerializableSelectedObject(o));
                ExchangeField(0, ref l, true);
            } else {
                ExchangeField(0, ref l, false);
            }
        }
    }
}
