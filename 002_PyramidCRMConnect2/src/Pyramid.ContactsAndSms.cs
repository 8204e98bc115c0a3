/*
 * Each method drives the pbs object against the crm114 handle. It sets the parent window,
 * optionally pushes arguments, then runs a named event or dialog. Results come back through an
 * integer return code or through ParamB and ParamW read at index 0.
 */
namespace PyramidCRMConnect2
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Windows;
    using System.Windows.Interop;

    internal partial class Pyramid
    {
        public void SearchContact(IntPtr parentWindow)
        {
            this.pbs.SetParent(this.crm114, parentWindow);
            // Values pushed here become the arguments of the following ExecuteEvent call, in push
            // order.
            this.pbs.PushInt(this.crm114, 9515);
            this.pbs.PushInt(this.crm114, 1);
            this.pbs.PushString(this.crm114, "");
            int result = this.pbs.ExecuteEvent(this.crm114, "StartProgram");
            // Any code other than 1 throws, with the code appended to the message.
            if (result != 1)
            {
                throw new Exception("Fel vid anrop av @StartProgram. ExecuteEvent returnerade " + result);
            }
        }

        public bool PickContactEmail(IntPtr parentWindow, out string email)
        {
            this.pbs.SetParent(this.crm114, parentWindow);
            int result = this.pbs.ExecuteEvent(this.crm114, "PickContactEmail");
            if (result != 1)
            {
                throw new Exception("Fel vid anrop av @PickContactEmail. ExecuteEvent returnerade " + result);
            }
            // Index 0 is read as a flag. The string is read only when the flag is true; otherwise
            // email becomes empty.
            bool picked = this.pbs.ParamB[this.crm114, 0];
            email = picked ? this.pbs.ParamW[this.crm114, 0] : "";
            return picked;
        }

        public void SMS(IntPtr parentWindow, string email = "")
        {
            this.pbs.SetParent(this.crm114, parentWindow);
            // Fields are separated by '\x0001'. With the default empty email, two separators sit
            // side by side.
            this.pbs.ExecuteDlg(parentWindow, $"prog\\crmchoma.d {'\x0001'}{email}{'\x0001'}{'\x0001'}8030{'\x0001'}{'\x0001'}{'\x0001'}", 1, 0);
        }
    }
}
