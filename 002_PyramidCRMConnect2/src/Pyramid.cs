using System;
using System.Windows;
using System.Runtime.InteropServices;

namespace PyramidCRMConnect2
{
    partial class Pyramid
    {
        public void Logout()
        {
            int result;
            try
            {
                // Parameter slot 5 of crm114 is set before the Logout event runs.
                pbs.ParamI[crm114, 5] = 999;
                pbs.SetParent(crm114, GetActiveWindow());
                result = pbs.ExecuteEvent(crm114, "Logout");
                if (result != 1) throw new Exception("Fel vid anrop av @Logout. ExecuteEvent returnerade " + result);
                pbs.UnloadServer();
            }
            catch (FormatException)
            {
            }
            catch (System.MissingMemberException)
            {
            }
            // Runs even when the try block throws an exception it does not catch only if that
            // exception is one of the two swallowed types; any other exception, including the one
            // for a result other than 1, skips the release. Only a COM object is released.
            if (System.Runtime.InteropServices.Marshal.IsComObject(pbs)) System.Runtime.InteropServices.Marshal.FinalReleaseComObject(pbs);
            pbs = null;
            IsLoggedIn = false;
        }

        public void ReleaseObject()
        {
            if (System.Runtime.InteropServices.Marshal.IsComObject(pbs)) System.Runtime.InteropServices.Marshal.FinalReleaseComObject(pbs);
            pbs = null;
            IsLoggedIn = false;
        }

        public void ContactCentral(IntPtr parentWindow, string emailAdresses = "")
        {
            int result;

            pbs.SetParent(crm114, parentWindow);

            // Arguments are pushed in this order before StartProgramWithReference runs; reordering
            // changes what the event receives.
            pbs.PushInt(crm114, 8015);
            pbs.PushInt(crm114, 1);
            pbs.PushString(crm114, emailAdresses);

            pbs.PushString(crm114, "K");

            // Only a result of 1 counts as success.
            result = pbs.ExecuteEvent(crm114, "StartProgramWithReference");
            if (result != 1) throw new Exception("Fel vid anrop av @StartProgramWithReference. ExecuteEvent returnerade " + result);
        }
    }
}
