/*
 * Supplies the playback state a recorded node needs. State items read and apply the current
 * selection, product version, view and UCS, and providers fill a node's State collection with
 * these items and with system variable settings. StateProvidersAttribute lists provider types,
 * keeps one shared instance per type and runs them in order on a node. CommandStateProvider reads
 * a per-command table from an XML file and, on Setup, adds the entries for the node's command or,
 * when the command is not listed, the shared default entries. MacroStatePrivider adds a fixed set
 * for a whole macro.
 */
namespace Autodesk.AutoCAD.MacroRecorder
{
    using System;
    using System.Collections.Generic;
    using System.Xml;
    using Autodesk.AutoCAD.DatabaseServices;
    using Autodesk.AutoCAD.Geometry;
    using Autodesk.AutoCAD.EditorInput;
    using Autodesk.AutoCAD.Interop.Common;
    using Autodesk.AutoCAD.Internal;
    using System.Reflection;
    using System.Runtime.Serialization;
    using Autodesk.AutoCAD.ApplicationServices;
    using Autodesk.AutoCAD.Runtime;
    using System.IO;

    [Serializable()]
    public class ImpliedSelectionSetState : BaseStateItem<SelectionSet>
    {
        public ImpliedSelectionSetState() { }

        public ImpliedSelectionSetState(SelectionSet overrideValue) : base(overrideValue, false) { }

        protected ImpliedSelectionSetState(SerializationInfo info, StreamingContext context) : base(info, context) { }

        public override object Get()
        {
            return Util.GetImplied();
        }
    }

    [Serializable()]
    public class VersionState : BaseStateItem<Version>
    {
        public VersionState() { }

        protected VersionState(SerializationInfo info, StreamingContext context) : base(info, context) { }

        public override object Get()
        {
            return Application.Version;
        }

        /// <summary>
        /// Compares two snapshots chosen by flag: Recording uses OverrideValue, Playback uses
        /// OriginalValue and Current asks the running application. Only the major number counts, so
        /// 24.1 against 24.3 is unchanged while 23.1 against 24.1 is a change.
        /// </summary>
        public override bool HasChanged(StateFlag s1, StateFlag s2)
        {
            // Identical flags name the same snapshot, so nothing can differ.
            if (s1.Equals(s2))
                return false;
            Version v1 = null, v2 = null;
            switch (s1)
            {
                case StateFlag.Recording:
                    v1 = OverrideValue;
                    break;
                case StateFlag.Playback:
                    v1 = OriginalValue;
                    break;
                case StateFlag.Current:
                    v1 = (Version)Get();
                    break;
            }
            switch (s2)
            {
                case StateFlag.Recording:
                    v2 = OverrideValue;
                    break;
                case StateFlag.Playback:
                    v2 = OriginalValue;
                    break;
                case StateFlag.Current:
                    v2 = (Version)Get();
                    break;
            }
            // Two missing values count as equal; exactly one missing value counts as a change.
            if (v1 == null && v2 == null)
                return false;
            if (v1 == null || v2 == null)
                return true;
            return !(v1.Major == v2.Major);
        }
    }

    [Serializable()]
    public class ViewState : BaseStateItem<SerializableSlimView>
    {
        public ViewState() { }

        public ViewState(SerializableSlimView overrideValue) : base(overrideValue, false) { }

        public ViewState(SerializableSlimView overrideValue, bool bForceDefault) : base(overrideValue, bForceDefault) { }

        protected ViewState(SerializationInfo info, StreamingContext context) : base(info, context) { }

        /// <summary>
        /// Returns a fresh snapshot of the active view, or null when no document is open; the
        /// ViewTableRecord from GetCurrentView is disposed once it has been copied.
        /// </summary>
        public override object Get()
        {
            if (Util.curDoc() != null)
            {
                using (ViewTableRecord vtr = Util.curDoc().Editor.GetCurrentView())
                {
                    return new SerializableSlimView(vtr);
                }
            }
            return null;
        }

        protected override void Set(object view)
        {
            Document doc = Util.curDoc();
            if (doc == null)
                return;
            // Nothing is applied while the editor is dragging, or when the value is null or not a
            // SerializableSlimView; otherwise the stored view is written onto the current view
            // record.
            if (view != null && view is SerializableSlimView && !doc.Editor.IsDragging)
                (view as SerializableSlimView).SetToView(doc.Editor.GetCurrentView());
        }
    }

    [Serializable()]
    class UCSState : BaseStateItem<SerializableMatrix3d>
    {
        public UCSState() { }

        public UCSState(SerializableMatrix3d overrideValue) : base(overrideValue, false) { }

        /// <summary>
        /// Restores only the override value, read from the m_overrideValue entry.
        /// </summary>
        protected UCSState(SerializationInfo info, StreamingContext context)
        {
            m_overrideValue = info.GetValue("m_overrideValue", typeof(SerializableMatrix3d)) as SerializableMatrix3d;
        }

        public override object Get()
        {
            if (Util.curDoc() != null)
            {
                return new SerializableMatrix3d(Util.curDoc().Editor.CurrentUserCoordinateSystem);
            }
            return null;
        }

        /// <summary>
        /// Non-matrix values are ignored, and the UCS is assigned only when it differs from the
        /// current one, so applying an equal matrix leaves the editor untouched.
        /// </summary>
        protected override void Set(object ucs)
        {
            if (!(ucs is SerializableMatrix3d))
                return;
            if (Util.curDoc() != null)
            {
                if (!Util.curDoc().Editor.CurrentUserCoordinateSystem.IsEqualTo((ucs as SerializableMatrix3d).Data))
                {
                    Util.curDoc().Editor.CurrentUserCoordinateSystem = (ucs as SerializableMatrix3d).Data;
                }
            }
        }
    }

    /// <summary>
    /// Attribute carrying an ordered list of state providers; instances come from a static cache,
    /// so every attribute that names the same type shares one provider object.
    /// </summary>
    public class StateProvidersAttribute : Attribute, IStateProvider
    {
        public enum ProviderFlag
        {
            eAppend,
            eOverride
        }

        ProviderFlag m_flag;
        public ProviderFlag Flag
        {
            get { return m_flag; }
            set { m_flag = value; }
        }

        public List<IStateProvider> Providers
        {
            get { return m_providers; }
        }

        protected List<IStateProvider> m_providers = new List<IStateProvider>();

        /// <summary>
        /// Keeps only types that implement an interface found by the name IStateProvider and
        /// silently drops the rest. A type not yet cached is created by invoking the first
        /// constructor that GetConstructors returns, with no arguments, so that constructor must be
        /// parameterless. A type listed twice adds the same instance twice.
        /// </summary>
        public StateProvidersAttribute(params Type[] providers)
        {
            foreach (Type t in providers)
            {
                if (t.GetInterface("IStateProvider") != null)
                {
                    if (!m_allProviders.ContainsKey(t))
                    {
                        m_allProviders[t] = t.GetConstructors()[0].Invoke(new object[0]) as IStateProvider;
                    }
                    m_providers.Add(m_allProviders[t]);
                }
            }
        }

        /// <summary>
        /// Clears the node's state first, then lets each provider add items in list order. The
        /// first null or failing provider stops the loop and returns false, and the items added so
        /// far are left in place.
        /// </summary>
        public bool Setup(IStateAware node)
        {
            node.State.Clear();
            foreach (IStateProvider p in m_providers)
            {
                if (p == null)
                    return false;
                if (!p.Setup(node))
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Shared by all attribute instances and keyed by provider type, so each type is
        /// constructed at most once.
        /// </summary>
        protected static Dictionary<Type, IStateProvider> m_allProviders = new Dictionary<Type, IStateProvider>();
    }

    /// <summary>
    /// Base provider that adds nothing and always succeeds; subclasses override Setup to add items.
    /// </summary>
    public class DefaultStateProvider : IStateProvider
    {
        public DefaultStateProvider() { }

        public virtual bool Setup(IStateAware node)
        {
            return true;
        }
    }

    public class MacroStatePrivider : DefaultStateProvider
    {
        /// <summary>
        /// Adds the same eight state items in a fixed order. OSMODE is the live value with bit
        /// 16384 set, so 37 becomes 37 | 16384 = 16421, and the cast requires the variable to come
        /// back as a short. DYNMODE comes from Util.GetNegativeDynmode, and the other system
        /// variables get fixed values.
        /// </summary>
        public override bool Setup(IStateAware node)
        {
            node.State.Add(new VersionState());
            node.State.Add(new SysvarState("OSMODE", (short)(((short)Application.GetSystemVariable("OSMODE")) | 16384), true));
            node.State.Add(new SysvarState("DYNMODE", Util.GetNegativeDynmode(), true));
            node.State.Add(new SysvarState("TILEMODE", (short)1, false));
            node.State.Add(new SysvarState("INSUNITS", (short)1, false));
            node.State.Add(new SysvarState("CANNOSCALE", "1:1", false));
            node.State.Add(new ViewState(null, true));
            node.State.Add(new UCSState(null));
            return true;
        }
    }

    public class CommandStateProvider : DefaultStateProvider
    {
        /// <summary>
        /// One system variable entry from the map: its name, the type its value was parsed to, the
        /// value itself and the force-default flag that is passed on to SysvarState.
        /// </summary>
        public struct SysvarItem
        {
            public string m_sysvarName;
            public Type m_valuetype;
            public object m_value;
            public bool m_bForceDefault;

            public SysvarItem(string name, string t, string v, bool bForceDefault)
            {
                m_sysvarName = name;
                m_bForceDefault = bForceDefault;
                // A missing or empty type name keeps the value as the raw string.
                if (!DebugUtil.Verify(!string.IsNullOrEmpty(t)))
                {
                    m_valuetype = typeof(string);
                    m_value = v;
                    return;
                }
                // Type.GetType needs a name it can resolve, such as System.Int16; a name it cannot
                // resolve gives null, and the comparison below then throws.
                m_valuetype = Type.GetType(t);
                // The integer types parse with the current culture and double with the invariant
                // one, so value 0.5 with System.Double gives 0.5 on any locale; any other type
                // keeps the text unchanged.
                if (m_valuetype.Equals(typeof(short)))
                    m_value = short.Parse(v);
                else if (m_valuetype.Equals(typeof(int)))
                    m_value = int.Parse(v);
                else if (m_valuetype.Equals(typeof(double)))
                    m_value = double.Parse(v, System.Globalization.CultureInfo.InvariantCulture);
                else if (m_valuetype.Equals(typeof(long)))
                    m_value = long.Parse(v);
                else if (m_valuetype.Equals(typeof(string)))
                    m_value = v;
                else
                    m_value = v;
            }

            /// <summary>
            /// Takes a value that already has its type; v must not be null, because its runtime
            /// type is recorded.
            /// </summary>
            public SysvarItem(string name, object v, bool bForceDefault)
            {
                m_sysvarName = name;
                m_bForceDefault = bForceDefault;
                m_valuetype = v.GetType();
                m_value = v;
            }
        }

        /// <summary>
        /// Everything applied for one command: the sysvar entries in file order and the extra state
        /// types (ViewState or UCSState) to add.
        /// </summary>
        public class CommandEnvironment
        {
            public string m_commandName;
            public List<SysvarItem> m_sysvars;    // name, value
            public List<Type> m_others;            // Views/UCSs/...

            public CommandEnvironment()
            {
                m_sysvars = new List<SysvarItem>();
                m_others = new List<Type>();
            }

            /// <summary>
            /// Sets only the name and leaves both lists null, so entries cannot be added to an
            /// environment built this way.
            /// </summary>
            public CommandEnvironment(string name)
            {
                m_commandName = name;
            }
        }

        /// <summary>
        /// The static map is shared by all instances, so it is loaded on the first construction and
        /// again whenever it is still empty.
        /// </summary>
        public CommandStateProvider()
        {
            if (CommandMap.Count == 0)
                LoadSysvarMap();
        }

        static Dictionary<string, CommandEnvironment> m_commandMap = new Dictionary<string, CommandEnvironment>();
        static CommandEnvironment m_defaultEnv = new CommandEnvironment();
        static Dictionary<string, ExtendedCommandFlags> m_extendedCommandFlags = new Dictionary<string, ExtendedCommandFlags>();
        /// <summary>
        /// Location of the map file under the roamable root folder; when the file is absent,
        /// LoadSysvarMap falls back to built-in defaults.
        /// </summary>
        internal static string ArCmd2StateMapFile = Path.Combine(HostApplicationServices.Current.RoamableRootFolder, @"Support\ArCmd2StateMap.xml");

        public static Dictionary<string, CommandEnvironment> CommandMap
        {
            get { return m_commandMap; }
        }

        public static CommandEnvironment Default
        {
            get { return m_defaultEnv; }
        }

        /// <summary>
        /// Null, empty or unlisted commands give None; the lookup is case-sensitive, because the
        /// dictionary uses the default string comparer.
        /// </summary>
        public static ExtendedCommandFlags GetExtendedCommandFlags(string cmd)
        {
            ExtendedCommandFlags flag = ExtendedCommandFlags.None;
            if (string.IsNullOrEmpty(cmd)||!m_extendedCommandFlags.TryGetValue(cmd, out flag))
                return ExtendedCommandFlags.None;
            return flag;
        }

        /// <summary>
        /// Reads the file in three passes with one reader: Commands, then AllCommands, then
        /// ExtendedCommandFlags, and each loop ends at its section's closing tag. bOK becomes true
        /// only after all three passes finish; when the file is missing, the default environment
        /// gets EXPERT 0 with force-default set, plus a view state and a UCS state.
        /// </summary>
        internal static void LoadSysvarMap()
        {
            bool bOK = false;
            if (File.Exists(ArCmd2StateMapFile))
            {
                using (XmlReader reader = XmlReader.Create(ArCmd2StateMapFile))
                {
                    reader.MoveToContent();
                    // Leaves the reader on the first Command element, so the do-loop reads that
                    // element's name before it advances.
                    reader.ReadToDescendant("Commands");
                    reader.ReadToDescendant("Command");
                    // cur collects child entries until the closing Command tag stores it.
                    CommandEnvironment cur = new CommandEnvironment();
                    do
                    {
                        if (reader.NodeType == XmlNodeType.Element)
                        {
                            if (reader.Name.Equals("Command"))
                            {
                                reader.MoveToAttribute("name");
                                cur.m_commandName = reader.Value;
                            }
                            else if (reader.Name.Equals("Sysvar"))
                            {
                                // name, value and valueType are found by name, but ForceDefault
                                // counts only when it is the attribute right after valueType, as
                                // in name="X" value="0" valueType="System.Int16"
                                // ForceDefault="True"; the comparison of its value ignores case.
                                reader.MoveToAttribute("name");
                                string n = reader.Value;
                                reader.MoveToAttribute("value");
                                string v = reader.Value;
                                reader.MoveToAttribute("valueType");
                                string vt = reader.Value;
                                bool bForceDefault = false;
                                if (reader.MoveToNextAttribute() && reader.Name == "ForceDefault")
                                {
                                    bForceDefault = (string.Compare(reader.Value, "true", true) == 0);
                                }
                                CommandStateProvider.SysvarItem si = new CommandStateProvider.SysvarItem(n, vt, v, bForceDefault);
                                cur.m_sysvars.Add(si);
                            }
                            else if (reader.Name.Equals("View"))
                            {
                                cur.m_others.Add(typeof(ViewState));
                            }
                            else if (reader.Name.Equals("UCS"))
                            {
                                cur.m_others.Add(typeof(UCSState));
                            }
                        }
                        else if (reader.NodeType == XmlNodeType.EndElement)
                        {
                            if (reader.Name.Equals("Command"))
                            {
                                // A command with an empty or missing name is not stored and cur is
                                // reused, so its entries carry into the next command; a repeated
                                // name replaces the earlier environment.
                                if (!string.IsNullOrEmpty(cur.m_commandName))
                                {
                                    m_commandMap[cur.m_commandName] = cur;
                                    cur = new CommandEnvironment();   // here we need to create a new command
                                }
                            }
                            else if (reader.Name.Equals("Commands"))
                            {
                                // Stops at the closing Commands tag, so the next pass can search
                                // forward for AllCommands.
                                break;
                            }
                        }
                    } while (reader.Read());

                    // all commands
                    reader.ReadToFollowing("AllCommands");
                    // Entries here are appended to the shared default environment, which is used
                    // for commands not found in the map.
                    do
                    {
                        if (reader.NodeType == XmlNodeType.Element)
                        {
                            if (reader.Name.Equals("Sysvar"))
                            {
                                reader.MoveToAttribute("name");
                                string n = reader.Value;
                                reader.MoveToAttribute("value");
                                string v = reader.Value;
                                reader.MoveToAttribute("valueType");
                                string vt = reader.Value;
                                bool bForceDefault = false;
                                if (reader.MoveToNextAttribute() && reader.Name == "ForceDefault")
                                {
                                    bForceDefault = (string.Compare(reader.Value, "true", true) == 0);
                                }
                                CommandStateProvider.SysvarItem si = new CommandStateProvider.SysvarItem(n, vt, v, bForceDefault);
                                m_defaultEnv.m_sysvars.Add(si);
                            }
                            else if (reader.Name.Equals("View"))
                            {
                                m_defaultEnv.m_others.Add(typeof(ViewState));
                            }
                            else if (reader.Name.Equals("UCS"))
                            {
                                m_defaultEnv.m_others.Add(typeof(UCSState));
                            }
                        }
                        else if (reader.NodeType == XmlNodeType.EndElement && reader.Name.Equals("AllCommands"))
                        {
                            break;
                        }
                    } while (reader.Read());

                    reader.ReadToFollowing("ExtendedCommandFlags");
                    do
                    {
                        if (reader.NodeType == XmlNodeType.Element)
                        {
                            if (reader.Name.Equals("Command"))
                            {
                                reader.MoveToAttribute("name");
                                string cmd = reader.Value;
                                reader.MoveToAttribute("flags");
                                string flag = reader.Value;
                                // flags is parsed as a decimal integer and cast, so "3" gives the
                                // value 3; a non-numeric string throws FormatException, and a
                                // repeated command overwrites its earlier entry.
                                m_extendedCommandFlags[cmd] = (ExtendedCommandFlags)Convert.ToInt32(flag);
                            }
                        }
                        else if (reader.NodeType == XmlNodeType.EndElement && reader.Name.Equals("ExtendedCommandFlags"))
                        {
                            break;
                        }
                    } while (reader.Read());
                    bOK = true;
                }
            }
            // Reached when the file does not exist; the defaults are appended to the default
            // environment.
            if (!bOK)
            {
                m_defaultEnv.m_sysvars.Add(new CommandStateProvider.SysvarItem("EXPERT", (short)0, true));
                m_defaultEnv.m_others.Add(typeof(ViewState));
                m_defaultEnv.m_others.Add(typeof(UCSState));
            }
        }

        /// <summary>
        /// Strips all leading '-' and '_' characters from the global command name, so "_-LINE" and
        /// "-LINE" both look up "LINE". A node that is not an ICommandNode fails, and so does a
        /// name made only of those characters; an unlisted name gets the default environment.
        /// </summary>
        public override bool Setup(IStateAware node)
        {
            if (!DebugUtil.Verify(node is ICommandNode))
                return false;
            string cmdGlobal = (node as ICommandNode).CommandNameGlobal;
            string cmd = cmdGlobal.TrimStart(new char[] { '-', '_' });
            if (string.IsNullOrEmpty(cmd))
                return false;
            CommandEnvironment env;
            if (m_commandMap.TryGetValue(cmd, out env))
            {
                SetupEnv(node.State, env);
            }
            else
            {
                SetupEnv(node.State, m_defaultEnv);
            }
            return true;
        }

        /// <summary>
        /// Adds one SysvarState per entry in stored order, then one ViewState or UCSState with no
        /// override for each listed type; other types are skipped, and a repeated type adds a
        /// repeated item.
        /// </summary>
        private void SetupEnv(IState state, CommandEnvironment env)
        {
            if (!DebugUtil.Verify(env != null && state != null))
                return;
            foreach(SysvarItem si in env.m_sysvars)
            {
                state.Add(new SysvarState(si.m_sysvarName, si.m_value, si.m_bForceDefault));
            }
            foreach (Type t in env.m_others)
            {
                if (t.Equals(typeof(ViewState)))
                {
                    state.Add(new ViewState(null));
                }
                if (t.Equals(typeof(UCSState)))
                {
                    state.Add(new UCSState(null));
                }
            }
        }
    }
}
