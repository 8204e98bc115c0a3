using System;
using System.Windows.Forms;

namespace PyramidCRMConnect2 {
    /// <summary>
    /// Implementerar Pyramid CRM
    /// </summary>
    partial class Pyramid {

        /// <summary>
        /// Öppnar dialog för val av kundens e-postadress
        /// </summary>
        /// <param name="parentWindow">Parent Window handler</param>
        /// <param name="email">Picked email address</param>
        /// <returns>true if an email address was picked, else false</returns>
        public bool PickCustomerEmail(IntPtr parentWindow, out string email) {
            // Re-parent before every event so the CRM dialog opens embedded in the caller's
            // window; each public method repeats this because any of them may be called first.
            pbs.SetParent(crm114, parentWindow); //Pyramid CRM calls Windows:SetParent to embed itself in the parent window

            int eventResult = pbs.ExecuteEvent(crm114, "PickCustomerEmail");
            if (eventResult != 1) {
                // ExecuteEvent reports success only as 1; any other value aborts here before
                // result parameters are read.
                throw new Exception("Fel vid anrop av @PickCustomerEmail. ExecuteEvent returnerade " + eventResult);
            }
            // Result slot 0 holds the picked flag; the address in ParamW slot 0 is read only when
            // it is true.
            bool bResult = pbs.ParamB[crm114, 0];
            // When nothing was picked, email is set to an empty string rather than left null,
            // satisfying the out parameter.
            email = bResult? pbs.ParamW[crm114, 0]: "";
            return bResult;
        }

        /// <summary>
        /// Starts new Activity in FollowUp module
        /// </summary>
        /// <param name="parentWindow">Parent Window handler</param>
        public void NewActivity(IntPtr parentWindow) {
            pbs.SetParent(crm114, parentWindow); //Pyramid CRM calls Windows:SetParent to embed itself in the parent window
            // Arguments are pushed before ExecuteEvent and in this order.
            pbs.PushInt(crm114, 612);
            pbs.PushInt(crm114, 1);
            pbs.PushString(crm114, "");
            int eventResult = pbs.ExecuteEvent(crm114, "StartProgram");
            if (eventResult != 1) {
                throw new Exception("Fel vid anrop av @StartProgram. ExecuteEvent returnerade " + eventResult);
            }
        }

        /// <summary>
        /// Opens the calendar
        /// </summary>
        /// <param name="parentWindow">Parent Window handler</param>
        public void Calendar(IntPtr parentWindow) {
            pbs.SetParent(crm114, parentWindow); //Pyramid CRM calls Windows:SetParent to embed itself in the parent window
            pbs.PushInt(crm114, 613);
            pbs.PushInt(crm114, 6);
            pbs.PushString(crm114, "");
            int eventResult = pbs.ExecuteEvent(crm114, "StartProgram");
            if (eventResult != 1) {
                throw new Exception("Fel vid anrop av @StartProgram. ExecuteEvent returnerade " + eventResult);
            }
        }
    }
}
