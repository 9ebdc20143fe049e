/*
 * Manages snapshots of state items that can be captured and reapplied, with a stack that can
 * suspend reapplication of chosen items. A State is a list of IStateItem: GetAt captures every
 * item, and SetAs reapplies those not suspended by the stack holding the State. StatesStack.Push
 * links a State to the stack and Pop unlinks it. Disablers added by SuspendState name either a
 * state type or, for SysvarState, one system variable, and they are cleared when the stack
 * empties. RestoreItem reapplies one item directly.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using Autodesk.AutoCAD.Runtime;
using System.Runtime.Serialization;
using Autodesk.AutoCAD.Internal;

namespace Autodesk.AutoCAD.MacroRecorder
{
    public class ExplicitStateDisabler
    {
        System.Type m_stateType;
        protected string m_identifier;
        public ExplicitStateDisabler(System.Type stateType)
        {
            DebugUtil.Assert(stateType != null);
            // GetInterface looks the interface up by name, so any type implementing IStateItem
            // passes.
            DebugUtil.Assert(stateType.GetInterface("IStateItem") != null);

            m_stateType = stateType;
            // By default the identifier is the type name; disablers with equal identifiers count
            // as the same entry.
            m_identifier = m_stateType.ToString();
        }

        public System.Type Type
        {
            get { return m_stateType; }
        }
        public string Identifier
        {
            get { return m_identifier; }
        }
    }

    public class SysvarStateDisabler: ExplicitStateDisabler
    {
        string m_sysvar;
        public SysvarStateDisabler(string sysvar)
            : base(typeof(SysvarState))
        {
            m_sysvar = sysvar;
            // The variable name replaces the type name as the identifier, so each sysvar gets its
            // own disabler.
            m_identifier = sysvar;
        }

        public string Sysvar
        {
            get { return m_sysvar; }
        }
    }

    public class StatesStack : Stack<IState>
    {
        // Methods to disable certain state stack items under certain conditions
        //  This is not to be used by 3rd parties!
        //
        // For example: we're changing commands or an exception happens, we do not
        //  want to restore all/previous values e.g. ExceptionState will suspend and resume
        //  eventually.
        //
        private List<ExplicitStateDisabler> m_disablers = new List<ExplicitStateDisabler>();
        /// <summary>
        /// Suspending adds d only when no disabler with the same identifier exists, so duplicates
        /// collapse. Resuming removes the matched disabler and does nothing if none matched.
        /// Matching here is case-sensitive. Example: suspending one sysvar twice and resuming it
        /// once leaves it unsuspended.
        /// </summary>
        public void SuspendState(ExplicitStateDisabler d, bool suspend)
        {
            ExplicitStateDisabler f = null;
            foreach(ExplicitStateDisabler i in m_disablers)
            {
                if(string.Compare(i.Identifier, d.Identifier) == 0)
                {
                    f = i;
                    break;
                }
            }

            if(!suspend)
            {
                m_disablers.Remove(f);
                return;
            }

            if(f == null)
                m_disablers.Add(d);
        }

        /// <summary>
        /// A SysvarState (exact type, not a subclass) yields a per-variable disabler; any other
        /// item yields a per-type one.
        /// </summary>
        public void SuspendState(IStateItem i, bool suspend)
        {
            ExplicitStateDisabler d = null;
            if(i.GetType() == typeof(Autodesk.AutoCAD.MacroRecorder.SysvarState))
                d = new SysvarStateDisabler((i as SysvarState).Sysvar);
            else
                d = new ExplicitStateDisabler(i.GetType());

            SuspendState(d, suspend);
        }

        /// <summary>
        /// Links the State to this stack so its SetAs can consult the disablers; the item must be a
        /// State.
        /// </summary>
        public void Push(IState item)
        {
            (item as State).Stack = this;
            base.Push(item);
        }

        /// <summary>
        /// The top State is unlinked before it is popped. An empty stack is ignored, and popping
        /// the last State clears all suspensions.
        /// </summary>
        public void Pop()
        {
            if (Count == 0)
                return;

            (Peek() as State).Stack = null;

            base.Pop();

            if (Count == 0)
                m_disablers.Clear();
        }

        //-----------------------
        internal bool IsSuspended( IStateItem si )
        {
            // Types must match exactly. For SysvarState the variable name must also match,
            // case-insensitively, so disablers for other variables are skipped.
            if(m_disablers.Count == 0)
                return false;

            System.Type t = si.GetType();
            foreach (ExplicitStateDisabler d in m_disablers)
            {
                if(t == d.Type)
                {
                    if(t == typeof(Autodesk.AutoCAD.MacroRecorder.SysvarState))
                    {
                        DebugUtil.Assert(d is SysvarStateDisabler);
                        if(string.Compare((si as SysvarState).Sysvar, (d as SysvarStateDisabler).Sysvar, true) != 0)
                            continue;

                        return true;
                    }
                    return true;
                }
            }

            return false;
        }
    }

    [Serializable]
    public class State : ListImp<IStateItem>, IState
    {
        public State() { }
        protected State(SerializationInfo info, StreamingContext context)
          : base(info, context) {}

        private StatesStack m_stack;
        internal StatesStack Stack
        {
            set {m_stack = value; }
        }

        public virtual void GetAt(StateFlag flag)
        {
            foreach (IStateItem si in this)
                si.GetAt(flag);
        }

        /// <summary>
        /// Items are reapplied only while this State sits on a stack; a State that is on no stack
        /// reapplies nothing.
        /// </summary>
        public virtual void SetAs(StateFlag flag)
        {
            foreach (IStateItem si in this)
                if((m_stack != null) && (!m_stack.IsSuspended(si)))
                si.SetAs(flag);
        }

        /// <summary>
        /// Reapplies the first item whose type is exactly T, without checking suspension.
        /// </summary>
        internal void RestoreItem<T>( StateFlag flag )
        {
            foreach (IStateItem si in this)
                if(si.GetType() == typeof(T))
                {
                    si.SetAs(flag);
                    break;
                }
        }

        /// <summary>
        /// Reapplies the first SysvarState whose name matches var, compared case-insensitively,
        /// also without checking suspension.
        /// </summary>
        internal void RestoreItem(string var, StateFlag flag)
        {
            foreach (IStateItem si in this)
                if ((si.GetType() == typeof(Autodesk.AutoCAD.MacroRecorder.SysvarState)) &&
                    (string.Compare(var, (si as SysvarState).Sysvar, true) == 0) )
                {
                    si.SetAs(flag);
                    break;
                }
        }
    }
}
