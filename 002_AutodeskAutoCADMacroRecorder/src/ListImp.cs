/*
 * Wraps a List<T> behind virtual IList<T> members so subclasses can intercept changes. Add, Clear,
 * Remove and the in-range indexer setter all go through Insert and RemoveAt, so overriding those
 * two covers every mutation. The list serializes itself as one numbered entry per item.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using Autodesk.AutoCAD.Internal;

namespace Autodesk.AutoCAD.MacroRecorder
{
	/// <summary>
	/// Implements IList in a FxCop compatible way for other classes to use as an implementation base
	/// </summary>
	[Serializable]
	public class ListImp<T> : IList<T>, ISerializable
	{
		protected List<T> m_list;

		public ListImp()
		{
			m_list = new List<T>();
		}

		public ListImp(IEnumerable<T> collection)
		{
			m_list = new List<T>(collection);
		}

		public ListImp(int capacity)
		{
			m_list = new List<T>(capacity);
		}

		/// <summary>
		/// Rebuilds the list without calling Insert, so subclass hooks do not run. It first fills
		/// one default slot per stored entry, then places each entry by the number after its
		/// five-character prefix; for example "List_2" lands in slot 2 of a three-slot list.
		/// </summary>
		protected ListImp( SerializationInfo info, StreamingContext context )
		{
			m_list = new List<T>(info.MemberCount);
			for(int i=0;i<m_list.Capacity;i++)
				m_list.Add(default(T));
			SerializationInfoEnumerator it = info.GetEnumerator();
			while(it.MoveNext())
			{
				int idx=-1;
				if(Int32.TryParse(it.Name.Remove(0,5),out idx))
				{
					DebugUtil.Assert( idx < m_list.Count );
					try
					{
                                        	m_list[idx] = (T)info.GetValue( it.Name, typeof( T ) );
					}
					catch( InvalidCastException e )
					{
						throw e;
					}
				}
			}			
		}

		public virtual void GetObjectData( SerializationInfo info, StreamingContext context )
		{
			int idx=0;
			foreach( T item in m_list )
			{
                            // Entries are named List_0, List_1 and so on in list order, which the
                            // deserialization constructor relies on.
                            info.AddValue( "List_" + idx++, item );
			}
		}

		#region IList<T> Members

		public virtual int IndexOf(T item)
		{
			return m_list.IndexOf(item);
		}

		public virtual void Insert(int index, T item)
		{
			m_list.Insert(index, item);
		}

		public virtual void RemoveAt(int index)
		{
			m_list.RemoveAt(index);
		}

		public virtual T this[int index]
		{
			get
			{
				return m_list[index];
			}
			set
			{
                            // An in-range set becomes a remove then an insert so subclass hooks
                            // see both; an out-of-range index goes to the inner list, which
                            // throws.
                            if (index >= 0 && index < m_list.Count)
                            {
                                RemoveAt(index);
                                Insert(index, value);
                            }
                            else
                                m_list[index] = value;
			}
		}

		#endregion

		#region ICollection<T> Members

		public virtual void Add(T item)
		{
			this.Insert(m_list.Count, item);
		}

		public virtual void Clear()
		{
			// Removes from the end one item at a time so each removal passes through RemoveAt.
			while (m_list.Count > 0)
				this.RemoveAt(m_list.Count - 1);
		}

		public virtual bool Contains(T item)
		{
			return m_list.Contains(item);
		}

		public virtual void CopyTo(T[] array, int arrayIndex)
		{
			m_list.CopyTo(array, arrayIndex);
		}

		public virtual int Count
		{
			get { return m_list.Count; }
		}

		public virtual bool IsReadOnly
		{
			get { return (m_list as ICollection<T>).IsReadOnly; }
		}

		/// <summary>
		/// Removes only the first equal item and returns false when none is found.
		/// </summary>
		public virtual bool Remove(T item)
		{
			int idx = m_list.IndexOf(item);
			if (idx < 0)
				return false;
			else
			{
				this.RemoveAt(idx);
				return true;
			}
		}

		#endregion

		#region IEnumerable<T> Members

		public virtual IEnumerator<T> GetEnumerator()
		{
			return m_list.GetEnumerator();
		}

		#endregion

		#region IEnumerable Members

		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
		{
			return (m_list as System.Collections.IEnumerable).GetEnumerator();
		}

		#endregion

	}
}
