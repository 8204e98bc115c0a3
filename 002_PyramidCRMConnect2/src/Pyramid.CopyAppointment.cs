/*
 * Passes an appointment's fields to an external event by pushing them as positional arguments,
 * then runs the event and throws unless it returns 1.
 */
using System;
using System.Windows.Forms; 


namespace PyramidCRMConnect2
    {
    internal partial class Pyramid
        {

        public void CopyAppointment(IntPtr parentWindow, string itemId, string subject, string body, string priority, string location, bool isAllDay, DateTime start, DateTime end)
            {
            this.pbs.SetParent(this.crm114, parentWindow);

            // The push order sets the argument positions the event reads, so reordering or
            // inserting a push shifts every later argument.
            this.pbs.PushString(this.crm114, itemId);
            this.pbs.PushString(this.crm114, subject);
            this.pbs.PushString(this.crm114, body);
            this.pbs.PushString(this.crm114, priority);
            this.pbs.PushString(this.crm114, location);
            this.pbs.PushBool(this.crm114, isAllDay);
            // Dates become two-digit year, month and day, and times become 24-hour hours and
            // minutes joined by a dot: 14:30:45 becomes "14.30", with seconds dropped.
            this.pbs.PushString(this.crm114, start.ToString("yyMMdd"));
            this.pbs.PushString(this.crm114, start.ToString("HH.mm"));
            this.pbs.PushString(this.crm114, end.ToString("yyMMdd"));
            this.pbs.PushString(this.crm114, end.ToString("HH.mm"));

            int result = this.pbs.ExecuteEvent(this.crm114, "ActivityFromAppointment");
            // Any result other than 1 counts as failure, and the returned code appears in the
            // exception message.
            if (result != 1)
                throw new Exception("Fel vid anrop av @ActivityFromAppointment. ExecuteEvent returnerade " + result);
            }
        }
    }
