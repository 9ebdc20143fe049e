using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.ApplicationServices;
using AcApDoc = Autodesk.AutoCAD.ApplicationServices.Document;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Internal.PreviousInput;
using Autodesk.AutoCAD.Internal;
using System.Xml.Serialization;
using System.Xml.Schema;
using Autodesk.Windows;
using Autodesk.AutoCAD.Internal.Interop;
using System.Reflection;
using System.Windows;
using Autodesk.AutoCAD.Interop.Common;
using Autodesk.AutoCAD.EditorInput;
using SysDiagnostics = System.Diagnostics;
using AutocadUi = Autodesk.AutoCAD.Windows;
using Microsoft.Win32;

namespace Autodesk.AutoCAD.MacroRecorder
{
    /// <summary>
    /// Turns command start and end events on the command line into recorded command nodes.
    /// </summary>
    public class CommandLineEventSource : EventSource
    {
        #region low level event handling
        CommandLineMonitor m_monitor = null;

        public CommandLineEventSource()
        {
        }

        private static Dictionary<string, Type> m_commandHandlers;
        private static Type[] m_constructorTypes = new Type[]
        { typeof(string), typeof(int), typeof(CommandFlags) };

        private bool IsLisp(string name)
        {
            return !string.IsNullOrEmpty(name)
                   && (name.StartsWith("(", StringComparison.OrdinalIgnoreCase)
                    || name.StartsWith("!", StringComparison.OrdinalIgnoreCase));
        }

        private bool IsLispCommand(string name)
        {
            return !string.IsNullOrEmpty(name)
                   && name.StartsWith("(C:", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Every start that is skipped increments m_skipCount, and CommandEnded decrements it, so
        /// the commands nested inside a skipped one are skipped too. For example, a skipped LISP
        /// expression that runs two commands reaches 3 and then counts back to 0.
        /// </summary>
        private void m_monitor_CommandWillStart(object sender, InputStringEventArgs e)
        {
            RecordEventArgs ea = new RecordEventArgs();

            string name = e.Value;
            int ver = Util.curDoc().Editor.GetCommandVersion();
            CommandFlags flags = CommandLineMonitorServices.Instance().ActiveCommandFlags();
            // Once skipping, every nested start is counted and ignored.
            if(m_skipCount > 0)
            {
                ++m_skipCount;
                return;
            }
            if(Utils.IsOverrideActive())
            {
                ++m_skipCount;
                return;
            }
            if(name == "LAYOUT_CONTROL")
            {
            	++m_skipCount;
                return;
            }
            if (IsLispCommand(name))
            {
                // For example, "(C:FOO)" becomes "C:FOO" and then "FOO".
                name = name.Trim('(', ')', ' ');
                if (DebugUtil.Verify(name.StartsWith("C:", StringComparison.OrdinalIgnoreCase)))
                    name = name.Substring(2);
                ea.Node = new LispCommandNode(name, ver, flags);
            }
            else if (IsLisp(name))
            {
                ++m_skipCount;
                return;
            }
            else
            {
                Type type;
                if ((flags & CommandFlags.ActionMacro) == CommandFlags.ActionMacro)
                {
                    ea.Node = new MacroCommandNode(name);
                    // Remembered so CommandEnded can remove the extra event source when this macro
                    // command finishes.
                    m_nestedMacroName = name;
                    IRecorderServices rs = RecorderServices.Instance();
                    rs.EventSourceTypes.Add(typeof(MacroCommandInputEventSource));
                }
                else if (m_commandHandlers != null && m_commandHandlers.TryGetValue(name, out type))
                {
                    // Handlers must have a constructor taking (string, int, CommandFlags),
                    // matching the arguments passed in the Invoke call.
                    System.Reflection.ConstructorInfo ci = type.GetConstructor(m_constructorTypes);
                    if (ci == null)
                    {
                        throw new ArgumentNullException("ci", "Valid constructor not found");
                    }

                    ea.Node = (ICommandNode)ci.Invoke(new object[] { name, ver, flags });
                }
                else
                {
                    ea.Node = new CommandNode(name, ver, flags);
                }
            }
            FireRecordStart(ea);
        }

        private void m_monitor_CommandEnded(object sender, InputStringEventArgs e)
        {
            if (m_skipCount > 0)
            {
                --m_skipCount;
                return;
            }

            // The name comparison ignores case.
            if (!string.IsNullOrEmpty(m_nestedMacroName)
                 && !string.IsNullOrEmpty(e.Value)
                 && string.Compare(m_nestedMacroName, e.Value, true) == 0)
            {
                IRecorderServices rs = RecorderServices.Instance();
                // remove the extra EventSource which records by global name without
                // traversing groups (this was temporarily added to record macros in a pretty way)
                if (rs.EventSourceTypes.Contains(typeof (MacroCommandInputEventSource)))
                    rs.EventSourceTypes.Remove(typeof (MacroCommandInputEventSource));
            }
            
            // Bug 87917 ZOOM:  Zoom Previous will cause ZOOM, E to be recorded.
            INode activeNode = Util.GetActiveNode();
            if (activeNode != null)
            {
                // For ZOOM without playback input, a trailing Enter point input is dropped so that
                // replaying does not repeat the previous zoom.
                CommandNode cn = Util.FindLastRecordedNode<CommandNode>(activeNode);
                if (cn != null && cn.CommandNameGlobal == "ZOOM")
                {
                    cn.PlaybackInput = !Util.IsNoPlaybackCommand(cn);
                    if (!cn.PlaybackInput)
                    {
                        //We want to find the last GetPointNode and see if it is a "_" or if it is a "constants" or a coordinate
                        INode child = Util.FindChildNode<INode>(cn);
                        GetPointNode lastEnter = null;
                        while (child != null)
                        {
                            if (child is GetPointNode)
                                lastEnter = (GetPointNode)child;
                            child = Util.FindNextSibling(child);
                        }

                        //Now see if the child node was an "enter"
                        if (lastEnter != null && lastEnter.IsEnter)
                        {
                            //if it was, strip it off
                            cn.Children.Remove(lastEnter);
                        }
                    }

                }
            }
            RecordEventArgs ea = new RecordEventArgs();
            // Null tells FireRecordEnd to end the most recently started node.
            ea.Node = null; // get active node
            FireRecordEnd(ea);
        }

        /// <summary>
        /// Registering the same global name again replaces the earlier handler type. The handler
        /// type must implement ICommandNode.
        /// </summary>
        public static void AddCommandHandler(string globalCommand, Type handler)
        {
            if (handler.GetInterface("ICommandNode") == null)
            {
                throw new ArgumentException("Command handler does not implement ICommandNode interface", "handler");
            }

            if (m_commandHandlers == null)
            {
                m_commandHandlers = new Dictionary<string, Type>();
            }

            m_commandHandlers[globalCommand] = handler;
        }

        /// <summary>
        /// Throws when nothing is registered or the name is unknown. Otherwise it returns the
        /// removed type.
        /// </summary>
        public static Type  RemoveCommandHandler (string globalCommand)
        {
        	if(m_commandHandlers == null)
        	{
				throw new ArgumentNullException("m_commandHandlers", "No command handlers registered");
        	}
        	
        	Type t = null;
			if(!m_commandHandlers.TryGetValue(globalCommand, out t))
			{
				throw new ArgumentException("Command handler not registered", globalCommand);
			}
			
			m_commandHandlers.Remove(globalCommand);
			
			return t;
        }
        
        /***********  support for skipping commands - Override in Progress  ***************/
        
        //There is some additional logic that the macros use that we want to ignore.
        //This may occur at Macro/in-line override editing time or playback time.
        //The macro player sets the commands to run and ignores the inputted keystrokes.
        
        // flag to watch for input that does not want to be recorded
        // decremented at the time the method is seen, incremented when the
        // method is finished executing - also supports nesting
        // updated in both input and command events
        int m_skipCount = 0;            // non-static to coordinate with ToolPaletteEventSource, -1 -> -2

        private string m_nestedMacroName = null;
        
        public override void EnableLowLevelMonitor()
        {
            // Resets the counter so a cancel left in the middle of a skip does not block
            // recording.
            m_skipCount = 0; // may have been left wrong with "soft" Cancel  (e.g. Esc before IDofKwdInProgress)
            if (m_monitor == null)
                m_monitor = CommandLineMonitorServices.Instance().GetCommandLineMonitor(m_doc);
            { m_monitor.CommandWillStart += m_monitor_CommandWillStart; m_monitor.CommandEnded += m_monitor_CommandEnded; }
        }
        public override void DisableLowLevelMonitor()
        {
            m_skipCount = 0; // may have been left wrong with "soft" Cancel  (e.g. Esc before IDofKwdInProgress)
            if (m_monitor == null)
                return;
            { m_monitor.CommandWillStart -= m_monitor_CommandWillStart; m_monitor.CommandEnded -= m_monitor_CommandEnded; }
            m_monitor = null;
        }
        #endregion low level event handling

    }
}
