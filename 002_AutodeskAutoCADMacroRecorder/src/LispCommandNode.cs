/*
 * Records and replays a LISP-defined command. During replay, the LISP function, prefixed with
 * "C:", is registered under a unique global command name only for the base replay and unregistered
 * afterwards. A failure in that step is reported as a skippable missing-LISP error. StartCommand
 * hides the command echo and prints the LISP name itself when no child is paused.
 */
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Internal.PreviousInput;
using Autodesk.AutoCAD.Runtime;
using System;

using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace Autodesk.AutoCAD.MacroRecorder
{
	[Serializable]
    class LispCommandNode : CommandNode, ISessionNode
	{
        #region Serializable implementation

        public LispCommandNode(string lispCmd, int version, CommandFlags flags) : base(lispCmd, version, flags)
		{
            // Marks the node transparent when another command was already active when it was
            // created.
            m_isTransparent = !String.IsNullOrEmpty(Util.CurrentCommand());
        }

		protected LispCommandNode(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context)
		{
		}
	
		protected override void BagExchangeData(bool bSave)
		{
			base.BagExchangeData(bSave);
        }

		#endregion
		protected override InvokeStatus InvokeImp()
		{
			InvokeStatus status = CheckCanInvoke();
			if (status != InvokeStatus.OK)
				return status;
				
			string lispName = CommandNameDisplay;
						
			// The display name comes from the node's data, so null data gives an empty name and
			// stops the replay here.
			if (String.IsNullOrEmpty(lispName))
				throw new ArgumentOutOfRangeException("lispName", "Empty lisp name");

            // Avoid recursion, which would happen if our command (e.g. -VBA) calls a lisp with our hash ($0$-$999$)
            bool registered = false;
            try
            {
                string err;
                try
                {
                    Utils.RegisterLispCommand(CommandNameGlobal, "C:" + lispName);
                    // Set only after registration succeeds, so the finally block unregisters only
                    // what was registered.
                    registered = true;

                    return base.InvokeImp();
                }
                catch
                {
                    err = LocalResources.MISSING_LISP + " " + lispName + "\n";
                    // Any exception from registering or from the base replay ends up here, and the
                    // error handler's status becomes the result.
                    return ErrorHandler(ErrorType.Skippable, err, false, false);
                }
            }
            finally
            {
                if (registered)
                {
                    Utils.RegisterLispCommand(CommandNameGlobal, null);
                }
            }
		}

        #region Command

        public override PromptStatus  StartCommand(string cmd)
        {
            int ce = Convert.ToInt32(Application.GetSystemVariable("CMDECHO"));

            // If this node is not currently playing, and there are no paused children, 
            // echo the name of the node since the command will execute.  The slight 
            // catch is that we can turn off the 
            // value of CMDECHO and it will get reset by PauseWhileCommandIsInProgress at 
            // which time playback will resume.

            bool setCmdEcho = false;
            // The echo is turned off only when it was on and no child is paused; otherwise the
            // setting is left as it is.
            if (ce == 1 && Util.FindPausedChild(this) == null)
            {
                Application.SetSystemVariable("CMDECHO", 0);
                setCmdEcho = true;
            }

            try
            {
                PromptStatus rvo = base.StartCommand(cmd);

                if (setCmdEcho)
                    Util.print("\n" +
                        CommandNameDisplay + "\n");
                
                return rvo;
            }
            finally
            {
                // CMDECHO gets back its earlier value even when StartCommand throws.
                if (setCmdEcho)
                    Application.SetSystemVariable("CMDECHO", ce);
            }

        }

		public override String CommandNameDisplay
		{
			get
			{
				if (m_data == null)
                    return "";
                else
                    return m_data as string;
			}
		}

		public override String CommandNameGlobal
		{
			get
			{
				// The name registered in InvokeImp and the name returned by CommandNameLocal both
				// come from this property.
				return Util.GetUniqueLispCommandName(base.CommandNameGlobal);
			}
		}
		
		public override String CommandNameLocal
		{
			get
			{
				return CommandNameGlobal;
			}
		}
	    #endregion
	}
}
