/*
 * Activate arms a one-shot catch; SentItemAdd then checks the next added item's subject, copies a
 * match to the add-in with the stored window handle, and may delete it.
 */
using System;
using Microsoft.Office.Interop.Outlook;

namespace PyramidCRMConnect2
{
    class SentItemCatcher
    {
        private Connect outlookAddin;

        private bool active;
        private string subject;
        private bool deleteAfterSubmit;

        private Items sentMailFolderItems;
        private IntPtr parentWindow;

        internal void Activate(IntPtr parentWindow, String subject, bool deleteAfterSubmit)
        {
            this.parentWindow = parentWindow;
            this.subject = subject;
            this.deleteAfterSubmit = deleteAfterSubmit;
            active = true;
        }

        internal void Cancel()
        {
            active = false;
            this.parentWindow = IntPtr.Zero;
        }

        internal void SentItemAdd(Object item)
        {
            try
            {
                if (!active) return;
                // Disarming before the subject check means only the first item after Activate is
                // examined, and a mismatch still disarms.
                active = false;
                MailItem mail = (MailItem)item;
                // Null and empty subjects count as equal, so arming with "" matches a mail whose
                // Subject is null.
                if (mail.Subject == subject || String.IsNullOrEmpty(mail.Subject) && String.IsNullOrEmpty(subject))
                {
                    outlookAddin.CopyOutlookItemToPyramid(parentWindow, mail);
                    if (deleteAfterSubmit)
                        mail.Delete();
                }
            }
            catch (System.Exception e)
            {
                // Any failure, including an item that is not a MailItem, is shown in a dialog
                // instead of propagating.
                TaskDialog.Show("Ett fel inträffade.", e);
            }
        }
    }
}
