/*
 * Provides the recorder's single process-wide service object, which is created and initialized on
 * the first Instance call. Initialize registers the default event-source types, hooks the document
 * manager's events, creates the macro manager and harvests macros from the search paths. CleanUp
 * detaches those handlers and calls UpdateRegistry on the macro manager. Each Document maps to one
 * DocumentData in m_docs, which is created on document creation, activation or lookup and removed
 * when the document is about to be destroyed. Changes to documents, event-source types and flags
 * reach subscribers through the Fire methods.
 */
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Internal.PreviousInput;

namespace Autodesk.AutoCAD.MacroRecorder
{
    public class RecorderServices : IRecorderServices
    {
        // Singleton design pattern
        //
        private static RecorderServices m_this;
        /// <summary>
        /// The constructor is private, so instances come only from Instance; the assert flags a
        /// second construction.
        /// </summary>
        private RecorderServices()
        {
            DebugUtil.Assert(m_this == null);
        }
        /// <summary>
        /// Handlers are attached before the Adds so each default type raises EventSourceAdded, but
        /// this runs inside the first Instance call, so no outside code can have subscribed yet.
        /// </summary>
        private void Initialize()
        {
            m_eventSourceTypes.ItemAdded += new CollectionEventHandler<Type>(m_eventSourceTypes_ItemAdded);
            m_eventSourceTypes.ItemRemoved += new CollectionEventHandler<Type>(m_eventSourceTypes_ItemRemoved);

            m_eventSourceTypes.Add(typeof(CommandLineEventSource));
            m_eventSourceTypes.Add(typeof(OPMObjectFilterEventSource));
            m_eventSourceTypes.Add(typeof(PropertyInspectorEventSource));
            m_eventSourceTypes.Add(typeof(ModalDialogEventSource));
            m_eventSourceTypes.Add(typeof(InPlaceEditEventSource));
            m_eventSourceTypes.Add(typeof(ViewChangeEventSource));
            m_eventSourceTypes.Add(typeof(CommandLineInputEventSource));
            m_eventSourceTypes.Add(typeof(ToolPaletteItemEventSource));
            m_eventSourceTypes.Add(typeof(SysVarEventSource));
            m_eventSourceTypes.Add(typeof(UcsEventSource));
            m_eventSourceTypes.Add(typeof(LayoutEventSource));

            Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.DocumentBecameCurrent
                                += new DocumentCollectionEventHandler(documentBecameCurrent);
            Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.DocumentCreated
                                += new DocumentCollectionEventHandler(documentCreated);
            Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.DocumentToBeDestroyed
                                += new DocumentCollectionEventHandler(documentToBeDestroyed);

            // The macro manager is given this service object, and all flags start enabled before
            // macros are harvested.
            m_taskDialogUtil = new TaskDialogUtil();
            m_macros = new MacroManager(this);
            m_flags = RecorderFlags.EnableAll;
            m_macros.HarvestMacros(MacroManager.MacroSearchFlag.eFromSearchPaths);
        }

        /// <summary>
        /// Keys are the Document objects themselves, so each document has at most one DocumentData.
        /// </summary>
        Dictionary<Autodesk.AutoCAD.ApplicationServices.Document, DocumentData> m_docs
                            = new Dictionary<Autodesk.AutoCAD.ApplicationServices.Document, DocumentData>();

        /// <summary>
        /// Removing freshly built delegates still detaches the originals, because delegate equality
        /// compares target and method.
        /// </summary>
        internal void CleanUp()
        {
            m_eventSourceTypes.ItemAdded -= new CollectionEventHandler<Type>(m_eventSourceTypes_ItemAdded);
            m_eventSourceTypes.ItemRemoved -= new CollectionEventHandler<Type>(m_eventSourceTypes_ItemRemoved);

            Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.DocumentBecameCurrent
                                -= new DocumentCollectionEventHandler(documentBecameCurrent);
            Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.DocumentCreated
                                -= new DocumentCollectionEventHandler(documentCreated);
            Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.DocumentToBeDestroyed
                                -= new DocumentCollectionEventHandler(documentToBeDestroyed);

            m_macros.UpdateRegistry();
        }
        /// <summary>
        /// A document not yet in m_docs gets its entry created here, so Switched is sent with a
        /// data object even if no Opened was seen for it.
        /// </summary>
        private void documentBecameCurrent(object sender,
                                   DocumentCollectionEventArgs e)
        {
            Document doc = e.Document;
            if (doc != null)
            {
                DocumentData docData = null;
                if (m_docs.ContainsKey(doc))
                    docData = m_docs[doc];
                else
                {
                    docData = new DocumentData(this, doc);
                    m_docs.Add(doc, docData);
                }

                if (!DebugUtil.Verify(null != docData))
                    return;

                FireCurrentDocumentChanged(this,
                    new DocumentEventArgs(docData, DocumentEventArgs.EventId.Switched));
            }
        }
        /// <summary>
        /// A creation notice for a document already known is ignored; only a new entry raises
        /// Opened.
        /// </summary>
        private void documentCreated(object sender,
                                   DocumentCollectionEventArgs e)
        {
            Document doc = e.Document;
            if (doc != null && !m_docs.ContainsKey(doc))
            {
                DocumentData docData = new DocumentData(this, doc);
                m_docs.Add(doc, docData);

                FireCurrentDocumentChanged(
                    this,
                    new DocumentEventArgs(docData, DocumentEventArgs.EventId.Opened)
                );
            }
        }
        /// <summary>
        /// The entry is removed before subscribers get Closing, so during those handlers
        /// GetDocumentData(doc, true) returns null, while GetDocumentData(doc) would create and
        /// store a fresh entry.
        /// </summary>
        private void documentToBeDestroyed(object sender,
                                        DocumentCollectionEventArgs e)
        {
            Document doc = e.Document;
            if (doc != null && m_docs.ContainsKey(doc))
            {
                DocumentData docData = m_docs[doc];
                m_docs.Remove(doc);

                if (docData != null)
                {
                    FireCurrentDocumentChanged(
                        this,
                        new DocumentEventArgs(docData, DocumentEventArgs.EventId.Closing)
                    );
                }

                docData.cleanup();
            }
        }

        // -----------------------------------------------

        private void m_eventSourceTypes_ItemAdded(object sender, CollectionEventArgs<Type> ea)
        {
            // Additions made by outside callers through EventSourceTypes also come through here
            // and are relayed to EventSourceAdded.
            FireEventSourceAdded(this, new EventSourceEventArgs(ea.Item));
        }

        private void m_eventSourceTypes_ItemRemoved(object sender, CollectionEventArgs<Type> ea)
        {
            FireEventSourceRemoved(this, new EventSourceEventArgs(ea.Item));
        }

        // ReSharper disable InconsistentNaming
        public static IRecorderServices Instance()
        {
            // The first call constructs and initializes the object; later calls return that same
            // object without running Initialize again.
            if (m_this == null)
            {
                m_this = new RecorderServices();
                m_this.Initialize();
            }
            return m_this;
        }

        // instance methods ------------------------------

        private MacroManager m_macros;
        private RecorderFlags m_flags;
        private TaskDialogUtil m_taskDialogUtil;
        /// <summary>
        /// This field is initialized at its declaration so the list exists before Initialize
        /// attaches handlers to it.
        /// </summary>
        private ListWithEvents<Type> m_eventSourceTypes = new ListWithEvents<Type>();

        // event implementation --------------------------

        #region IRecorderServices Members
        // ReSharper disable UseDelegateOperators
        public event CurrentDocumentChangedEventHandler CurrentDocumentChanged;
        public event NodeModifiedEventHandler NodeModified;
        public event RecorderStateChangedEventHandler RecorderStateChanged;
        public event EventSourceChangedEventHandler EventSourceAdded;
        public event EventSourceChangedEventHandler EventSourceRemoved;
        public event RecorderFlagsChangedEventHandler RecorderFlagsChanged;

        // ReSharper disable ParameterHidesMember
        internal virtual void FireCurrentDocumentChanged(object sender, DocumentEventArgs ea)
        {
            // The sender argument is not used: subscribers always receive this service object as
            // the sender.
            if (CurrentDocumentChanged != null)
            {
                CurrentDocumentChanged(this, ea);
            }
        }

        internal virtual void FireNodeModified(object sender, NodeModifiedEventArgs ea)
        {
            if (NodeModified != null)
            {
                NodeModified(sender, ea);
            }
        }

        /// <summary>
        /// The recorder passed in becomes the event sender, with empty EventArgs.
        /// </summary>
        internal virtual void FireRecorderStateChanged(object recorder)
        {
            if (RecorderStateChanged != null)
            {
                RecorderStateChanged(recorder, new EventArgs());
            }
        }

        internal virtual void FireEventSourceAdded(object sender, EventSourceEventArgs ea)
        {
            if (EventSourceAdded != null)
            {
                EventSourceAdded(sender, ea);
            }
        }
        internal virtual void FireEventSourceRemoved(object sender, EventSourceEventArgs ea)
        {
            if (EventSourceRemoved != null)
            {
                EventSourceRemoved(sender, ea);
            }
        }
        internal virtual void FireRecorderFlagsChanged(object sender, EventArgs ea)
        {
            if (RecorderFlagsChanged != null)
            {
                RecorderFlagsChanged(this, ea);
            }
        }

        #endregion

        /// <summary>
        /// Uses the current document; when there is none it returns null instead of creating
        /// anything.
        /// </summary>
        public IDocumentData GetDocumentData()
        {
            Document doc = Util.curDoc();
            if (doc == null)
                return null;

            return GetDocumentData(doc, false);
        }

        public IDocumentData GetDocumentData(Document doc)
        {
            return GetDocumentData(doc, false);
        }

        /// <summary>
        /// This is a lookup-or-create. With findExistingOnly false, a missing document gets a new
        /// DocumentData stored in m_docs, and no event is fired. With findExistingOnly true, a
        /// missing document returns null. A null doc returns null.
        /// </summary>
        public IDocumentData GetDocumentData(Document doc, bool findExistingOnly)
        {
            if (!DebugUtil.Verify(doc != null))
                return null;

            DocumentData ret;
            if (!m_docs.TryGetValue(doc, out ret))
            {
                if (findExistingOnly)
                    return null;

                m_docs[doc] = ret = new DocumentData(this, doc);
            }

            return ret;
        }

        /// <summary>
        /// The live list is returned, so callers that add or remove types trigger EventSourceAdded
        /// and EventSourceRemoved.
        /// </summary>
        public IList<Type> EventSourceTypes
        {
            get {return m_eventSourceTypes;}
        }

        public IMacroManager Macros
        {
            get {return m_macros;}
        }

        public RecorderFlags RecorderFlags
        {
            get {return m_flags;}
            // Every assignment fires RecorderFlagsChanged, even when the new value equals the old
            // one.
            set
            {
                m_flags = value;
                FireRecorderFlagsChanged(this, new EventArgs());
            }
        }

        public TaskDialogUtil TaskDialogUtilities
        {
            get {return m_taskDialogUtil;}
        }

        /// <summary>
        /// A null handler and an Error severity both cancel without consulting the handler; any
        /// other severity lets the handler decide, with bfromOPM passed through.
        /// </summary>
        public InvokeStatus HandleError(IErrorHandler errObject, bool bfromOPM)
        {
            if (errObject == null)
                return InvokeStatus.Cancel;

            if (errObject.Severity == ErrorType.Error)
                return InvokeStatus.Cancel;

            return errObject.HandleIt(bfromOPM);
        }
    }
}
