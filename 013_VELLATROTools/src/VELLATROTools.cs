/*
 * Forwards a project's progress events to a handler whose body the runtime host supplies.
 */
using System;

namespace VELLATROTools
{
    public class VELLATROTools
    {
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        extern static internal void ProgressMessage(Int16 val);

        static private void RegisterEvents(object _project_object)
        {
            // Any other argument type yields null here, so registration is silently skipped.
            VELLATRO.VELLATRO_PROJET project_object = _project_object as VELLATRO.VELLATRO_PROJET;
            if (project_object != null)
            {
                project_object.Register_ProgressEventAction(ProgressMessage);
            }
        }
    }
}
