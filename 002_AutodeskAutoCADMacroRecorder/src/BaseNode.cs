/*
 * Defines the serializable tree node that macro steps are built from. Each node keeps a property
 * bag, an owned child list and a link to its parent, and that link is rebuilt rather than
 * serialized. Derived classes move their fields in and out of the bag through BagExchangeData,
 * which runs before the bag is written and after it is read or copied. Structural changes go
 * through ChildList, whose Insert and RemoveAt keep the parent link and the Parent setter's checks
 * in step. Change notifications climb from a node through all its ancestors, and playback by
 * default runs the invokable children in order and stops at the first failure.
 */
using System;
using System.Collections;
using System.IO;
using Microsoft.Win32;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.Collections.Generic;
using System.Windows.Markup;
using System.Windows;
using Microsoft.VisualBasic.Devices;

using Autodesk.AutoCAD.Interop.Common;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Publishing;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Windows;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Internal.Reactors;
using Autodesk.AutoCAD.ApplicationServices.Core;


namespace Autodesk.AutoCAD.MacroRecorder
{
	[Serializable]
	public class BaseNode : INode, ISerializable, IExtensibleDataObject
	{
		/// <summary>
		/// Not serialized; after loading, the ChildList Owner setter restores it on each child.
		/// </summary>
		[NonSerialized]
		private BaseNode m_parent;
		private ChildList m_children;
		private PropertyBag m_propertyBag;
                private ExtensionDataObject extensionDataObject_value;

		public BaseNode()
		{
			m_children = new ChildList(this);
			// create the bag when the class is created
			m_propertyBag = new PropertyBag();
		}

		/// <summary>
		/// Takes over another node's data and children, so node must be a BaseNode. Children are
		/// moved, not copied, and the source ends up with an empty child list.
		/// </summary>
		public BaseNode(ref INode node)
		{
			BaseNode other = node as BaseNode;
			m_propertyBag = new PropertyBag();
			foreach (string key in other.Properties.Keys)
				m_propertyBag[key] = other.Properties[key];
			// Pulls the copied bag entries into this type's fields, as the deserialization
			// constructor does.
			BagExchangeData(false);
			m_children = new ChildList(this);

			// Takes from the end and inserts at the front so order is kept: for [A,B,C], C then B
			// then A are moved, giving [A,B,C]. Removing first clears each child's parent, which
			// Insert requires.
			while (other.Children.Count > 0)
			{
				INode child = other.Children[other.Children.Count - 1];
				other.Children.Remove(child);
				m_children.Insert(0, child);
			}
			// Reassigns each child's parent field directly, without the Parent setter's checks or
			// events.
			m_children.Owner = this;
		}

		protected BaseNode(SerializationInfo info, StreamingContext context)
		{
			if (info == null)
				throw new ArgumentNullException( "info" );
			m_propertyBag = (PropertyBag)info.GetValue( "PropertyBag", typeof( PropertyBag ) );
			// Fields are restored from the bag before the child list is read; a derived override
			// runs here, before the derived constructor body.
			BagExchangeData(false);
			m_children = (ChildList)info.GetValue( "ChildList", typeof( ChildList ) );
			// The owner and each child's parent are not serialized, so they are relinked here.
			m_children.Owner = this;
		}

		protected virtual void BagExchangeData(bool bSave)
		{
		}

		/// <summary>
		/// On save, copies value into the bag under membername. On load, value is overwritten only
		/// when the key exists, so a field missing from the bag keeps the value it already holds.
		/// </summary>
		protected void BagExchangeDataHelper<T>( string membername, ref T value, bool bSave )
		{
			string name = membername;
			if( bSave )
			{
				m_propertyBag.Add( name, value );
			}
			else if(m_propertyBag.ContainsKey(name))
			{
				value = (T)m_propertyBag.GetValue( name );
			}
		}

		public virtual void GetObjectData(SerializationInfo info, StreamingContext context)
		{
                  if( info == null )
                    throw new ArgumentNullException( "info" );
          
                  // Fields must be pushed into the bag first, or the stored bag would hold stale
                  // values.
                  BagExchangeData(true);
          
                  info.AddValue( "PropertyBag", m_propertyBag );
					info.AddValue("ChildList", m_children);
       	}


          public ExtensionDataObject ExtensionData
          {
              get { return extensionDataObject_value; }
              set { extensionDataObject_value = value; }
          }
  
          [OnDeserializing]
          internal void OnDeserializingMethod(StreamingContext context)
          {
          }
          
          /// <summary>
          /// Returns null when the stream is null or the deserialized object is not an INode.
          /// </summary>
          public static INode Load(Stream stream)
          {
                if( !DebugUtil.Verify( stream != null ) ) return null;
                object gotNode = MacroManager.Formatter.Deserialize(stream);
                if( DebugUtil.Verify( gotNode is INode ) ) return gotNode as INode;
                return null;
          }
          
          public void Save(Stream stream)
          {
                if( !DebugUtil.Verify( stream != null ) ) return;
                MacroManager.Formatter.Serialize(stream, this);
          }

		/// <summary>
		/// Makes a deep copy by a serialization round trip through memory. The copy has no parent
		/// and no event subscribers, because only the bag and child list are written.
		/// </summary>
		public INode Clone()
		{
                MemoryStream stream = new MemoryStream();
                Save(stream);
                stream.Flush();
                // Rewinds so Load reads from the start of what Save wrote.
                stream.Seek( 0L, SeekOrigin.Begin );
                return Load( stream );
		}

		private NodeModifiedEventHandler m_evHandler;
		public event NodeModifiedEventHandler NodeModified
		{
			add
			{
				NodeModifiedEventHandler handler = m_evHandler;
				NodeModifiedEventHandler prev;
                                // If another thread changed the handler between the read and the
                                // exchange, CompareExchange returns the newer value and the
                                // combine is retried on it.
                                do {
                                        prev = handler;
                                        NodeModifiedEventHandler comb = (NodeModifiedEventHandler)System.Delegate.Combine(prev, value);
                                        handler = System.Threading.Interlocked.CompareExchange(ref m_evHandler, comb, prev);
                                } while (handler != prev);

			}

			remove
			{
				NodeModifiedEventHandler handler = m_evHandler;
				NodeModifiedEventHandler prev;
                                do {
                                        prev = handler;
                                        NodeModifiedEventHandler comb = (NodeModifiedEventHandler)System.Delegate.Remove(prev, value);
                                        handler = System.Threading.Interlocked.CompareExchange(ref m_evHandler, comb, prev);
                                } while (handler != prev);
			}
		}

		protected virtual void FireNodeModified( NodeModifiedEventArgs ea )
		{
			// This node's handlers run first, then the same args go to each ancestor in turn up to
			// the root, so a root subscriber hears of changes anywhere in the tree.
			if( m_evHandler != null ) m_evHandler.Invoke( this, ea );
			if( m_parent != null ) m_parent.FireNodeModified( ea );
		}

		protected virtual void FireNodeModified( NodeModifiedEventArgs.EventId id )
		{
			NodeModifiedEventArgs ea = new NodeModifiedEventArgs(this, id);
			FireNodeModified(ea);
		}

		protected virtual void FireNodeModified()
		{
			FireNodeModified(NodeModifiedEventArgs.EventId.Modified);
		}


		/// <summary>
		/// The setter only confirms a link that the child list has already made or unmade; it never
		/// adds to or removes from any Children list itself.
		/// </summary>
		public INode Parent 
		{
			get { return m_parent; }
			protected set
			{
				// Setting the current parent again does nothing, unless that parent no longer
				// lists this node; in that case the link is cleared and an exception is thrown.
				if (value == m_parent)
				{
					if (m_parent != null && !m_parent.Children.Contains(this))
					{
						SetParentImp(null);
						throw new Exception("Specified Parent object is invalid. It does not contain this node");
					}
					else
						return; // object already has a parent and is part of the parent's child collection
				}

				// validate we're not trying to switch parent's without first removing this from the child list
				if (m_parent != null)
				{
					// While a parent is set, the only allowed change is detaching. It is allowed
					// only after the old parent's list has dropped this node, as
					// ChildList.RemoveAt does.
					DebugUtil.Assert(value == null);
					if (value != null)
						throw new Exception("Already owned by another node. Must be removed from other collection first");

					if (m_parent.Children.Contains(this))
						throw new Exception("Existing parent still contains a reference to this node");
				}
				else if (value != null)
				{
					// Attaching requires the new parent to list this node already, which is why
					// ChildList.Insert adds to the list before setting Parent.
					DebugUtil.Assert(m_parent == null);
					if (!value.Children.Contains(this))
						throw new Exception("Specified Parent object is invalid. It does not contain this node");
				}

				SetParentImp(value);
				FireNodeModified(NodeModifiedEventArgs.EventId.Modified);
			}
		}

		protected virtual void SetParentImp(INode parent)
		{
			m_parent = (BaseNode)parent;
		}

		public IList<INode> Children
		{
			get { return m_children;}
		}

		public PropertyBag Properties
		{
			get { return m_propertyBag; }
		}

		public virtual bool Visible
		{
			get { return true; }
		}

		public virtual string NodeId
		{
			get { return GetType().FullName; }
		}

		protected virtual bool CanInvokeImp
		{
			get
			{
				// the current document must exist and really be a document
				return Util.curDoc() != null;
			}
		}

		protected virtual InvokeStatus InvokeImp()
		{
			// by default just execute our children. Since we have no state info typically
			// that we're responsible for as a container class.
			return InvokeChildren();
		}

		protected virtual void FireNodeInvoked()
		{
			NodeModifiedEventArgs ea = new NodeModifiedEventArgs(this, NodeModifiedEventArgs.EventId.Invoked);
			FireNodeModified( ea );
		}

		protected virtual void FireNodeBeforeInvoked()
		{
			NodeModifiedEventArgs ea = new NodeModifiedEventArgs(this, NodeModifiedEventArgs.EventId.BeforeInvoked);
			FireNodeModified( ea );
		}

		/// <summary>
		/// Runs IInvokable children in list order and skips the others. It returns the first result
		/// that is not OK without running later children; with no invokable children the result is
		/// OK.
		/// </summary>
		protected virtual InvokeStatus InvokeChildren()
		{
			InvokeStatus result = InvokeStatus.OK;
			foreach (INode child in Children)
			{
				if (child is IInvokable)
				{
					result = (child as IInvokable).Invoke();
					if (result != InvokeStatus.OK)
						return result;
				}
			}
			return result;
		}

		// only classes that have states override this method to do something meaningful 
		protected virtual void PreInvokeImp()
		{
			PreInvokeChildren();
		}
		
		/// <summary>
		/// Calls PreInvoke on each IInvokable child in list order; non-invokable children are
		/// skipped.
		/// </summary>
		protected virtual void PreInvokeChildren()
		{
			foreach (INode child in Children)
			{
				if (child is IInvokable)
					(child as IInvokable).PreInvoke();
			}
		}

		/// <summary>
		/// Reports an error through RecorderServices under the name of the enclosing macro node and
		/// returns its decision; throws if no macro node is found for this node.
		/// </summary>
		public virtual InvokeStatus ErrorHandler(ErrorType errLevel, string errDesc, bool bShowCmdLineHistory, bool bfromOPM)
		{
			string MacroName = "CURRENT_MACRO";
			MacroNode node = Util.GetMacroNode(this) as MacroNode;
			if (!DebugUtil.Verify(node != null))
				throw new ArgumentNullException("node", "MacroNode cannot be null");
			MacroName = node.Name;

			IErrorHandler eh = new ErrorManager(errLevel, MacroName);
			if (!DebugUtil.Verify(eh != null))
				throw new InvalidOperationException("No Error Handler");
			eh.ShowCmdLineHistory = bShowCmdLineHistory;
			eh.Description = errDesc;
			return RecorderServices.Instance().HandleError(eh, bfromOPM);
		}

		/// <summary>
		/// Child collection of a BaseNode. Every insertion and removal, including those made by
		/// ListImp's Add, Remove, Clear and indexer setter, passes through the overrides here.
		/// </summary>
		[Serializable]
		internal class ChildList : ListImp<INode>
		{
			[NonSerialized]
			private BaseNode m_ownerNode;

			public ChildList(BaseNode owner)
			{
				DebugUtil.Assert(owner != null);
				m_ownerNode = owner;
			}

			/// <summary>
			/// Sets each child's parent field directly, bypassing the Parent setter's checks and
			/// events; used after a list is deserialized or taken over.
			/// </summary>
			internal BaseNode Owner
			{
				get { return m_ownerNode; }
				set
				{
					m_ownerNode = value;
					foreach (INode n in this)
					{
						if (n is BaseNode)
							((BaseNode)n).m_parent = value;
					}
				}
			}

			protected ChildList(SerializationInfo info, StreamingContext context) : base(info, context) { }

			public override void GetObjectData(SerializationInfo info, StreamingContext context)
			{
				base.GetObjectData(info, context);
			}

			/// <summary>
			/// The node must be a BaseNode with no parent and must not be the owner. Util.IsParent
			/// must also not report it as a parent of the owner, which would form a loop.
			/// </summary>
			public override void Insert(int index, INode node)
			{
				BaseNode newChild = (BaseNode)node;
				if (newChild.Parent != null) 
				{
					throw new Exception("Item already has a parent and must be removed from existing collection before insertion into another");
				}

            			if (newChild == m_ownerNode) 
				{
					throw new Exception("Cannot insert into self");
            			}

				// check again that we're not allowing an insert in a sibling param which would prevent traversal
				// to the top of the tree from one of the nodes
				if( Util.IsParent( newChild, m_ownerNode, true ) )
					throw new Exception( "Specified item cannot be inserted as a child. It is a parent of this node." );
		
				DebugUtil.Assert( Util.FindChildIndex( m_ownerNode, newChild, true ) == -1 );
				DebugUtil.Assert( Util.FindChildIndex( newChild, m_ownerNode, true ) == -1 );

				// the base insert/removeat methods do not support Ownership change events or fire any notification event
				// so you must do that here
				base.Insert(index, newChild);
				// Must follow the base insert, since the Parent setter checks that the owner
				// already contains the child.
				newChild.Parent = m_ownerNode;

				// notify the owner of these changes
		        		NodeModifiedEventArgs ea = new NodeModifiedEventArgs(newChild, NodeModifiedEventArgs.EventId.ChildAdded);
        					// The args name the new child but are raised from the owner, so they
        					// bubble from the owner upward.
        					m_ownerNode.FireNodeModified(ea);
			}

			public override void RemoveAt(int index)
			{
				BaseNode oldChild = (BaseNode)this[index];
				// call the base first to make sure it works
				base.RemoveAt(index);
				// notify the owner of these changes
        		NodeModifiedEventArgs ea = new NodeModifiedEventArgs(oldChild, NodeModifiedEventArgs.EventId.ChildRemoved);
       					m_ownerNode.FireNodeModified(ea);
				// Cleared last, because the Parent setter refuses to detach while the owner still
				// lists the child. After this, the child's events no longer reach the old owner.
				oldChild.Parent = null;
			}

		} // ChildList
	}    

	
}
