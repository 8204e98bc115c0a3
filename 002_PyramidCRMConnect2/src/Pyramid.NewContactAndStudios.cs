/*
 * Opens three Pyramid screens inside a caller-supplied parent window by pushing arguments onto
 * crm114 through pbs and firing its StartProgram event. Each method keeps the same order:
 * SetParent, two integer pushes, one string push, then ExecuteEvent. Any result other than 1
 * raises an exception.
 */
using System;
using PyramidCRMConnect2;
using System.Windows.Forms;
using System.Windows;

namespace PyramidCRMConnect2
{
    partial class Pyramid
    {
        //  @NewContact...
        public void NewContact(IntPtr parentWindow, string email = "")
        {
            // The parent is set before any argument is pushed, the same order the other two
            // methods follow.
            pbs.SetParent(crm114, parentWindow);
            pbs.PushInt(crm114, 726);
            // With an email given, the string pushed next wraps the 1 flag and the address in
            // \x0001-delimited fields instead of sending the bare "1".
            pbs.PushInt(crm114, 1);

            //  Pass 1 in Text parameter if user will be greeted with a new email popup after the contact has been saved. No email is sent.
            if (email == "")
                pbs.PushString(crm114, "1");
            else
                pbs.PushString(crm114, "\x0001" + "1" + "\x0001\x0001\x0001\x0001\x0001\x0001\x0001\x0001" + email + "\x0001");

            int result = pbs.ExecuteEvent(crm114, "StartProgram");
            if (result != 1)
                throw new Exception("Fel vid anrop av @StartProgram. ExecuteEvent returnerade " + result);
        }

        //  @ActivityStudio...
        public void ActivityStudio(IntPtr parentWindow)
        {
            pbs.SetParent(crm114, parentWindow);
            pbs.PushInt(crm114, 8162);
            pbs.PushInt(crm114, 1);
            // The empty text and the 8162 code are all that set this call apart from FolderStudio,
            // which pushes 8166.
            pbs.PushString(crm114, "");

            int result = pbs.ExecuteEvent(crm114, "StartProgram");
            if (result != 1)
                throw new Exception("Fel vid anrop av @StartProgram. ExecuteEvent returnerade " + result);
        }

        //	@FolderStudio...
        public void FolderStudio(IntPtr parentWindow)
        {
            pbs.SetParent(crm114, parentWindow);
            pbs.PushInt(crm114, 8166);
            pbs.PushInt(crm114, 1);
            pbs.PushString(crm114, "");

            int result = pbs.ExecuteEvent(crm114, "StartProgram");
            if (result != 1)
                throw new Exception("Fel vid anrop av @StartProgram. ExecuteEvent returnerade " + result);
        }
    }
}
