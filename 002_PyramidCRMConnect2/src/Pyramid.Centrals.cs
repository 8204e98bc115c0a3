/*
 * Opens a program inside a given parent window by setting the parent on crm114, pushing two
 * integers, the email addresses and a one-letter code through pbs, then firing
 * StartProgramWithReference. Both methods differ only in the integer and letter they push.
 */
using System;
using System.Security;
using System.Windows;

namespace PyramidCRMConnect2
{
    internal partial class Pyramid
    {
        public void StaffCentral(IntPtr parentWindow, string emailAdresses = "")
        {
            pbs.SetParent(crm114, parentWindow);
            pbs.PushInt(crm114, 8014);
            pbs.PushInt(crm114, 1);
            // The empty default is still pushed, so the call always carries four values.
            pbs.PushString(crm114, emailAdresses);
            pbs.PushString(crm114, "P");

            int result = pbs.ExecuteEvent(crm114, "StartProgramWithReference");
            // Any result other than 1 throws, with the returned code in the message.
            if (result != 1)
            {
                throw new Exception($"Fel vid anrop av @StartProgramWithReference. ExecuteEvent returnerade {result}");
            }
        }

        public void CustomerCentral(IntPtr parentWindow, string emailAdresses = "")
        {
            pbs.SetParent(crm114, parentWindow);
            pbs.PushInt(crm114, 8010);
            pbs.PushInt(crm114, 1);
            pbs.PushString(crm114, emailAdresses);
            pbs.PushString(crm114, "C");

            int result = pbs.ExecuteEvent(crm114, "StartProgramWithReference");
            if (result != 1)
            {
                throw new Exception($"Fel vid anrop av @StartProgramWithReference. ExecuteEvent returnerade {result}");
            }
        }
    }
}
