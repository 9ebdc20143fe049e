using System;
using System.IO;
using Microsoft.Win32;
using Autodesk.AutoCAD.Internal;

namespace Autodesk.AutoCAD.MacroRecorder
{
    /// <summary>
    /// One macro of the macro manager: its name (which is also its command name), its .actm file
    /// and, once loaded or recorded, the macro itself. A macro found on disk is only read when it
    /// is first needed (Load).
    /// </summary>
    public class MacroProxy
    {
        /// <summary>
        /// eRecording: created in memory and not saved yet, so it is no command and is not listed.
        /// ePlayback: running now.
        /// </summary>
        public enum StatusFlag
        {
            eIdle = 0,
            eRecording = 1,
            ePlayback = 2
        }

        private string m_name;
        private string m_pathName;
        private IMacroNode m_macro;
        private StatusFlag m_status = StatusFlag.eIdle;
        private StatusFlag m_statusBeforePlayback = StatusFlag.eIdle;

        /// <summary>
        /// A macro file found on disk; the file name without extension is the macro's name.
        /// </summary>
        public MacroProxy(FileInfo file)
        {
            m_name = GetBaseName(file);
            m_pathName = file.FullName;
        }

        /// <summary>
        /// A macro held in memory. It gets the next default name (the one CreateNewMacro gave the
        /// new macro) and the default path in ACTRECPATH. bNew marks a macro that is being
        /// recorded or was cloned and has not been saved yet.
        /// </summary>
        public MacroProxy(IMacroNode macro, bool bNew)
        {
            m_macro = macro;
            m_name = Manager.GenerateDefaultMacroName();
            m_pathName = MacroManager.GetDefaultSavePath(m_name);
            m_status = bNew ? StatusFlag.eRecording : StatusFlag.eIdle;
        }

        private static MacroManager Manager
        {
            get { return (MacroManager)RecorderServices.Instance().Macros; }
        }

        public static string GetBaseName(FileInfo file)
        {
            return Path.GetFileNameWithoutExtension(file.Name);
        }

        /// <summary>
        /// The macro's name. Renaming a saved macro renames its file and its command; listeners
        /// hear Modified with the old name.
        /// </summary>
        public string Name
        {
            get { return m_name; }
            set
            {
                if (string.IsNullOrEmpty(value) || string.Compare(value, m_name) == 0)
                    return;
                string oldName = m_name;
                bool isCommand = m_status != StatusFlag.eRecording;
                if (isCommand)
                {
                    MacroManager.UnRegisterMacroAsCommand(oldName);
                    RemoveRegCommand();
                }
                string newPath = Path.Combine(Path.GetDirectoryName(m_pathName), value + MacroManager.MacroFileExt);
                if (File.Exists(m_pathName) && string.Compare(m_pathName, newPath, true) != 0)
                    File.Move(m_pathName, newPath);
                m_pathName = newPath;
                m_name = value;
                Manager.ReAddProxy(this);
                if (isCommand)
                {
                    MacroManager.RegisterMacroAsCommand(m_name);
                    AddRegCommand();
                    Manager.FireMacroCollectionModified(Manager,
                        new MacroProxyModifiedEventArgs(this, oldName, MacroProxyModifiedEventArgs.EventId.Modified));
                }
            }
        }

        public string PathName
        {
            get { return m_pathName; }
            set { m_pathName = value; }
        }

        /// <summary>
        /// The macro, or null while it has not been read from its file.
        /// </summary>
        public IMacroNode Macro
        {
            get { return m_macro; }
        }

        public StatusFlag Status
        {
            get { return m_status; }
        }

        /// <summary>
        /// Reads the macro from its file. False when the file is missing or cannot be read; an
        /// unreadable file is reported.
        /// </summary>
        public bool Load()
        {
            if (m_macro != null)
                return true;
            if (!File.Exists(m_pathName))
                return false;
            try
            {
                using (FileStream stream = new FileStream(m_pathName, FileMode.Open, FileAccess.Read, FileShare.Read))
                {
                    m_macro = BaseNode.Load(stream) as IMacroNode;
                }
            }
            catch (Exception)
            {
                m_macro = null;
            }
            if (m_macro == null)
            {
                ReportError(string.Format(LocalResources.MACRO_UNREADABLE, m_pathName));
                return false;
            }
            return true;
        }

        /// <summary>
        /// Writes the macro to its file. Create asks before an existing file is replaced. A macro
        /// saved for the first time becomes a command and is announced as Added; a saved macro is
        /// announced as Modified. On failure the reason is reported and the macro stays in memory.
        /// </summary>
        public bool Save(SaveMacroFlag saveFlag)
        {
            if (m_macro == null)
                return false;
            if (IsOSReservedName(m_name))
            {
                ReportError(string.Format(LocalResources.ERROR_FILE_OSRESERVED, m_name));
                return false;
            }
            if (saveFlag == SaveMacroFlag.Create && File.Exists(m_pathName))
            {
                if (!AskReplace(m_name))
                {
                    Manager.FireMacroCollectionModified(Manager,
                        new MacroProxyModifiedEventArgs(this, MacroProxyModifiedEventArgs.EventId.CancelSave));
                    return false;
                }
            }
            if (File.Exists(m_pathName) && (File.GetAttributes(m_pathName) & FileAttributes.ReadOnly) != 0)
            {
                ReportError(string.Format(LocalResources.ERROR_FILE_READONLY, m_pathName));
                ReportError(string.Format(LocalResources.ERROR_EDIT_IN_MEMORY, m_name));
                return false;
            }
            try
            {
                string folder = Path.GetDirectoryName(m_pathName);
                if (!Directory.Exists(folder))
                    Directory.CreateDirectory(folder);
                using (FileStream stream = new FileStream(m_pathName, FileMode.Create, FileAccess.Write))
                {
                    ((BaseNode)m_macro).Save(stream);
                }
            }
            catch (Exception ex)
            {
                if (ex is UnauthorizedAccessException || ex is IOException)
                {
                    ReportError(string.Format(LocalResources.ERROR_FOLDER_ACCESS_DENIED, Path.GetDirectoryName(m_pathName)));
                    ReportError(string.Format(LocalResources.ERROR_EDIT_IN_MEMORY, m_name));
                    return false;
                }
                throw;
            }

            if (m_status == StatusFlag.eRecording)
            {
                m_status = StatusFlag.eIdle;
                MacroManager.RegisterMacroAsCommand(m_name);
                AddRegCommand();
                Manager.FireMacroCollectionModified(Manager,
                    new MacroProxyModifiedEventArgs(this, MacroProxyModifiedEventArgs.EventId.Added));
            }
            else
            {
                AddRegCommand();
                Manager.FireMacroCollectionModified(Manager,
                    new MacroProxyModifiedEventArgs(this, MacroProxyModifiedEventArgs.EventId.Modified));
            }
            return true;
        }

        // The task dialog calls are kept in methods of their own: TaskDialogUtil's overloads take
        // WPF windows, so only a method that calls it needs WPF when it is compiled.
        private static void ReportError(string message)
        {
            RecorderServices.Instance().TaskDialogUtilities.Error(true, message);
        }

        private static bool AskReplace(string name)
        {
            return RecorderServices.Instance().TaskDialogUtilities.NameAlreadyExists(true, null, name) == TaskDialogUtil.NameAlreadyExistsChoice.Replace;
        }

        /// <summary>
        /// Deletes the file when asked and forgets the macro.
        /// </summary>
        public void Delete(bool deleteFile)
        {
            if (deleteFile && File.Exists(m_pathName))
                File.Delete(m_pathName);
            if (m_macro != null)
                m_macro.Dispose();
            m_macro = null;
        }

        /// <summary>
        /// Removes the macro's entry from the Commands key of the registry.
        /// </summary>
        public void RemoveRegCommand()
        {
            using (RegistryKey rkCmds = Registry.CurrentUser.OpenSubKey(MacroManager.CommandKey, true))
            {
                if (rkCmds != null && rkCmds.GetValue(m_name) != null)
                    rkCmds.DeleteValue(m_name, false);
            }
        }

        private void AddRegCommand()
        {
            using (RegistryKey rkCmds = Registry.CurrentUser.CreateSubKey(MacroManager.CommandKey))
            {
                if (rkCmds != null)
                    rkCmds.SetValue(m_name, m_name);
            }
        }

        public void StartPlayback()
        {
            if (m_status == StatusFlag.ePlayback)
                return;
            m_statusBeforePlayback = m_status;
            m_status = StatusFlag.ePlayback;
        }

        public void StopPlayback()
        {
            if (m_status != StatusFlag.ePlayback)
                return;
            m_status = m_statusBeforePlayback;
        }

        /// <summary>
        /// Device names that Windows does not allow as file names (CON, PRN, AUX, NUL, COM1-9,
        /// LPT1-9).
        /// </summary>
        private static bool IsOSReservedName(string name)
        {
            string n = (name ?? "").ToUpperInvariant();
            if (n == "CON" || n == "PRN" || n == "AUX" || n == "NUL")
                return true;
            return n.Length == 4 && (n.StartsWith("COM") || n.StartsWith("LPT")) && n[3] >= '1' && n[3] <= '9';
        }
    }
}
