/*
 * A serializable macro node that holds an entity class GUID and a name, both saved and loaded
 * through BagExchangeData. During playback it runs its children only while an implied (pickfirst)
 * selection is active, and returns Cancel otherwise.
 */
using System;
using System.Runtime.Serialization;
using Autodesk.AutoCAD.Interop;
using Autodesk.AutoCAD.Interop.Common;

namespace Autodesk.AutoCAD.MacroRecorder
{
    [Serializable]
    class OPMObjectFilterNode 
        : CommonNode
        , IOPMObjectFilterNode
        , IInvokable
    {
        protected Guid m_entityGuid;
        protected string m_entityName;

        public OPMObjectFilterNode(Guid entityGuid, string entityName)
        {
            m_entityGuid = entityGuid;
            m_entityName = entityName;
        }

        protected OPMObjectFilterNode(SerializationInfo info, StreamingContext context)
            : base(info, context) 
        {
        }

        protected override void BagExchangeData(bool bSave)
        {
            base.BagExchangeData(bSave);

            // The same keys are used for saving and loading, so renaming a key stops stored macros
            // from restoring that field.
            BagExchangeDataHelper("m_entityGuid", ref m_entityGuid, bSave);
            BagExchangeDataHelper("m_entityName", ref m_entityName, bSave);
        }

        protected override InvokeStatus InvokeImp()
        {
            // A status from CheckCanInvoke other than OK is passed back unchanged, and the
            // children are not run.
            InvokeStatus invStatus = CheckCanInvoke();
            if (invStatus != InvokeStatus.OK)
                return invStatus;

            if (!Autodesk.AutoCAD.Internal.Utils.ImpliedSelectionIsActive)
                return InvokeStatus.Cancel;

            return InvokeChildren();
        }

        #region IOPMObjectFilterNode Members

        public Guid EntityCLSID
        {
            get { return m_entityGuid; }
        }

        public string EntityName
        {
            get { return m_entityName; }
        }

        #endregion
    }
}
