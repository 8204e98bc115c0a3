/*
 * Sets crm114's parent window and pushes five strings to it through pbs, in a fixed order that
 * ActivityFromTask reads. It then runs that event and throws unless the event returns 1.
 */
using System;
using Microsoft.Win32.SafeHandles;
using System.Windows.Forms;
using Microsoft.CSharp.RuntimeBinder;
using System.Security.Cryptography;

namespace PyramidCRMConnect2
{
    internal partial class Pyramid
    {
        public void CopyTask(IntPtr parentWindow, string itemId, string subject, string body, string priority
            , DateTime start = new DateTime())
        {
            pbs.SetParent(crm114, parentWindow);
            pbs.PushString(crm114, itemId);
            pbs.PushString(crm114, subject);
            pbs.PushString(crm114, body);
            pbs.PushString(crm114, priority);
            // An omitted start equals default(DateTime), and is sent as an empty string, so an
            // explicit DateTime.MinValue is sent as empty too.
            if (start == new DateTime())
            {
                pbs.PushString(crm114, "");
            }
            else
            {
                // yyMMdd keeps only two year digits, so the century is dropped.
                pbs.PushString(crm114, start.ToString("yyMMdd"));
            }
            int returnValue = pbs.ExecuteEvent(crm114, "ActivityFromTask");
            if (returnValue != 1)
                throw new Exception("Fel vid anrop av @ActivityFromTask. ExecuteEvent returnerade " + returnValue);
        }
    }
}
