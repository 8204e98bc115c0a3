/*
 * Opens Pyramid CRM windows as children of a given window handle. Each method sets that parent via
 * pbs.SetParent, runs a named event on crm114 with pbs.ExecuteEvent, and throws if the result is
 * not 1. SupplierCentral pushes its arguments before the event runs, while PickStaffEmail reads
 * the results back after it.
 */
using System;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Threading;
using Microsoft.Win32;

namespace PyramidCRMConnect2
{
    partial class Pyramid
    {
        /// <summary>
        /// Calls the Supplier Central window in Pyramid's CRM system.
        /// </summary>
        public void SupplierCentral(IntPtr parentWindow, string emailAdresses = "")
        {
            pbs.SetParent(crm114, parentWindow);
            pbs.PushInt(crm114, 8012);
            pbs.PushInt(crm114, 1);
            pbs.PushString(crm114, emailAdresses);
            pbs.PushString(crm114, "L");
            int result = pbs.ExecuteEvent(crm114, "StartProgramWithReference");
            if (result != 1)
                throw new Exception("Fel vid anrop av @StartProgramWithReference. ExecuteEvent returnerade " + result);
        }

        public bool PickStaffEmail(IntPtr parentWindow, out string email)
        {
            pbs.SetParent(crm114, parentWindow);
            int result = pbs.ExecuteEvent(crm114, "PickStaffEmail");
            if (result != 1)
                throw new Exception("Fel vid anrop av @PickStaffEmail. ExecuteEvent returnerade " + result);
            // Results are read only after the event reports success. When nothing was picked,
            // email is set to an empty string rather than null.
            bool selectionMade = pbs.ParamB[crm114, 0];
            email = selectionMade ? pbs.ParamW[crm114, 0] : "";
            return selectionMade;
        }
    }
}
