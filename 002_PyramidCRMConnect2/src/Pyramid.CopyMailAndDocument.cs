/*
 * Wraps three host events called through pbs on crm114. Each method sets the parent window, pushes
 * any arguments, runs a named event and throws if the event does not return 1. The path lookup
 * also reads its results back from parameter slots after the event.
 */
using System;

namespace PyramidCRMConnect2
{
    partial class Pyramid
    {
        /// <summary>
        /// Returns false and an empty path when the event reports no saved path.
        /// </summary>
        public bool GetEmailDefaultPath(IntPtr parentWindow, out string emailDefaultPath)
        {
            pbs.SetParent(crm114, parentWindow);

            int executeResult = pbs.ExecuteEvent(crm114, "GetEmailSavePath");

            if (executeResult != 1)
            {
                throw new Exception("Fel vid anrop av @GetEmailSavePath. ExecuteEvent returnerade " + executeResult);
            }

            // Boolean slot 0 only means something after a successful event and decides whether
            // string slot 0 is read.
            bool result = pbs.ParamB[crm114, 0];

            if (result)
            {
                emailDefaultPath = pbs.ParamW[crm114, 0];

                // A relative path such as "Mail" is joined onto PyramidFolder, giving
                // PyramidFolder\Mail.
                if (!System.IO.Path.IsPathRooted(emailDefaultPath))
                    emailDefaultPath = System.IO.Path.Combine(PyramidFolder, emailDefaultPath);
            }
            else
            {
                emailDefaultPath = "";
            }

            return result;
        }

        public void CopyDocNoReference(IntPtr parentWindow, string fileName)
        {
            pbs.SetParent(crm114, parentWindow);
            pbs.PushString(crm114, fileName);

            int executeResult = pbs.ExecuteEvent(crm114, "ActivityFromWordOrExcel");

            if (executeResult != 1)
            {
                throw new Exception("Fel vid anrop av @ActivityFromWordOrExcel. ExecuteEvent returnerade " + executeResult);
            }
        }

        public void CopyMail(IntPtr parentWindow, string emailAddresses, string itemId, string subject, string body, string fileName, bool isSentMail)
        {
            pbs.SetParent(crm114, parentWindow);
            // Keep the push order itemId, addresses, subject, body, file name, then the flag, in
            // step with what ActivityFromMail reads.
            pbs.PushString(crm114, itemId);
            pbs.PushString(crm114, emailAddresses);
            pbs.PushString(crm114, subject);
            pbs.PushString(crm114, body);
            pbs.PushString(crm114, fileName);
            pbs.PushBool(crm114, isSentMail);

            int executeResult = pbs.ExecuteEvent(crm114, "ActivityFromMail");

            if (executeResult != 1)
            {
                throw new Exception("Fel vid anrop av @ActivityFromMail. ExecuteEvent returnerade " + executeResult);
            }
        }
    }
}
