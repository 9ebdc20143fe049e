/*
 * Lets AutoCAD geometry, object id and selection values go through .NET binary serialization.
 * PropertyBag is a string-keyed dictionary: Add swaps a value that can't be serialized for a
 * wrapper found in SerializerUtil's type map, and GetValue swaps it back by reading the wrapper's
 * Data property. Each wrapper derives from SerializableProperty<T>. That base keeps the native
 * value in a field that is not serialized and flattens it into an ordered list of serializable
 * slots. PropExchangeData(true) fills the list before it is written under "Fields", and the
 * deserialization constructor reads the list back, then calls PropExchangeData(false) to rebuild
 * the value. Compound wrappers store other wrappers as slots, so a selected object carries its id,
 * marker, method and sub-object paths.
 */
namespace Autodesk.AutoCAD.MacroRecorder
{
    using System;
    using System.Collections.Generic;
    using System.Runtime.Serialization;
    using Autodesk.AutoCAD.DatabaseServices;
    using Autodesk.AutoCAD.EditorInput;
    using Autodesk.AutoCAD.Geometry;
    using Autodesk.AutoCAD.Internal;

    /// <summary>
    /// Custom ISerializable support writes each entry as one named value in SerializationInfo.
    /// Wrappers stay wrapped after reading until GetValue unwraps them.
    /// </summary>
    [Serializable]
    public class PropertyBag : Dictionary<string, object>, ISerializable
    {
        public PropertyBag()
        { }
        /// <summary>
        /// Each name/value pair goes through this class's Add again. A value read back is a
        /// wrapper, which is itself serializable, so it is stored unchanged.
        /// </summary>
        protected PropertyBag(SerializationInfo info, StreamingContext context)
        {
            if (null == info) throw new ArgumentNullException("info");
            SerializationInfoEnumerator ie = info.GetEnumerator();
            while (ie.MoveNext())
            {
                this.Add(ie.Current.Name, ie.Current.Value);
            }
        }
        /// <summary>
        /// Each key becomes its own entry name, which works because dictionary keys are already
        /// unique. The values were made serializable when Add stored them.
        /// </summary>
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            if (null == info) throw new ArgumentNullException("info");
            foreach (string key in this.Keys)
            {
                info.AddValue(key, this[key]);
            }
        }
        /// <summary>
        /// This Add hides Dictionary.Add rather than overriding it, so the conversion only happens
        /// for calls made through a PropertyBag reference. It writes through the indexer, so adding
        /// an existing key replaces its value instead of throwing.
        /// </summary>
        public void Add(string key, object value)
        {
            // Null is serializable. It is serialized as {key, null}
            if (null == value)
            {
                (this as Dictionary<string, object>)[key] = value;
                return;
            }
            // Is our item serializable
            else if (value.GetType().IsSerializable)
            {
                (this as Dictionary<string, object>)[key] = value;
                return;
            }
            // Try replacing non serializable object with something serializable
            else
            {
                // Example: a Point3d is not serializable, so the map yields SerializablePoint3d,
                // which is built around the point and stored in its place. A value that is neither
                // serializable, mapped nor an Enum is not stored at all.
                object sobj = null;
                if (SerializerUtil.TryCreateSeriliazableObject(value.GetType(), value, out sobj))
                {
                    (this as Dictionary<string, object>)[key] = sobj;
                    return;
                }
            }

            // Handle system data types
            if (value is Enum)
            {
                (this as Dictionary<string, object>)[key] = value as Enum;
            }
        }
        /// <summary>
        /// Returns null both for a missing key and for a key stored with null, so this method alone
        /// can't tell the two apart.
        /// </summary>
        public object GetValue(string name)
        {
            if (ContainsKey(name))
            {
                object obj = this[name];
                // Is it a serializable item?
                if (null == obj)
                {
                    return null; // kind of useless null
                }
                // A serializable item, if so then it should have a "Data" property containing the non-serializable item
                // so get the non-serializable object
                object nsobj = null;
                // The lookup uses the stored object's exact type as a map key. A stored
                // SerializablePoint3d comes back as its Point3d, while an ordinary serializable
                // value such as a string is returned as stored.
                if (SerializerUtil.TryGetNonSeriliazableObject(obj.GetType(), obj, out nsobj))
                {
                    return nsobj;
                }
                // A serializable item whose content is also serializable.
                return obj;
            }
            return null; // No corresponding item
        }
    }

    /// <summary>
    /// Holds one static map, from wrapper type to the native type it wraps, and converts values in
    /// both directions with reflection.
    /// </summary>
    public class SerializerUtil
    {
        public static Dictionary<Type, Type> SerializableTypeMap
        {
            get
            {
                // The map is filled on first read while it is empty. Each key is a wrapper type
                // and each value is the native type it carries. Conversion needs two things from
                // each wrapper: a constructor taking the native type, used when wrapping, and a
                // public Data property, used when unwrapping.
                if (m_serializableTypeMap.Count == 0)
                {
                    // Please make sure that all non-serializable classes defined 
                    // with SerializableProperty are setup like this
                    m_serializableTypeMap.Add(typeof(SerializablePoint2d), typeof(Point2d));
                    m_serializableTypeMap.Add(typeof(SerializablePoint3d), typeof(Point3d));
                    m_serializableTypeMap.Add(typeof(SerializableVector2d), typeof(Vector2d));
                    m_serializableTypeMap.Add(typeof(SerializableVector3d), typeof(Vector3d));
                    m_serializableTypeMap.Add(typeof(SerializableMatrix3d), typeof(Matrix3d));
                    m_serializableTypeMap.Add(typeof(SerializableObjectId), typeof(ObjectId));
                    m_serializableTypeMap.Add(typeof(SerializableObjectIdCollection), typeof(ObjectIdCollection));
                    m_serializableTypeMap.Add(typeof(SerializablePoint3dCollection), typeof(Point3dCollection));
                    m_serializableTypeMap.Add(typeof(SerializableIntegerCollection), typeof(IntegerCollection));
                    m_serializableTypeMap.Add(typeof(SerializableAcCmColor), typeof(Autodesk.AutoCAD.Colors.Color));
                    // Add the new serializables
                    m_serializableTypeMap.Add(typeof(SerializableSubentityId), typeof(SubentityId));
                    m_serializableTypeMap.Add(typeof(SerializableFullSubentityPath), typeof(FullSubentityPath));
                    m_serializableTypeMap.Add(typeof(SerializableSelectedObject), typeof(SelectedObject));
                    m_serializableTypeMap.Add(typeof(SerializableSelectedSubObject), typeof(SelectedSubObject));
                    m_serializableTypeMap.Add(typeof(SerializableSelectionSet), typeof(SelectionSet));
                }
                return m_serializableTypeMap;
            }
        }

        /// <summary>
        /// Returns false when no wrapper maps to nsType. It checks the type before the null test,
        /// so null counts as handled only for a mapped type.
        /// </summary>
        internal static bool TryCreateSeriliazableObject(Type nsType, object nsobj, out object sobj)
        {
            sobj = null;
            // Make sure this type has a matching serializable type
            if (SerializableTypeMap.ContainsValue(nsType) == false) return false;
            // Serialize null
            if (null == nsobj)
            {
                return true;
            }
            // Otherwise construct the serializable object and return it
            foreach (Type key in SerializableTypeMap.Keys)
            {
                // Keys are scanned for the first wrapper whose native type equals nsType. If that
                // wrapper has no one-argument constructor of that type, the method still returns
                // true with sobj null, and PropertyBag.Add then stores null.
                if (SerializableTypeMap[key] == nsType)
                {
                    System.Reflection.ConstructorInfo ci = key.GetConstructor(new Type[] { nsType });
                    if (ci != null)
                    {
                        sobj = ci.Invoke(new object[] { nsobj });
                    }
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// sType must itself be a key of the map. Any other type returns false and leaves nsobj
        /// null, which makes GetValue return the stored object unchanged.
        /// </summary>
        internal static bool TryGetNonSeriliazableObject(Type sType, object sobj, out object nsobj)
        {
            nsobj = null;

            // Verify that this is indeed a serializable object
            Type o;
            if (SerializableTypeMap.TryGetValue(sType, out o))
            {
                // How do we get the non-serialized object? The answer is through the very interface designed to access it - each 
                // serializable object has a "Data" property to get its non-serializable content
                System.Reflection.PropertyInfo pf = sType.GetProperty("Data");
                if (pf != null)
                {
                    // Calls the Data getter with no arguments. For a SerializablePoint3d this
                    // returns the boxed Point3d.
                    nsobj = pf.GetGetMethod().Invoke(sobj, new object[] { });
                    return true;
                }
            }

            return false;
        }
        /// <summary>
        /// Shared by every caller and filled lazily by SerializableTypeMap.
        /// </summary>
        private static Dictionary<Type, Type> m_serializableTypeMap = new Dictionary<Type, Type>();
    }



    //
    // The SerializableProperty<T> family of classes: many APIs take non-serializable arguments, e.g. Point3d.
    // Providing encapsulating mechanism for those data so that they will be serializable.
    //
    [Serializable]
    public class SerializableProperty<T> : ISerializable
    {
        /// <summary>
        /// The native value lives only in memory and is never written. After deserialization it
        /// exists only because PropExchangeData(false) rebuilds it from m_list.
        /// </summary>
        [NonSerialized]
        protected T m_data = default(T);
        /// <summary>
        /// Ordered slots whose indices each subclass chooses. Only this list is written to the
        /// stream.
        /// </summary>
        protected ListImp<object> m_list = new ListImp<object>();

        public SerializableProperty()
        { }
        public SerializableProperty(T data)
        {
            m_data = data;
        }

        // Default comparison behavior is that of .NET object
        public override int GetHashCode()
        { return base.GetHashCode(); }
        // Default comparison behavior is that of .NET object
        public override bool Equals(Object obj)
        {
            if ((obj != null) && (obj is SerializableProperty<T>))
            { return Equals(obj as SerializableProperty<T>); }
            return base.Equals(obj);
        }
        /// <summary>
        /// m_data can be null only for reference types such as SelectedObject. In that case this
        /// returns false, even when the other wrapper's data is null too. Otherwise the native
        /// type's own Equals decides.
        /// </summary>
        public bool Equals(SerializableProperty<T> o)
        {
            if (null == m_data) return false;

            if (o != null)
            {
                return (m_data.Equals(o.m_data));
            }
            else
            {
                return false;
            }
        }
        // This is a placeholder for OPMS that need to exchange data fields. The idea is
        // to maintain a exchange data routine for PropExchangeData() so that the same code
        // body could be used to serialize as well as deserialize data.
        protected virtual void PropExchangeData(Boolean bSave)
        { }
        /// <summary>
        /// On save, Insert puts the value at the requested slot only if fields are exchanged in
        /// rising index order into an empty list, as each override here does (0, 1, 2...). On load
        /// the slot is cast back to S, so save and load must use the same index and type for each
        /// field, or the cast throws.
        /// </summary>
        protected void ExchangeField<S>(Int32 index, ref S field, bool bSave)
        {
            DebugUtil.Assert(typeof(S).IsSerializable);
            if (bSave == true)
                m_list.Insert(index, field);
            else
                field = (S)(m_list[index]);
        }
        public T Data
        {
            get
            { return m_data; }

            set
            { m_data = value; }
        }
        // On deserialize, call the m_data derived class prop_exchange_data() to denormalize the serializable data
        protected SerializableProperty(SerializationInfo info, StreamingContext context)
        {
            m_list = (ListImp<object>)info.GetValue("Fields", typeof(ListImp<object>));
            PropExchangeData(false);
        }
        // On serialize, call the derived class prop_exchange_data to normalize the serializable data
        public virtual void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            PropExchangeData(true);
            info.AddValue("Fields", m_list);
        }
    }

    //
    // These are the Serializable version of the non-serializable classes used
    // in AcDbMacro, starting with the easy serialization job - just simple vectors.
    //
    [Serializable]
    internal sealed class SerializablePoint3d : SerializableProperty<Point3d>
    {
        public SerializablePoint3d(Point3d o) : base(o)
        { }
        public SerializablePoint3d(SerializationInfo info, StreamingContext context) : base(info, context)
        { }
        /// <summary>
        /// Saving stores the three coordinates as one double[] in slot 0. The one-element array
        /// used when loading is only a placeholder, because ExchangeField replaces it with the
        /// stored array. Example: (1,2,3) is saved as {1,2,3} and rebuilt as new Point3d({1,2,3}).
        /// </summary>
        protected override void PropExchangeData(bool bSave)
        {
            base.PropExchangeData(bSave);
            double[] dX = (bSave == false ? new double[1] : this.Data.ToArray());
            this.ExchangeField<double[]>(0, ref dX, bSave);
            if (bSave == false)
                this.Data = new Point3d(dX);
        }
        // No verbs, all these are inherited from SerializableProperty
    }

    [Serializable]
    internal sealed class SerializableVector3d : SerializableProperty<Vector3d>
    {
        public SerializableVector3d(Vector3d o) : base(o)
        { }
        public SerializableVector3d(SerializationInfo info, StreamingContext context) : base(info, context)
        { }
        /// <summary>
        /// Same scheme as the point wrapper: the vector's three components travel as a single
        /// double[] in slot 0.
        /// </summary>
        protected override void PropExchangeData(bool bSave)
        {
            base.PropExchangeData(bSave);
            double[] dX = (bSave == false ? new double[1] : this.Data.ToArray());
            this.ExchangeField<double[]>(0, ref dX, bSave);
            if (bSave == false)
                this.Data = new Vector3d(dX);
        }
    }

    [Serializable]
    internal sealed class SerializablePoint2d : SerializableProperty<Point2d>
    {
        public SerializablePoint2d(Point2d o) : base(o)
        { }
        public SerializablePoint2d(SerializationInfo info, StreamingContext context) : base(info, context)
        { }
        /// <summary>
        /// Slot 0 holds a two-element array of the X and Y values, which the Point2d array
        /// constructor takes back.
        /// </summary>
        protected override void PropExchangeData(bool bSave)
        {
            base.PropExchangeData(bSave);
            double[] dX = (bSave == false ? new double[1] : this.Data.ToArray());
            this.ExchangeField<double[]>(0, ref dX, bSave);
            if (bSave == false)
                this.Data = new Point2d(dX);
        }
    }

    [Serializable]
    internal sealed class SerializableVector2d : SerializableProperty<Vector2d>
    {
        public SerializableVector2d(Vector2d o) : base(o)
        { }
        public SerializableVector2d(SerializationInfo info, StreamingContext context) : base(info, context)
        { }
        /// <summary>
        /// The two components of the vector are stored and restored as a single double[] in slot 0.
        /// </summary>
        protected override void PropExchangeData(bool bSave)
        {
            base.PropExchangeData(bSave);
            double[] dX = (bSave == false ? new double[1] : this.Data.ToArray());
            this.ExchangeField<double[]>(0, ref dX, bSave);
            if (bSave == false)
                this.Data = new Vector2d(dX);
        }
    }
    [Serializable]
    internal sealed class SerializableMatrix3d : SerializableProperty<Matrix3d>
    {
        public SerializableMatrix3d(Matrix3d o) : base(o)
        { }
        public SerializableMatrix3d(SerializationInfo info, StreamingContext context) : base(info, context)
        { }
        /// <summary>
        /// ToArray gives all sixteen matrix entries as one array in slot 0. The Matrix3d array
        /// constructor rebuilds the matrix from that array.
        /// </summary>
        protected override void PropExchangeData(bool bSave)
        {
            base.PropExchangeData(bSave);
            double[] dX = (bSave == false ? new double[1] : this.Data.ToArray());
            this.ExchangeField<double[]>(0, ref dX, bSave);
            if (bSave == false)
                this.Data = new Matrix3d(dX);
        }
    }
    // An ObjectId pointed to an AcDbObject, with the heavy implication it is an AcDbEntity
    // however, though the rest of the code may blow up or make no semantic sense because it is not
    // an AcDbEntity, it will always convert it into an ObjectId.
    [Serializable]
    internal sealed class SerializableObjectId : SerializableProperty<ObjectId>
    {
        public SerializableObjectId(ObjectId o) : base(o)
        { }
        public SerializableObjectId(SerializationInfo info, StreamingContext context)
            : base(info, context)
        { }
        /// <summary>
        /// Stores the id's raw pointer value (OldIdPtr), not a database handle. Loading rebuilds an
        /// ObjectId from that same value, so the result refers to whatever that address identifies
        /// in the process that loads it.
        /// </summary>
        protected override void PropExchangeData(bool bSave)
        {
            base.PropExchangeData(bSave);
            IntPtr entidH = (bSave == true ? this.Data.OldIdPtr : IntPtr.Zero);
            this.ExchangeField<IntPtr>(0, ref entidH, bSave);
            if (bSave == false)
                this.Data = new ObjectId(entidH);
        }
    }
    [Serializable]
    internal sealed class SerializableSubentityId : SerializableProperty<SubentityId>
    {
        public SerializableSubentityId(SubentityId o)
            : base(o)
        { }
        public SerializableSubentityId(SerializationInfo info, StreamingContext context)
            : base(info, context)
        { }
        /// <summary>
        /// Slot 0 holds the index pointer and slot 1 the subentity type. The Null type and zero
        /// pointer are load-time placeholders that ExchangeField replaces. SubentityId's
        /// constructor takes the type first.
        /// </summary>
        protected override void PropExchangeData(bool bSave)
        {
            base.PropExchangeData(bSave);
            IntPtr indx = (bSave == true ? this.Data.IndexPtr : IntPtr.Zero);
            SubentityType styp = (bSave == true ? this.Data.Type : SubentityType.Null);
            this.ExchangeField<IntPtr>(0, ref indx, bSave);
            this.ExchangeField<SubentityType>(1, ref styp, bSave);
            if (bSave == false)
                this.Data = new SubentityId(styp, indx);
        }
    }
    [Serializable]
    internal sealed class SerializableFullSubentityPath : SerializableProperty<FullSubentityPath>
    {
        public SerializableFullSubentityPath(FullSubentityPath o)
            : base(o)
        { }
        public SerializableFullSubentityPath(SerializationInfo info, StreamingContext context)
            : base(info, context)
        { }
        /// <summary>
        /// The id path and the subentity id each go through their own wrappers. Because those
        /// wrappers are serializable, each is written with its own "Fields" list inside this one.
        /// </summary>
        protected override void PropExchangeData(bool bSave)
        {
            base.PropExchangeData(bSave);
            SerializableObjectIdCollection oids = null;
            SerializableSubentityId ssid = null;
            if (bSave == true)
            {
                oids = new SerializableObjectIdCollection(new ObjectIdCollection(this.Data.GetObjectIds()));
                ssid = new SerializableSubentityId(this.Data.SubentId);
                //
                this.ExchangeField<SerializableObjectIdCollection>(0, ref oids, bSave);
                this.ExchangeField<SerializableSubentityId>(1, ref ssid, bSave);
            }
            else
            {
                this.ExchangeField<SerializableObjectIdCollection>(0, ref oids, bSave);
                this.ExchangeField<SerializableSubentityId>(1, ref ssid, bSave);
                // FullSubentityPath's constructor takes an ObjectId array, so the restored
                // collection is copied into one of exactly its size.
                ObjectId[] oidA = new ObjectId[oids.Data.Count];
                oids.Data.CopyTo(oidA, 0);
                this.Data = new FullSubentityPath(oidA, ssid.Data);
            }
        }
    }
    // SelectionUtil
    [Serializable]
    internal sealed class SerializableSelectedObject : SerializableProperty<SelectedObject>
    {
        public SerializableSelectedObject(SelectedObject o)
            : base(o)
        { }
        public SerializableSelectedObject(SerializationInfo info, StreamingContext context)
            : base(info, context)
        { }

        /// <summary>
        /// Slots: 0 holds the object id wrapper, 1 the graphics system marker, 2 the selection
        /// method, and 3 a list of sub-object wrappers.
        /// </summary>
        protected override void PropExchangeData(bool bSave)
        {
            base.PropExchangeData(bSave);
            SerializableObjectId oid = null;
            IntPtr ptr = IntPtr.Zero;
            SelectionMethod selectionMethod = SelectionMethod.Unavailable;
            ListImp<SerializableSelectedSubObject> sssos = null;
            if (bSave == true)
            {
                oid = new SerializableObjectId(this.Data.ObjectId);
                ptr = this.Data.GraphicsSystemMarkerPtr;
                selectionMethod = this.Data.SelectionMethod;
                sssos = new ListImp<SerializableSelectedSubObject>();
                // The sub-object list is always written, even when empty, so slot 3 exists
                // whenever the object is loaded.
                if (this.Data.GetSubentities() != null)
                {
                    foreach (SelectedSubObject sso in this.Data.GetSubentities())
                    {
                        sssos.Add(new SerializableSelectedSubObject(sso));
                    }
                }
                //
                this.ExchangeField<SerializableObjectId>(0, ref oid, bSave);
                this.ExchangeField<IntPtr>(1, ref ptr, bSave);
                this.ExchangeField<SelectionMethod>(2, ref selectionMethod, bSave);
                this.ExchangeField<ListImp<SerializableSelectedSubObject>>(3, ref sssos, bSave);
            }
            else
            {
                this.ExchangeField<SerializableObjectId>(0, ref oid, bSave);
                this.ExchangeField<IntPtr>(1, ref ptr, bSave);
                this.ExchangeField<SelectionMethod>(2, ref selectionMethod, bSave);
                this.ExchangeField<ListImp<SerializableSelectedSubObject>>(3, ref sssos, bSave);
                // A subentity selection is rebuilt from its sub-objects alone, and the stored
                // marker is not used. If the list comes back empty, no SelectedObject is built and
                // Data keeps its default.
                if (selectionMethod == SelectionMethod.SubEntity)
                {
                    List<SelectedSubObject> list;
                    DebugUtil.Assert(sssos != null);
                    list = new List<SelectedSubObject>();
                    foreach (SerializableSelectedSubObject item in sssos)
                    {
                        list.Add(item.Data);
                    }
                    if (list.Count > 0)
                    {
                        this.Data = new SelectedObject(oid.Data, list.ToArray());
                    }
                }
                else
                {
                    // Every other selection method is rebuilt from the id, the method and the
                    // stored marker pointer.
                    this.Data = new SelectedObject(oid.Data, selectionMethod, ptr);
                }
            }
        }
    }
    [Serializable]
    internal sealed class SerializableSelectedSubObject : SerializableProperty<SelectedSubObject>
    {
        public SerializableSelectedSubObject(SelectedSubObject o)
            : base(o)
        { }
        public SerializableSelectedSubObject(SerializationInfo info, StreamingContext context)
            : base(info, context)
        { }
        /// <summary>
        /// Slots: 0 holds the full path wrapper, 1 the graphics marker, and 2 the selection method.
        /// Loading rebuilds the path first, through the nested wrapper's own deserialization.
        /// </summary>
        protected override void PropExchangeData(bool bSave)
        {
            base.PropExchangeData(bSave);
            SerializableFullSubentityPath fsep = null;
            IntPtr ptr = IntPtr.Zero;
            SelectionMethod selectionMethod = SelectionMethod.Unavailable;
            if (bSave == true)
            {
                fsep = new SerializableFullSubentityPath(this.Data.FullSubentityPath);
                ptr = this.Data.GraphicsSystemMarkerPtr;
                selectionMethod = this.Data.SelectionMethod;
                //
                this.ExchangeField<SerializableFullSubentityPath>(0, ref fsep, bSave);
                this.ExchangeField<IntPtr>(1, ref ptr, bSave);
                this.ExchangeField<SelectionMethod>(2, ref selectionMethod, bSave);
            }
            else
            {
                this.ExchangeField<SerializableFullSubentityPath>(0, ref fsep, bSave);
                this.ExchangeField<IntPtr>(1, ref ptr, bSave);
                this.ExchangeField<SelectionMethod>(2, ref selectionMethod, bSave);
                this.Data = new SelectedSubObject(fsep.Data, selectionMethod, ptr);
            }
        }
    }
    // This is a generic serializable collection class. There are several issues that must be addressed when serializing a
    // collection that contains a serializable object: 1) the non-serializable Data must be copied to a serializable proxy
    // - very tedious because of the "performance first" developer mindset, where each method is called strictly FIFO and nothing
    // else. Second, 2) the resulting Collection must have access to a serializable wrapper class to polymorphically perform its task.
    [Serializable]
    internal class SerializableCollection<T, S, SS> : SerializableProperty<T>
        where T : System.Collections.IList
    {
        public SerializableCollection(T o)
            : base(o)
        { }
        public SerializableCollection(SerializationInfo info, StreamingContext context)
            : base(info, context)
        { }
        /// <summary>
        /// T is the list type, S its element type, and SS a wrapper with a constructor taking S. On
        /// save, serializable elements go into slot 0 as they are, and others are each wrapped in
        /// SS. If SS lacks that constructor, an empty list is saved. On load, T is created with its
        /// parameterless constructor and refilled; without that constructor Data keeps its default.
        /// </summary>
        protected override void PropExchangeData(bool bSave)
        {
            base.PropExchangeData(bSave);
            ListImp<object> l = new ListImp<object>();
            if (bSave == true)
            {
                if (typeof(S).IsSerializable)
                {
                    foreach (S i in this.Data)
                    {
                        l.Add(i);
                    }
                }
                else
                {
                    Type tyss = typeof(SS);
                    System.Reflection.ConstructorInfo ci = tyss.GetConstructor(new Type[] { typeof(S) });
                    if (ci != null)
                    {
                        foreach (S i in this.Data)
                        {
                            l.Add((SS)ci.Invoke(new object[] { i }));
                        }
                    }
                }
                this.ExchangeField<ListImp<object>>(0, ref l, bSave);
            }
            else
            {
                this.ExchangeField<ListImp<object>>(0, ref l, bSave);
                Type ty = typeof(T);
                System.Reflection.ConstructorInfo ci = ty.GetConstructor(Type.EmptyTypes);
                if (ci != null)
                {
                    this.Data = (T)ci.Invoke(new object[] { });
                    foreach (object o in l)
                    {
                        // Wrappers are tested first because they are serializable themselves and
                        // would otherwise be added whole. An item that is neither a wrapper nor
                        // serializable is skipped.
                        if (o is SerializableProperty<S>)
                        {
                            this.Data.Add((o as SerializableProperty<S>).Data);
                        }
                        else if (o.GetType().IsSerializable == true)
                        {
                            this.Data.Add(o);
                        }
                    }
                }
            }
        }
    }

    [Serializable]
    internal sealed class SerializableObjectIdCollection : SerializableProperty<ObjectIdCollection>
    {
        public SerializableObjectIdCollection(ObjectIdCollection o) : base(o)
        { }
        public SerializableObjectIdCollection(SerializationInfo info, StreamingContext context) : base(info, context)
        { }
        /// <summary>
        /// Each id is wrapped in a SerializableObjectId, and the list goes into slot 0. Loading
        /// replaces m_data, the field behind Data, with a new collection filled in the same order.
        /// </summary>
        protected override void PropExchangeData(bool bSave)
        {
            base.PropExchangeData(bSave);
            ListImp<SerializableObjectId> ol = new ListImp<SerializableObjectId>();
            if (bSave == true)
            {
                foreach (ObjectId o in m_data)
                {
                    ol.Add(new SerializableObjectId(o));
                }

                this.ExchangeField<ListImp<SerializableObjectId>>(0, ref ol, bSave);
            }
            else
            {
                this.ExchangeField<ListImp<SerializableObjectId>>(0, ref ol, bSave);
                m_data = new ObjectIdCollection();
                foreach (SerializableObjectId o in ol)
                {
                    m_data.Add(o.Data);
                }
            }
        }
    }

    [Serializable]
    internal sealed class SerializablePoint3dCollection : SerializableProperty<Point3dCollection>
    {
        public SerializablePoint3dCollection(Point3dCollection o) : base(o)
        { }
        public SerializablePoint3dCollection(SerializationInfo info, StreamingContext context) : base(info, context)
        { }
        /// <summary>
        /// Example: a collection of two points saves a list of two SerializablePoint3d items in
        /// slot 0, each holding a three-double array. Loading refills a new Point3dCollection in
        /// the same order.
        /// </summary>
        protected override void PropExchangeData(bool bSave)
        {
            base.PropExchangeData(bSave);
            ListImp<SerializablePoint3d> ol = new ListImp<SerializablePoint3d>();
            if (bSave == true)
            {
                foreach (Point3d o in m_data)
                {
                    ol.Add(new SerializablePoint3d(o));
                }

                this.ExchangeField<ListImp<SerializablePoint3d>>(0, ref ol, bSave);
            }
            else
            {
                this.ExchangeField<ListImp<SerializablePoint3d>>(0, ref ol, bSave);
                m_data = new Point3dCollection();
                foreach (SerializablePoint3d o in ol)
                {
                    m_data.Add(o.Data);
                }
            }
        }
    }
}
