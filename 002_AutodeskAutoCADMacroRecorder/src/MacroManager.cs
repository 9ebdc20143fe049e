/*
 * Keeps the macros known to the recorder in a case-insensitive dictionary of MacroProxy objects
 * keyed by macro name. It fills that dictionary from the .actm files in the ACTRECPATH and ACTPATH
 * folders and registers each macro as an AutoCAD command, with TheOnlyMacroCommand as the shared
 * callback. It mirrors the command names, the command group and a most-recently-used list into the
 * current user's registry. When a macro command runs, the callback looks up the macro by the
 * command in progress, plays back a private clone and updates the MRU list. A change of either
 * path system variable clears the collection and harvests it again. Macro files are read through a
 * BinaryFormatter whose binder only admits the recorder's own types.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.Security.Cryptography;

using Microsoft.Win32;

using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Internal.PreviousInput;
using Autodesk.AutoCAD.Internal.Reactors;
using Autodesk.AutoCAD.Internal.Windows;
using Autodesk.AutoCAD.Runtime;

using ApplicationServices = Autodesk.AutoCAD.ApplicationServices;

namespace Autodesk.AutoCAD.MacroRecorder
{
    public class MacroManager : IMacroManager
    {
        /// <summary>
        /// Command group under which every macro command is added and removed; the same name is
        /// written as the group value under GroupKey.
        /// </summary>
        private const string kGroupName = "ACMR";
        /// <summary>
        /// Used to forward node-modified events from macros to the recorder's listeners.
        /// </summary>
        private RecorderServices m_services;
        /// <summary>
        /// Created on the first harvest and emptied at the start of each one; it collects the files
        /// skipped for invalid names during that harvest.
        /// </summary>
        private UnloadableMacrosNotifier m_notifier;

        public event MacroNameCollectionEventHandler MacroCollectionModified;
        public event MacroMRUListEventHandler MacroMRUListModified;

        /// <summary>
        /// Keys ignore case, so a command typed as "MACRO1" finds the proxy stored as "Macro1", and
        /// two files whose names differ only in case cannot both be held.
        /// </summary>
        private Dictionary<string, MacroProxy> m_proxiesColl =
            new Dictionary<string, MacroProxy>(StringComparer.CurrentCultureIgnoreCase);

        /// <summary>
        /// Snapshot of ACTPATH taken when the manager is built; m_sysVarChanged compares the new
        /// value against it to decide whether a re-harvest is needed.
        /// </summary>
        private string m_actPathOrginal =
            ApplicationServices.Application.GetSystemVariable("ACTPATH") as string;
        private string m_actRecPathOrginal =
            ApplicationServices.Application.GetSystemVariable("ACTRECPATH") as string;

        public static string MacroFileExt = ".actm";
        /// <summary>
        /// All registry keys below sit under the product's per-user root, so each user profile has
        /// its own list of macro commands.
        /// </summary>
        public static string RegRoot = HostApplicationServices.Current.UserRegistryProductRootKey + "\\Applications\\AcMr";
        public static string CommandKey = RegRoot + "\\Commands";
        public static string GroupKey = RegRoot + "\\Groups";
        public static string MRUKey = RegRoot + "\\MRU";
        /// <summary>
        /// Upper bound on the MRU list; AddToMRUList and LoadMRUListFromList both enforce it.
        /// </summary>
        public static int MRUListSize = 4;
        /// <summary>
        /// Created lazily by the Formatter property and then shared by every caller.
        /// </summary>
        private static IFormatter m_formatter = null;

        /// <summary>
        /// Sets up the capped MRU list and relays its add, remove and reindex events, then listens
        /// for system variable changes so that path edits trigger a re-harvest.
        /// </summary>
        internal MacroManager(RecorderServices services)
        {
            m_services = services;
            m_MRUList = new ListWithEvents<string>(MRUListSize);

            m_MRUList.ItemAdded += new CollectionEventHandler<string>(m_MRUList_ItemAdded);
            m_MRUList.ItemRemoved += new CollectionEventHandler<string>(m_MRUList_ItemRemoved);
            m_MRUList.ItemReIndexed += new CollectionEventHandler<string>(m_MRUList_ItemReIndexed);

            ApplicationServices.Application.SystemVariableChanged +=
                new ApplicationServices.SystemVariableChangedEventHandler(m_sysVarChanged);

            ViewNode.SetDefaultViewChangeIsRelative();
        }

        /// <summary>
        /// Each MRU list change is re-raised as MacroMRUListModified with the matching EventId and
        /// with this manager as the sender; the two handlers below do the same for removal and
        /// reindexing.
        /// </summary>
        void m_MRUList_ItemAdded(object sender, CollectionEventArgs<string> ea)
        {
            MacroMRUListEventArgs eventArg = new MacroMRUListEventArgs(ea.Item, MacroMRUListEventArgs.EventId.Added);
            FireMacroMRUListModified(this, eventArg);
        }

        void m_MRUList_ItemRemoved(object sender, CollectionEventArgs<string> ea)
        {
            MacroMRUListEventArgs eventArg = new MacroMRUListEventArgs(ea.Item, MacroMRUListEventArgs.EventId.Removed);
            FireMacroMRUListModified(this, eventArg);
        }

        void m_MRUList_ItemReIndexed(object sender, CollectionEventArgs<string> ea)
        {
            MacroMRUListEventArgs eventArg = new MacroMRUListEventArgs(ea.Item, MacroMRUListEventArgs.EventId.ReIndexed);
            FireMacroMRUListModified(this, eventArg);
        }

        /// <summary>
        /// Reacts only to real changes of ACTPATH or ACTRECPATH; every other variable returns at
        /// once. The comparison ignores case, so changing "C:\Actions" to "c:\actions" yields
        /// Compare 0 and no re-harvest.
        /// </summary>
        private void m_sysVarChanged(object sender, ApplicationServices.SystemVariableChangedEventArgs e)
        {
            if (!e.Changed) return;
            bool doSearch = false;
            switch (e.Name)
            {
                case "ACTPATH":
                    doSearch = ((0 != string.Compare(m_actPathOrginal, ApplicationServices.Application.GetSystemVariable("ACTPATH") as string, true)));
                    break;

                case "ACTRECPATH":
                    doSearch = ((0 != string.Compare(m_actRecPathOrginal, ApplicationServices.Application.GetSystemVariable("ACTRECPATH") as string, true)));
                    break;

                default:
                    return;
            }

            if (doSearch)
            {
                // Both snapshots are refreshed even though only one variable changed, so the next
                // comparison is made against the current values of both.
                m_actPathOrginal = ApplicationServices.Application.GetSystemVariable("ACTPATH") as string;
                m_actRecPathOrginal = ApplicationServices.Application.GetSystemVariable("ACTRECPATH") as string;

                // The harvest rebuilds the whole collection, so a Refresh event with a null proxy
                // is sent to tell listeners to reload everything rather than a single entry.
                HarvestMacros(MacroSearchFlag.eFromSearchPaths);

                MacroProxyModifiedEventArgs ea = new MacroProxyModifiedEventArgs(null, MacroProxyModifiedEventArgs.EventId.Refresh);
                FireMacroCollectionModified(this, ea);
            }
        }

        /// <summary>
        /// Raises the event only when there are subscribers; the sender argument is passed through
        /// unchanged.
        /// </summary>
        internal void FireMacroMRUListModified(object macroMgr, MacroMRUListEventArgs ea)
        {
            if (MacroMRUListModified != null)
                MacroMRUListModified(macroMgr, ea);
        }

        public void FireMacroCollectionModified(object macroMgr, MacroProxyModifiedEventArgs ea)
        {
            if (MacroCollectionModified != null)
                { MacroCollectionModified(macroMgr, ea); }
        }

        /// <summary>
        /// Shared callback for every macro command. It learns which macro to run only from the
        /// command name in progress. The undo mark set on entry is cleared in the finally block,
        /// but only if setting it returned true.
        /// </summary>
        public static void TheOnlyMacroCommand()
        {
            bool userActivityFlagSet = Autodesk.AutoCAD.Internal.Utils.SetUndoMark(true);

            try
            {
                // Get the name of the command as entered
                ApplicationServices.Document doc = ApplicationServices.Application.DocumentManager.MdiActiveDocument;
                if (doc == null)
                    throw new InvalidOperationException("No Document");
                // The name as the user typed it; the dictionary lookup that follows ignores case.
                string macroKey = doc.CommandInProgress;

                // No command name?
                if (String.IsNullOrEmpty(macroKey))
                    throw new InvalidOperationException("No command name. Cannot determine which macro to run");

                // This command should never re-enter itself, only nested commands that haven't populated the command name yet
                // Re-entering could lead to other dire situations.
                if (!DebugUtil.Verify(!Utils.IsCommandReEntered(macroKey), String.Format("Macro Command {0} reentered!", macroKey)))
                    throw new InvalidOperationException("Macro re-entered");

                // The method is static, so it reaches the manager through the RecorderServices
                // instance rather than through this.
                IMacroManager macroMgr = RecorderServices.Instance().Macros;
                if (!macroMgr.HasMacro(macroKey))
                    throw new InvalidOperationException("Macro not found");

                // Passing true loads the macro file on demand; a null result means loading failed,
                // and GetMacro may have already dropped the proxy.
                IMacroNode macroRaw = macroMgr.GetMacro(macroKey, true);

                if (macroRaw != null)
                {
                    // Let's clone it, so that each command invokes a different instance of the macro
                    using (MacroClone macroClone = new MacroClone(macroRaw))
                    {
                        MacroProxy proxy = null;
                        // It also fixes the case and leading/trailing spaces entered in the command name
                        proxy = macroMgr.GetProxy(macroRaw.Name);
                        if (DebugUtil.Verify(proxy != null))
                        {
                            // StartPlayback marks the proxy as playing; while it is in that state,
                            // ClearProxiesColl keeps it and ValidateMacroName reports InPlayback.
                            // StopPlayback sits in a finally block so the state is reset even if
                            // Invoke throws.
                            proxy.StartPlayback();

                            InvokeStatus ret;
                            try
                            {
                                // Runs before Invoke so that any property inspector step in the
                                // macro finds the OPM service already loaded.
                                OpmInitialize(macroRaw);

                                ret = macroClone.Invoke();
                            }
                            finally
                            {
                                proxy.StopPlayback();
                            }

                            // On any status other than OK, the IPE macro mode is reset to 0 and
                            // the nested commands are cancelled; the macro joins the MRU list and
                            // the UI hears of completion only on OK.
                            if (ret != InvokeStatus.OK)
                            {
                                IPEEventManager.Instance().invokeSetIPEMacroMode(0);
                                CmdUtil.CancelAllNestedCommands(); // Cancel the deferred command
                            }
                            else
                            {
                                // Add the name to MRU List
                                macroMgr.AddToMRUList(macroRaw.Name);
                                // Inform UI only when the playback was successful
                                RecorderServices.Instance().TaskDialogUtilities.PlaybackComplete(true);
                            }
                        }
                    }
                }
                else
                {
                    throw new InvalidOperationException("Macro can't be loaded");
                }
            }
            catch (InvalidOperationException) { }
            catch (Autodesk.AutoCAD.Runtime.Exception ex)
            {
                ErrorStatus errorStatus = ex.ErrorStatus;
                // do nothing...
            }
            finally
            {
                if (userActivityFlagSet)
                    Autodesk.AutoCAD.Internal.Utils.SetUndoMark(false);
            }
        }

        /// <summary>
        /// Returns early when the AdskOPM service is already in the service dictionary, or when
        /// FindChildNode finds no IPropertyInspectorNode under the macro. Only otherwise is
        /// AcOpm.arx loaded.
        /// </summary>
        internal static void OpmInitialize(IMacroNode macro)
        {
            // Set OPM Service, if not there yet, if some chunks would need it
            if (SystemObjects.ServiceDictionary.Contains("AdskOPM")) // OPM_SERVICE
                return;

            // Do not load AcOpm.arx if no PIS are active
            IPropertyInspectorNode pis = Util.FindChildNode<IPropertyInspectorNode>(macro, true);

            if (pis == null)
                return;

            // Force AcOpm.arx being loaded
            SystemObjects.DynamicLinker.LoadModule("AcOpm.arx", false, true);
        }

        /// <summary>
        /// Every macro command is bound to the same callback, with the macro name used as both the
        /// global and local command name. The command runs with the pickfirst set, redraw and
        /// action macro flags.
        /// </summary>
        internal static void RegisterMacroAsCommand(string cmdName)
        {
            Utils.AddCommand(kGroupName, cmdName, cmdName,
                 CommandFlags.UsePickSet | CommandFlags.Redraw | CommandFlags.ActionMacro,
                 new CommandCallback(TheOnlyMacroCommand));
        }

        public static void UnRegisterMacroAsCommand(string cmdName)
        {
            Utils.RemoveCommand(kGroupName, cmdName);
        }

        /// <summary>
        /// Only eFromSearchPaths does anything here; a flag holding just eFromRegistry harvests
        /// nothing.
        /// </summary>
        public void HarvestMacros(MacroSearchFlag flag)
        {
            if ((flag & MacroSearchFlag.eFromSearchPaths) != 0)
                ProxiesFromFiles();
        }

        /// <summary>
        /// Keys are copied first because removing entries while enumerating Keys would throw. A
        /// proxy that is recording is kept, and its PathName is pointed at the default save path in
        /// the current ACTRECPATH. A proxy in playback is kept as it is. Every other proxy is
        /// removed, unregistered as a command and unhooked from its macro.
        /// </summary>
        private void ClearProxiesColl()
        {
            // Make a local copy, so we can remove elements from m_proxiesColl safely
            List<string> keyCopy = new List<string>();
            foreach (string key in m_proxiesColl.Keys)
                keyCopy.Add(key);

            foreach (string key in keyCopy)
            {
                MacroProxy proxy = null;
                if (m_proxiesColl.TryGetValue(key, out proxy)) // Performance!
                {
                    if (MacroProxy.StatusFlag.eRecording == proxy.Status)
                    {
                        proxy.PathName = GetDefaultSavePath(proxy.Macro.Name);
                        continue;
                    }

                    if (proxy.Status == MacroProxy.StatusFlag.ePlayback)
                        continue;

                    m_proxiesColl.Remove(key);

                    UnRegisterMacroAsCommand(key);
                    proxy.RemoveRegCommand();

                    if (proxy.Macro != null)
                    {
                        MacroNode node = proxy.Macro as MacroNode;
                        node.NodeModified -= new NodeModifiedEventHandler(macro_NodeModified);
                        // Clearing the owner detaches the node from this manager; AddMacro sets it
                        // again if the macro is re-added.
                        node.m_owner = null;
                    }
                }
            }

            // The MRU list is emptied even when some proxies survive; ProxiesFromFiles rebuilds it
            // from the names it read before calling this method.
            m_MRUList.Clear();
            MacroProxyModifiedEventArgs eventArg = new MacroProxyModifiedEventArgs(null, MacroProxyModifiedEventArgs.EventId.Refresh); 
            FireMacroCollectionModified(this, eventArg);
        }

        /// <summary>
        /// Order matters. The MRU names and the registered command names are read from the registry
        /// before ClearProxiesColl and UpdateRegistry overwrite them, then the folders are scanned,
        /// and finally the MRU list is restored and the registry is written again.
        /// </summary>
        private void ProxiesFromFiles()
        {
            if (m_notifier == null)
                m_notifier = new UnloadableMacrosNotifier();
            m_notifier.Clear();

            // RECPATH is placed first. Because AddMacro rejects a name already present, a macro in
            // the recording folder wins over a same-named file in ACTPATH, and an earlier ACTPATH
            // folder wins over a later one.
            List<DirectoryInfo> dirList = new List<DirectoryInfo>(PATH);
            dirList.Insert(0, RECPATH);

            List<string> mru = GetRawMRUFromFromRegistry();
            List<string> idgFromReg = GetMacroNamesFromReg();

            ClearProxiesColl();
            // This first write deletes the whole tree and records only the surviving recording or
            // playback proxies whose files exist, together with the group and an MRU key that is
            // now empty.
            UpdateRegistry();

            foreach (var kvD in dirList)
            {
                // Null entries and folders that no longer exist are skipped; RECPATH itself always
                // exists because its getter creates the folder.
                if (kvD != null && kvD.Exists) //FogBugz #36252: Invalid operation exception in Ac20.dll
                {
                    FileInfo[] files;
                    // A folder that cannot be listed because of access, I/O or path errors is
                    // skipped, and the scan moves on to the next one.
                    try { files = kvD.GetFiles("*" + MacroFileExt, SearchOption.TopDirectoryOnly); }
                    catch (UnauthorizedAccessException) { continue; }
                    catch (IOException) { continue; }
                    catch (ArgumentException) { continue; } // invlid path or filename - shouldn't happen but may be if registry is corrupt
                    foreach (var f in files)
                    {
                        string baseName = MacroProxy.GetBaseName(f);
                        // Names already present in the registry's command list skip validation. A
                        // new file whose base name has bad characters, is longer than 31
                        // characters or is protected goes to the notifier, is dropped from the MRU
                        // list and is not loaded.
                        if (!idgFromReg.Contains(baseName))
                        {
                            var fileItm = new FileItem(f);
                            if (fileItm.Status == FileItem.StatusFlag.eInvalidCmdName) //some invalid commamnd                        
                            {
                                m_notifier.Add(fileItm);
                                if (MRUList.Contains(baseName))
                                    MRUList.Remove(baseName);
                                continue;
                            }
                        }

                        // If a macro of the same name is already held, AddMacro returns false and
                        // the file gets no command of its own.
                        MacroProxy proxy = new MacroProxy(f);
                        if (AddMacro(proxy))
                        {
                            RegisterMacroAsCommand(proxy.Name);
                        }
                    }
                }
            }

            // The MRU list is rebuilt from the names saved before the clear; names with no macro
            // left are skipped, and at most MRUListSize are kept.
            LoadMRUListFromList(mru);

            // The second write passes false, so every proxy is listed under CommandKey without
            // checking that its file exists, and the rebuilt MRU list is saved.
            UpdateRegistry(false);

            // One balloon reports how many files were skipped; it is shown only when at least one
            // was.
            if (m_notifier.Count > 0)
                m_notifier.InfoBalloonNotify();
        }
        /// <summary>
        /// Reads ACTRECPATH on every access and creates the folder when it is missing, so even a
        /// plain read can create a directory.
        /// </summary>
        public static DirectoryInfo RECPATH
        {
            get
            {
                string recPath = ApplicationServices.Application.GetSystemVariable("ACTRECPATH") as string;
                DebugUtil.Assert(!string.IsNullOrEmpty(recPath));

                if (!Directory.Exists(recPath))
                    Directory.CreateDirectory(recPath);
                return new DirectoryInfo(recPath);
            }
        }

        /// <summary>
        /// Splits ACTPATH on ';' and keeps only the non-empty entries that exist. For example,
        /// "C:\A;;C:\Gone" gives just C:\A when C:\Gone does not exist.
        /// </summary>
        public static List<DirectoryInfo> PATH
        {
            get
            {
                string[] strPaths = ((string)(ApplicationServices.Application.GetSystemVariable("ACTPATH"))).Split(new char[] { ';' });
                if (strPaths.Length == 0) return null;

                List<DirectoryInfo> pathCollection = new List<DirectoryInfo>();

                foreach (string p in strPaths)
                {
                    if (!string.IsNullOrEmpty(p))
                    {
                        DirectoryInfo di = new DirectoryInfo(p);
                        if (di.Exists)
                            pathCollection.Add(di);
                    }
                }
                return pathCollection;
            }
        }

        /// <summary>
        /// For example, "Macro1" becomes &lt;ACTRECPATH&gt;\Macro1.actm; going through RECPATH
        /// creates the folder if it is missing.
        /// </summary>
        public static string GetDefaultSavePath(string macroName)
        {
            string fName = macroName + MacroFileExt;

            return Path.Combine(RECPATH.FullName, fName);
        }

        internal void UpdateRegistry()
        {
            UpdateRegistry(true);
        }

        /// <summary>
        /// Rebuilds the registry from scratch: the RegRoot tree is deleted and recreated with the
        /// loader values, naming this assembly's location as LOADER. Each command value stores the
        /// macro name as both name and data. With checkFileExists set, proxies whose file is gone
        /// are left out.
        /// </summary>
        internal void UpdateRegistry(bool checkFileExists)
        {
            RegistryKey rk = Registry.CurrentUser.OpenSubKey(RegRoot, true);

            if (rk != null)
            {
                rk.Close();
                Registry.CurrentUser.DeleteSubKeyTree(RegRoot);
            }

            using (rk = Registry.CurrentUser.CreateSubKey(RegRoot))
            {
                if (!DebugUtil.Verify(rk != null)) return;

                rk.SetValue("DESCRIPTION", "AutoCAD Action Commands");
                rk.SetValue("LOADCTRLS", 12);
                rk.SetValue("LOADER", System.Reflection.Assembly.GetExecutingAssembly().Location);
                rk.SetValue("MANAGED", 1);
            }

            using (RegistryKey rkCmds = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(CommandKey))
            {
                if (rkCmds != null)
                    foreach (MacroProxy proxy in m_proxiesColl.Values)
                    {
                        if (checkFileExists && !File.Exists(proxy.PathName)) continue;
                        rkCmds.SetValue(proxy.Name, proxy.Name);
                    }
            }

            using (RegistryKey rkGrps = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(GroupKey))
            {
                if (rkGrps != null)
                    rkGrps.SetValue(kGroupName, kGroupName);
            }

            using (RegistryKey rkMRU = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(MRUKey))
            {
                // MRU names are written from the last entry to the first, each stored with the
                // name as both value name and data.
                for (int ii = m_MRUList.Count - 1; ii >= 0; ii--)
                {
                    string cmdname = m_MRUList[ii];
                    rkMRU.SetValue(cmdname, cmdname);
                }
            }
        }

        /// <summary>
        /// Returns the value names under CommandKey, or an empty list when the key is missing;
        /// ProxiesFromFiles uses them to skip validating names that were registered before.
        /// </summary>
        private List<string> GetMacroNamesFromReg()
        {
            List<string> lst = new List<string>();

            using (RegistryKey rkCmds = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(CommandKey, false))
            {
                if (rkCmds != null)
                {
                    string[] valNames = rkCmds.GetValueNames();
                    if (valNames != null)
                        lst.AddRange(valNames);
                    rkCmds.Close();
                }
            }
            return lst;
        }

        /// <summary>
        /// Re-keys a proxy after its Name has changed. The entry under the old key is removed and
        /// stored again under the new name. Modifying the dictionary inside the foreach is followed
        /// at once by break, so the enumeration never resumes. A recording proxy keeps its MRU list
        /// untouched.
        /// </summary>
        internal void ReAddProxy(MacroProxy proxy)
        {
            if (!m_proxiesColl.ContainsValue(proxy))
                return;

            foreach (string oldKey in m_proxiesColl.Keys)
            {
                if (object.ReferenceEquals(m_proxiesColl[oldKey], proxy))
                {
                    m_proxiesColl.Remove(oldKey);
                    DebugUtil.Assert(!m_proxiesColl.ContainsValue(proxy));
                    m_proxiesColl[proxy.Name] = proxy;
                    if (proxy.Status != MacroProxy.StatusFlag.eRecording)
                        ReplaceMRUList(oldKey, proxy.Name);
                    break;
                }
            }
        }

        /// <summary>
        /// Built once on first access and shared; every macro file read through it goes through
        /// TypeRedirectionBinder.
        /// </summary>
        public static IFormatter Formatter
        {
            get
            {
                if (m_formatter == null)
                {
                    m_formatter = new BinaryFormatter();
                    m_formatter.Binder = new TypeRedirectionBinder();
                }
                return m_formatter;
            }
        }

        /// <summary>
        /// Maps four fully qualified type names to the types now in use and resolves all other
        /// names by assembly-qualified name. If Type.GetType cannot find the type it returns null,
        /// and the check below then refuses it.
        /// </summary>
        private sealed class TypeRedirectionBinder : SerializationBinder
        {
            public override Type BindToType(string assemblyName, string typeName)
            {
                Type typeToDeserialize = null;
                switch (typeName)
                {
                    case "Autodesk.AutoCAD.PreviousInput.InputControlFlags":
                        typeToDeserialize = typeof(InputControlFlags);
                        break;
                    case "Autodesk.AutoCAD.PreviousInput.InputModes":
                        typeToDeserialize = typeof(InputModes);
                        break;
                    case "Autodesk.AutoCAD.Internal.Reactors.IPEEventArgs+IPEExitStatus":
                        typeToDeserialize = typeof(IPEEventArgs.IPEExitStatus);
                        break;
                    // Workaround for ToolPalettes not found during loading of macros.
                    case "Autodesk.AutoCAD.Windows.ToolPalette.TPOperationFlag":
                        typeToDeserialize = typeof(Autodesk.AutoCAD.Windows.ToolPalette.TPOperationFlag);
                        break;
                    default:
                        typeToDeserialize = Type.GetType(typeName + ", " + assemblyName);
                        break;
                }
                // Only the types a macro holds are bound; any other type in a file is refused.
                if (typeToDeserialize == null || !IsMacroType(typeToDeserialize))
                    throw new SerializationException("A macro file cannot hold the type " + typeName + ".");
                return typeToDeserialize;
            }

            // The framework types of the recorder's fields: Guid, Version, and the collections with
            // the comparer and pairs a Dictionary writes.
            private static readonly Type[] m_frameworkTypes = { typeof(object), typeof(string), typeof(Guid), typeof(Version),
                typeof(List<>), typeof(Dictionary<,>), typeof(KeyValuePair<,>), EqualityComparer<string>.Default.GetType().GetGenericTypeDefinition() };

            /// <summary>
            /// The recorder's own types, enums, primitives and the framework types above, and the
            /// arrays and generic types made only of them.
            /// </summary>
            private static bool IsMacroType(Type type)
            {
                // Arrays are judged by their element type, and generic types by every argument and
                // then by their definition. For example, Dictionary<string, List<Guid>> passes,
                // because string, Guid, List<> and Dictionary<,> all qualify, while List<Uri>
                // fails on Uri.
                if (type.IsArray)
                    return IsMacroType(type.GetElementType());
                if (type.IsGenericType)
                {
                    foreach (Type argument in type.GetGenericArguments())
                        if (!IsMacroType(argument))
                            return false;
                    type = type.GetGenericTypeDefinition();
                }
                return type.Assembly == typeof(MacroManager).Assembly || type.IsEnum || type.IsPrimitive
                    || Array.IndexOf(m_frameworkTypes, type) >= 0;
            }
        }

        /// <summary>
        /// Returns the names of all proxies that are not recording, sorted by the default string
        /// comparer of SortedList.
        /// </summary>
        public IList<string> MacroNames
        {
            get
            {
                SortedList<string, object> macroNames = new SortedList<string, object>(m_proxiesColl.Count);
                foreach (var pc in m_proxiesColl.Values)
                {
                    if (MacroProxy.StatusFlag.eRecording != pc.Status)
                        macroNames.Add(pc.Name, null);
                }
                return macroNames.Keys;
            }
        }

        /// <summary>
        /// Returns the loaded macro, loads it from its file when asked, or returns null. A macro
        /// that fails to load is removed from the collection, but its file is left alone, unless
        /// the removal is ruled out below.
        /// </summary>
        public IMacroNode GetMacro(string name, bool bCreateIfNotFound)
        {
            string key = name;
            if (!m_proxiesColl.ContainsKey(key)) return null;

            MacroProxy proxy = m_proxiesColl[key];
            if (proxy.Macro != null)
                return proxy.Macro;

            if (bCreateIfNotFound)
            {
                if (proxy.Load())
                {
                    proxy.Macro.NodeModified += new NodeModifiedEventHandler(macro_NodeModified);
                    return proxy.Macro;
                }
                else // file not found, unload it
                {
                    // Test for condition that macro funtion icon executing the deleted macro that is we are not recording
                    bool keepMacro = false;

                    // The proxy is kept while a recording is under way, since a macro can play
                    // back during a recording, or when the command in progress is this very macro
                    // (compared ignoring case). Otherwise it is removed from the collection and
                    // its command is unregistered.
                    if (ApplicationServices.Application.DocumentManager.MdiActiveDocument != null)
                    {
                        if (RecorderServices.Instance().GetDocumentData().MacroRecorder.IsRecording)
                            // We're recording a macro, and playing back another macro at the same time.
                            // That happens when playing back macro with slide show command in it.
                            keepMacro = true;
                        else
                        {
                            string cmdNameInProgress = ApplicationServices.Application.DocumentManager.MdiActiveDocument.CommandInProgress;
                            if (!string.IsNullOrEmpty(cmdNameInProgress))
                            {
                                if (0 == string.Compare(cmdNameInProgress, name, true))
                                    keepMacro = true;
                            }
                        }
                    }

                    if (!keepMacro)
                        RemoveMacro(name, false);
                }
            }

            return null;
        }

        /// <summary>
        /// Returns null when no proxy has that name; the lookup ignores case.
        /// </summary>
        public MacroProxy GetProxy(string key)
        {
            MacroProxy proxy = null;
            m_proxiesColl.TryGetValue(key, out proxy);
            return proxy;
        }

        /// <summary>
        /// Matches by reference with a linear scan over all proxies; returns null when the macro
        /// has no proxy.
        /// </summary>
        public MacroProxy GetProxy(IMacroNode macro)
        {
            if (!DebugUtil.Verify(macro != null)) return null;

            foreach (MacroProxy proxy in m_proxiesColl.Values)
            {
                if (proxy.Macro == macro)
                {
                    return proxy;
                }
            }
            return null;
        }

        /// <summary>
        /// If a proxy with the file's base name already exists, that proxy is used and its macro
        /// returned, even when it points at a different file.
        /// </summary>
        public IMacroNode LoadMacro(string filename)
        {
            if (!System.IO.File.Exists(filename))
                return null;

            FileInfo fi = new FileInfo(filename);
            MacroProxy proxy = new MacroProxy(fi);

            if (!m_proxiesColl.ContainsKey(proxy.Name))
            {
                AddMacro(proxy);
                RegisterMacroAsCommand(proxy.Name);
            }
            return GetMacro(proxy.Name, true);
        }

        /// <summary>
        /// A macro with no proxy yet gets a new one added to the collection before saving, but it
        /// is not registered as a command here.
        /// </summary>
        public bool SaveMacro(IMacroNode macro, SaveMacroFlag saveFlag)
        {
            if (macro == null) throw new ArgumentNullException("Invalid macro");

            MacroProxy proxy = GetProxy(macro);

            if (proxy == null)
            {
                proxy = new MacroProxy(macro, false);
                AddMacro(proxy);
            }
            return proxy.Save(saveFlag);
        }

        public void SaveMacroAs(string filename, IMacroNode macro)
        {
            if (macro == null) throw new ArgumentNullException("Invalid macro");

            MacroProxy proxy = GetProxy(macro);
            if (proxy == null)
            {
                // A copy (CopyMacro) is hooked already; AddMacro hooks it again.
                ((MacroNode)macro).NodeModified -= new NodeModifiedEventHandler(macro_NodeModified);
                proxy = new MacroProxy(macro, true);
                AddMacro(proxy);
            }
            // The name comes from the file name without extension and the path is made absolute
            // before the file is created; the dictionary key is not changed by this method.
            proxy.Name = Path.GetFileNameWithoutExtension(filename);
            proxy.PathName = Path.GetFullPath(filename);
            proxy.Save(SaveMacroFlag.Create);
        }

        /// <summary>
        /// Checks run in this order: empty, longer than 31 characters, a leading '_' or '-', any
        /// character that is not a letter, digit, '_' or '-', and then the command table. For
        /// example, "my macro" fails on the space with InvalidCharacters, and "_Fix" fails on its
        /// first character.
        /// </summary>
        public MacroNameStatus ValidateMacroName(string name)
        {
            if (String.IsNullOrEmpty(name))
                return MacroNameStatus.Empty;

            if (name.Length > 31)
                { return MacroNameStatus.NameTooLong; }

            if (name.StartsWith("_") || name.StartsWith("-"))
            {
                return MacroNameStatus.InvalidCharacters;
            }

            foreach (char c in name)
            {
                if (!(Char.IsLetterOrDigit(c) || (c.CompareTo('_') == 0) || (c.CompareTo('-') == 0)))
                {
                    return MacroNameStatus.InvalidCharacters;
                }
            }

            // A result of AutoLISP alone is protected. None is free unless a recording proxy holds
            // the name. A result including BuiltIn is in use only if this manager holds that
            // macro, and reports InPlayback while it plays. Anything else is protected.
            CommandTypeFlags res = Utils.IsCommandNameInUse(name);

            if (CommandTypeFlags.AutoLISP == res)
                return MacroNameStatus.ProtectedCommandName;

            if (res == CommandTypeFlags.None)
            {
                MacroProxy proxy = null;
                if (m_proxiesColl.TryGetValue(name, out proxy))
                    // Performance!
                {
                    if (MacroProxy.StatusFlag.eRecording == proxy.Status)
                        return MacroNameStatus.InRecording;
                }
                return MacroNameStatus.OK;
            }

            if ((CommandTypeFlags.BuiltIn & res) == CommandTypeFlags.BuiltIn)
            {
                MacroProxy proxy = null;
                if (m_proxiesColl.TryGetValue(name, out proxy))
                {
                    if (MacroProxy.StatusFlag.ePlayback == proxy.Status)
                        { return MacroNameStatus.InPlayback; }

                    return MacroNameStatus.MacroNameInUse;
                }
                return MacroNameStatus.OK;
            }

            return MacroNameStatus.ProtectedCommandName;
        }

        /// <summary>
        /// The new macro gets a generated name and is added to the collection, but it is not
        /// registered as a command.
        /// </summary>
        public IMacroNode CreateNewMacro()
        {
            MacroNode macro = new MacroNode(this, GenerateDefaultMacroName());
            AddMacro(new MacroProxy(macro, true));
            return macro;
        }

        /// <summary>
        /// Unregisters and drops the proxy. The file is deleted only on request, and only when it
        /// exists and the proxy is not recording. Listeners get ChildRemoved for a loaded macro
        /// and, for non-recording proxies, the MRU entry is removed and a Removed event fires.
        /// </summary>
        public void RemoveMacro(string name, bool deleteFile)
        {
            string key = name;

            if (!m_proxiesColl.ContainsKey(key))
                return;

            MacroProxy proxy = m_proxiesColl[key];

            m_proxiesColl.Remove(key);
            UnRegisterMacroAsCommand(key);
            proxy.RemoveRegCommand();

            if (deleteFile && File.Exists(proxy.PathName) && (proxy.Status != MacroProxy.StatusFlag.eRecording))
                proxy.Delete(true);

            if (proxy.Macro != null) // Can be null as result of proxy.Delete()
            {
                MacroNode node = proxy.Macro as MacroNode;
                node.NodeModified -= new NodeModifiedEventHandler(macro_NodeModified);
                node.m_owner = null;
                NodeModifiedEventArgs childArg = new NodeModifiedEventArgs(node, NodeModifiedEventArgs.EventId.ChildRemoved);
                m_services.FireNodeModified(this, childArg);
            }

            if (proxy.Status != MacroProxy.StatusFlag.eRecording)
            {
                RemoveFromMRUList(name);
                MacroProxyModifiedEventArgs childArg = new MacroProxyModifiedEventArgs(proxy, MacroProxyModifiedEventArgs.EventId.Removed);
                FireMacroCollectionModified(this, childArg);
            }

            DebugUtil.Assert(Utils.IsCommandNameInUse(name) == CommandTypeFlags.None);
        }

        public bool HasMacro(string name)
        {
            return m_proxiesColl.ContainsKey(name);
        }

        /// <summary>
        /// Returns false for a null proxy or for a name already held, ignoring case. The macro, if
        /// already loaded, gets this manager as owner and is hooked for events. Added fires only
        /// for non-recording proxies whose Macro is set.
        /// </summary>
        public bool AddMacro(MacroProxy proxy)
        {
            if (!DebugUtil.Verify(proxy != null)) return false;

            string key = proxy.Name;

            if (m_proxiesColl.ContainsKey(key))
            {
                return false;
            }

            m_proxiesColl[key] = proxy;

            if (proxy.Macro != null)
            {
                MacroNode node = proxy.Macro as MacroNode;
                node.m_owner = this;
                node.NodeModified += new NodeModifiedEventHandler(macro_NodeModified);
            }

            if (proxy.Status != MacroProxy.StatusFlag.eRecording)
                if (proxy.Macro != null)
                {
                    MacroProxyModifiedEventArgs childArg = new MacroProxyModifiedEventArgs(proxy, MacroProxyModifiedEventArgs.EventId.Added);
                    FireMacroCollectionModified(this, childArg);
                }

            return true;
        }

        /// <summary>
        /// The clone gets a fresh default name and joins the collection without a command
        /// registration.
        /// </summary>
        public IMacroNode CloneMacro(IMacroNode macro)
        {
            if (!DebugUtil.Verify(macro != null)) return null;

            IMacroNode macdc = ((macro as BaseNode).Clone() as IMacroNode);
            MacroProxy proxy = new MacroProxy(macdc, true);
            proxy.Name = GenerateDefaultMacroName();

            AddMacro(proxy);

            return macdc;
        }

        /// <summary>
        /// The copy is owned and hooked but never added to the collection, which is why SaveMacroAs
        /// unhooks it before adding it.
        /// </summary>
        public IMacroNode CopyMacro(IMacroNode macro)
        {
            // Don't add it to the key coll, no Macro Properties Dialog etc.
            if (!DebugUtil.Verify(macro != null)) return null;

            IMacroNode myMacro = ((macro as BaseNode).Clone() as IMacroNode);
            MacroNode nodeCp = myMacro as MacroNode;
            nodeCp.m_owner = this;
            nodeCp.NodeModified += new NodeModifiedEventHandler(macro_NodeModified);

            return myMacro;
        }

        /// <summary>
        /// Tries the numbers 1, 2, 3 and so on in the localized format until a name is neither held
        /// here, nor in use as a command, nor taken by an existing file in RECPATH. If 1 and 2 are
        /// taken, the name uses 3.
        /// </summary>
        internal string GenerateDefaultMacroName()
        {
            int retry = 1;
            string nameFormat = LocalResources.DEFAULT_MACRO_NAME_FORMAT;
            string defaultName;
            do
            {
                defaultName = string.Format(nameFormat, retry++);
            }
            while (m_proxiesColl.ContainsKey(defaultName) ||
                (Utils.IsCommandNameInUse(defaultName) != CommandTypeFlags.None) ||
                File.Exists(GetDefaultSavePath(defaultName)));

            return defaultName;
        }

        /// <summary>
        /// Relays a macro's node events through RecorderServices so that listeners there see
        /// changes to every hooked macro.
        /// </summary>
        void macro_NodeModified(object senderNode, NodeModifiedEventArgs ea)
        {
            m_services.FireNodeModified(senderNode, ea);
        }

        /// <summary>
        /// Same linear reference search as GetProxy(IMacroNode), but without the null check.
        /// </summary>
        MacroProxy ProxyFromNode(IMacroNode macro)
        {
            foreach (MacroProxy proxy in m_proxiesColl.Values)
            {
                if (proxy.Macro == macro)
                {
                    return proxy;
                }
            }

            return null;
        }

        #region MRU
        /// <summary>
        /// Index 0 holds the most recently used macro; the list never grows beyond MRUListSize.
        /// </summary>
        private ListWithEvents<string> m_MRUList;

        public IList<string> MRUList
        {
            get { return m_MRUList; }
        }

        /// <summary>
        /// Collects the data of every non-empty string value under MRUKey; values of any other kind
        /// are skipped, and a missing key yields an empty list.
        /// </summary>
        private static List<string> GetRawMRUFromFromRegistry()
        {
            List<string> raw = new List<string>();

            using (RegistryKey mruKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(MacroManager.MRUKey, false))
            {
                if (mruKey == null) return raw;

                string[] sa = mruKey.GetValueNames();
                foreach (string name in sa)
                {
                    if ((mruKey.GetValueKind(name) == RegistryValueKind.String))
                    {
                        string value = mruKey.GetValue(name) as string;
                        if (DebugUtil.Verify(!string.IsNullOrEmpty(value)))
                            raw.Add(value);
                    }
                }
            }

            return raw;
        }

        internal void LoadMRUListFromRegistry()
        {
            ClearMRUList();
            LoadMRUListFromList(GetRawMRUFromFromRegistry());
        }

        /// <summary>
        /// Each name goes to the front of the list as it is added, so loading A, B, C gives C, B,
        /// A. Names with no macro are skipped, and the loop stops once MRUListSize names have been
        /// added.
        /// </summary>
        private void LoadMRUListFromList(List<string> list)
        {
            int ctr = 0;
            foreach (string macroName in list)
            {
                if (HasMacro(macroName))
                {
                    AddToMRUList(macroName);

                    if (++ctr >= MacroManager.MRUListSize)
                        break;
                }
            }
        }

        /// <summary>
        /// A new name evicts the last entry when the list is full and is then inserted at the
        /// front; a name already in the list is moved to the front. For example, adding E to
        /// [A,B,C,D] gives [E,A,B,C], and adding B to [A,B,C] gives [B,A,C].
        /// </summary>
        public void AddToMRUList(string macro)
        {
            if (!DebugUtil.Verify(!String.IsNullOrEmpty(macro))) return;

            int pos = GetIndexOfMacroInMRUList(macro);
            if (pos < 0)
            {
                if (m_MRUList.Count > MRUListSize - 1)
                    m_MRUList.RemoveAt(MRUListSize - 1);
                m_MRUList.Insert(0, macro);
                return;
            }
            if (pos > 0)
            {
                m_MRUList.Move(pos, 0);
            }
        }

        /// <summary>
        /// The equality check here is case-sensitive, so a rename that only changes case still
        /// replaces the entry; only the first match, found ignoring case, is replaced.
        /// </summary>
        void ReplaceMRUList(string oldMacro, string newMacro)
        {
            if (!DebugUtil.Verify(!String.IsNullOrEmpty(oldMacro))) return;
            if (!DebugUtil.Verify(!String.IsNullOrEmpty(newMacro))) return;

            if (0 == String.Compare(oldMacro, newMacro)) return;

            int pos = GetIndexOfMacroInMRUList(oldMacro);
            if (pos >= 0)
            {
                m_MRUList[pos] = newMacro;
            }
        }

        /// <summary>
        /// Loops until no entry matches, ignoring case, so every copy of the name is removed.
        /// </summary>
        void RemoveFromMRUList(string macroName)
        {
            int pos = -1;
            while ((pos = GetIndexOfMacroInMRUList(macroName)) != -1)
                m_MRUList.RemoveAt(pos);
        }

        void ClearMRUList()
        {
            m_MRUList.Clear();
        }

        /// <summary>
        /// Linear search ignoring case; returns -1 when the name is absent.
        /// </summary>
        int GetIndexOfMacroInMRUList(string macroName)
        {
            for (int ii = 0; ii < m_MRUList.Count; ii++)
            {
                if (0 == String.Compare(macroName, m_MRUList[ii], true))
                    return ii;
            }
            return -1;
        }
        #endregion

        /// <summary>
        /// Wraps one playback. The macro is cloned so that the run works on its own instance; the
        /// clone is set as the document's playback macro and hooked for events. Dispose undoes
        /// both, which TheOnlyMacroCommand relies on through its using block.
        /// </summary>
        internal class MacroClone : IInvokable, IDisposable
        {
            private IMacroNode m_macro;
            private ClonedMacroWithName m_clone;
            private DocumentData m_docData;
            private MacroManager m_macroManager;

            internal MacroClone(IMacroNode macro)
            {
                m_macro = macro;
                INode source = (macro as BaseNode).Clone() as IMacroNode;
                m_clone = new ClonedMacroWithName(ref source);
                // The clone takes the original's name through mName, because ClonedMacroWithName
                // reads Name only from that field.
                m_clone.mName = macro.Name;
                m_docData = RecorderServices.Instance().GetDocumentData() as DocumentData;
                m_docData.PlaybackMacroInternal = m_clone;
                m_macroManager = RecorderServices.Instance().Macros as MacroManager;
                m_clone.m_owner = m_macroManager;
                m_clone.NodeModified += new NodeModifiedEventHandler(m_macroManager.macro_NodeModified);
            }

            public void Dispose()
            {
                m_docData.PlaybackMacroInternal = null;
                m_clone.NodeModified -= new NodeModifiedEventHandler(m_macroManager.macro_NodeModified);
            }

            public bool CanInvoke
            {
                get { return m_clone.CanInvoke; }
            }

            public InvokeStatus Invoke()
            {
                return m_clone.Invoke();
            }

            public void PreInvoke()
            {
                m_clone.PreInvoke();
            }

            /// <summary>
            /// MacroNode whose Name returns the mName field, which stays null until it is assigned.
            /// </summary>
            internal class ClonedMacroWithName : MacroNode
            {
                public string mName;

                internal ClonedMacroWithName(ref INode srcMacro)
                    : base(ref srcMacro)
                {
                    DebugUtil.Assert(srcMacro is MacroNode);
                }

                public override string Name
                {
                    get { return mName; }
                }
            }
        }

        /// <summary>
        /// Validates the file's base name once, at construction. Only InvalidCharacters,
        /// NameTooLong and ProtectedCommandName mark the file eInvalidCmdName; other results, such
        /// as MacroNameInUse or InRecording, leave eUnknown, and the file is still loaded.
        /// </summary>
        internal class FileItem
        {
            private FileInfo mfile;
            private StatusFlag mstatus;

            public FileItem(FileInfo fi)
            {
                mfile = fi;
                mstatus = StatusFlag.eUnknown;
                string baseName = MacroProxy.GetBaseName(mfile);
                MacroNameStatus nameStatus = RecorderServices.Instance().Macros.ValidateMacroName(baseName);
                if (nameStatus == MacroNameStatus.InvalidCharacters ||
                    nameStatus == MacroNameStatus.NameTooLong ||
                    nameStatus == MacroNameStatus.ProtectedCommandName)
                {
                    mstatus = StatusFlag.eInvalidCmdName;
                }
            }

            public string File
            {
                get { return mfile.FullName; }
            }

            public string BaseName
            {
                get { return MacroProxy.GetBaseName(mfile); }
            }

            public StatusFlag Status
            {
                get { return mstatus; }
                set { mstatus = value; }
            }

            public enum StatusFlag
            {
                eUnknown = 1,
                eInvalidCmdName = 2,
            }
        }

        /// <summary>
        /// Holds the files skipped by a harvest and shows a single balloon whose title includes
        /// their count; nothing is shown when no balloon manager is available.
        /// </summary>
        internal class UnloadableMacrosNotifier : List<FileItem>
        {
            public void InfoBalloonNotify()
            {
                InfoBalloonManager manager = InfoBalloonManager.GetManager();
                if (manager == null)
                    return;

                InfoBalloonEventArgs args = new InfoBalloonEventArgs("ArInvalidMacroName", "Action Recorder",
                    string.Format(LocalResources.BUBBLE_TITLE, Count),
                    LocalResources.BUBBLE_CONTENT, LocalResources.BUBBLE_CONTENT_EXTENDED,
                    (System.Windows.Media.ImageSource)null);
                manager.ShowInfoBalloon(args);
            }
        }

        /// <summary>
        /// HarvestMacros only tests the eFromSearchPaths bit.
        /// </summary>
        public enum MacroSearchFlag
        {
            eFromRegistry = 1,
            eFromSearchPaths = 2,
        }
    }
}
