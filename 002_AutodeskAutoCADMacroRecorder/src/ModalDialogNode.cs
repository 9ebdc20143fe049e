/*
 * Records one modal dialog by its window title. Because CanAutomated is false, Paused always reads
 * true and its setter ignores every assignment, so the node always reports itself as paused.
 */
using System;
using System.Runtime.Serialization;

namespace Autodesk.AutoCAD.MacroRecorder
{
    [Serializable]
    class ModalDialogNode : BaseNode, IModalDialogNode
    {
        private string m_title;
        public ModalDialogNode(string title)
        {
            m_title = title;
        }

        #region Serialization
        protected ModalDialogNode(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }
        #endregion
        #region Persistence
        protected override void BagExchangeData(bool bSave)
        {
            base.BagExchangeData(bSave);
            BagExchangeDataHelper<string>("m_title", ref m_title, bSave);
            BagExchangeDataHelper<bool>("m_paused", ref m_paused, bSave);
        }
        #endregion

        #region IModalDialogNode Members

        public string Title { get { return m_title; } }

        #endregion

        #region IPausable Members

        public bool CanAutomated
        {
            get { return false; }
        }

        public bool CanPause
        {
            get { return true; }
        }
        private bool m_paused;
        /// <summary>
        /// Example: setting Paused to false returns at the first check, the getter still returns
        /// true and no NodeModified is fired.
        /// </summary>
        public bool Paused
        {
            get
            {
                if (!CanAutomated)
                    return true;
                return m_paused;
            }
            set
            {
                if (!CanAutomated)
                    return;
                if (m_paused == value)
                    return;
                if (value && !CanPause)
                    throw new InvalidOperationException("Cannot pause");
                m_paused = value;
                FireNodeModified();
            }
        }

        #endregion
    }
}
