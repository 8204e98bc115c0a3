/*
 * Routes one ribbon callback for the Pyramid buttons shown in Outlook: once the user is logged in,
 * it finds a window handle and the current mail item from the ribbon context, then dispatches on
 * the control id. Most ids forward the window, and sometimes the item's email addresses, to the
 * matching pyramid method. The To/Cc/Bcc ids add addresses picked in Pyramid as recipients.
 * SendAndCopy tags the item with categories before sending and untags it if it was not sent. Every
 * failure is shown in a dialog, and a forced garbage collection always runs at the end to release
 * COM wrappers.
 */
using System;
using System.Runtime.InteropServices;
using System.Security;
using Extensibility;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Outlook;
using System.Collections.Generic;
using System.Runtime.ExceptionServices;

namespace PyramidCRMConnect2
{
    public partial class Connect : IDTExtensibility2, IRibbonExtensibility
    {
        /// <summary>
        /// HandleProcessCorruptedStateExceptions, together with SecurityCritical, lets the catch
        /// block below also catch corrupted-state exceptions such as access violations raised from
        /// COM calls, which the runtime would otherwise not deliver to managed catch blocks.
        /// </summary>
        [SecurityCritical, HandleProcessCorruptedStateExceptions]
        public void OutlookCallback(IRibbonControl control)
        {
            try
            {
                // When MakeSureIsLoggedIn returns false, the method does nothing beyond the
                // finally block.
                if (MakeSureIsLoggedIn())
                {
                    // The context's own window handle is preferred when it implements IOleWindow;
                    // otherwise GetActiveWindow supplies one, so window is always set before any
                    // pyramid call.
                    IOleWindow iOleWindow = control.Context as IOleWindow;
                    IntPtr window = iOleWindow != null ? iOleWindow.GetWindow() : GetActiveWindow();

                    // Declared dynamic so that SendAndCopy can use late-bound property syntax
                    // (Categories, DeleteAfterSubmit, Sent) on whatever COM item is found.
                    dynamic item = null;
                    // The context is reached only through reflection on its Class property, so no
                    // interop type is assumed; only Class values 34 and 35 are accepted.
                    switch ((int)control.Context.GetType().InvokeMember("Class", System.Reflection.BindingFlags.GetProperty, null, control.Context, null))
                    {
                        case 34:
                            object selection = null;
                            // A COMException while reading Selection is swallowed, leaving
                            // selection null so item stays null instead of aborting the callback.
                            try { selection = control.Context.GetType().InvokeMember("Selection", System.Reflection.BindingFlags.GetProperty, null, control.Context, null); }
                            catch (COMException) { }
                            // Only the first selected element is used: the COM collection is
                            // 1-based, so Item(1) with Count 3 returns the first of the three.
                            if ((selection != null) &&
                                ((int)selection.GetType().InvokeMember("Count", System.Reflection.BindingFlags.GetProperty, null, selection, null) > 0))
                            {
                                item = selection.GetType().InvokeMember("Item", System.Reflection.BindingFlags.GetProperty, null, selection, new object[] { 1 });
                            }
                            break;
                        case 35:
                            // For this Class the item comes from CurrentItem rather than from a
                            // selection.
                            item = control.Context.GetType().InvokeMember("CurrentItem", System.Reflection.BindingFlags.GetProperty, null, control.Context, null);
                            break;
                        default:
                            // Any other Class aborts the callback, and the outer catch shows the
                            // message with the Class number in it.
                            throw new System.Exception("Oväntat Context-objekt. Class: " + (int)control.Context.GetType().InvokeMember("Class", System.Reflection.BindingFlags.GetProperty, null, control.Context, null));
                    }

                    // Every handled case ends with return; any unknown id throws to the outer
                    // catch.
                    switch (control.Id)
                    {
                        case "CopyToPyramid":
                            // With no item, only a message is shown and nothing is copied.
                            if (item == null) TaskDialog.Show(Resources.GetString("NothingSelected"), "", "Pyramid CRM Connect 2", "");
                            else CopyOutlookItemToPyramid(window, item);
                            return;
                        case "Calendar":
                            pyramid.Calendar(window);
                            return;
                        case "NewActivity":
                            pyramid.NewActivity(window);
                            return;
                        case "SearchContact":
                            pyramid.SearchContact(window);
                            return;
                        case "ContactCentral":
                            // The four "Central" cases share one rule: no item passes an empty
                            // string, otherwise every address from GetEmailAddresses is passed as
                            // one string.
                            if (item == null) pyramid.ContactCentral(window, "");
                            else
                            {
                                string email = String.Join(";", GetEmailAddresses(item));
                                pyramid.ContactCentral(window, email);
                            }
                            return;
                        case "StaffCentral":
                            if (item == null) pyramid.StaffCentral(window, "");
                            else
                            {
                                string email = String.Join(";", GetEmailAddresses(item));
                                pyramid.StaffCentral(window, email);
                            }
                            return;
                        case "CustomerCentral":
                            if (item == null) pyramid.CustomerCentral(window, "");
                            else
                            {
                                string email = String.Join(";", GetEmailAddresses(item));
                                pyramid.CustomerCentral(window, email);
                            }
                            return;
                        case "SupplierCentral":
                            if (item == null) pyramid.SupplierCentral(window, "");
                            else
                            {
                                string email = String.Join(";", GetEmailAddresses(item));
                                pyramid.SupplierCentral(window, email);
                            }
                            return;
                        case "SendSMS":
                            if (item == null) pyramid.SMS(window, "");
                            else
                            {
                                List<string> emails = GetEmailAddresses(item);
                                // SMS, and NewContact below, take only the first address; an empty
                                // list falls back to "" so emails[0] is never read on an empty
                                // list.
                                if (emails.Count == 0) pyramid.SMS(window, "");
                                else pyramid.SMS(window, emails[0]);
                            }
                            return;
                        case "NewContact":
                            if (item == null) pyramid.NewContact(window, "");
                            else
                            {
                                List<string> emails = GetEmailAddresses(item);
                                if (emails.Count == 0) pyramid.NewContact(window, "");
                                else pyramid.NewContact(window, emails[0]);
                            }
                            return;
                        case "ActivityStudio":
                            pyramid.ActivityStudio(window);
                            return;
                        case "FolderStudio":
                            pyramid.FolderStudio(window);
                            return;
                        // The three ids share one block; the prefix of control.Id later decides
                        // the recipient type.
                        case "ToContact":
                        case "CcContact":
                        case "BccContact":
                            // For Class 34 the target becomes the ActiveInlineResponse, replacing
                            // the selected item chosen earlier.
                            if ((int)control.Context.GetType().InvokeMember("Class", System.Reflection.BindingFlags.GetProperty, null, control.Context, null) == 34)
                            {
                                item = control.Context.GetType().InvokeMember("ActiveInlineResponse", System.Reflection.BindingFlags.GetProperty, null, control.Context, null);
                            }
                            string emailAdress;
                            // Recipients are added only when the picker returns true.
                            if (pyramid.PickContactEmail(window, out emailAdress))
                            {
                                foreach (string address in emailAdress.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
                                {
                                    // Recipients is fetched again for each address and Add is
                                    // called once per address, so a picked address already on the
                                    // item is added again.
                                    object recipients = item.GetType().InvokeMember("Recipients", System.Reflection.BindingFlags.GetProperty, null, item, null);
                                    object recipient = recipients.GetType().InvokeMember("Add", System.Reflection.BindingFlags.InvokeMethod, null, recipients, new object[] { address });
                                    // Ids starting with "To" leave the Type Add gave the
                                    // recipient; only the "Cc" and "Bcc" prefixes change it.
                                    if (control.Id.StartsWith("Cc")) recipient.GetType().InvokeMember("Type", System.Reflection.BindingFlags.SetProperty, null, recipient, new object[] { OlMailRecipientType.olCC });
                                    else if (control.Id.StartsWith("Bcc")) recipient.GetType().InvokeMember("Type", System.Reflection.BindingFlags.SetProperty, null, recipient, new object[] { OlMailRecipientType.olBCC });
                                    // Resolve is called per recipient; its result is not checked,
                                    // so an address that does not resolve still stays on the item.
                                    recipient.GetType().InvokeMember("Resolve", System.Reflection.BindingFlags.InvokeMethod, null, recipient, null);
                                }
                            }
                            return;
                        case "ToCustomer":
                        case "CcCustomer":
                        case "BccCustomer":
                            // Same Class 34 substitution and recipient loop as the contact case,
                            // but the addresses come from PickCustomerEmail.
                            if ((int)control.Context.GetType().InvokeMember("Class", System.Reflection.BindingFlags.GetProperty, null, control.Context, null) == 34)
                            {
                                item = control.Context.GetType().InvokeMember("ActiveInlineResponse", System.Reflection.BindingFlags.GetProperty, null, control.Context, null);
                            }

                            string customerEmailAddress;
                            if (pyramid.PickCustomerEmail(window, out customerEmailAddress))
                            {
                                foreach (string address in customerEmailAddress.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
                                {
                                    object recipients = item.GetType().InvokeMember("Recipients", System.Reflection.BindingFlags.GetProperty, null, item, null);
                                    object recipient = recipients.GetType().InvokeMember("Add", System.Reflection.BindingFlags.InvokeMethod, null, recipients, new object[] { address });
                                    if (control.Id.StartsWith("Cc")) recipient.GetType().InvokeMember("Type", System.Reflection.BindingFlags.SetProperty, null, recipient, new object[] { OlMailRecipientType.olCC });
                                    else if (control.Id.StartsWith("Bcc")) recipient.GetType().InvokeMember("Type", System.Reflection.BindingFlags.SetProperty, null, recipient, new object[] { OlMailRecipientType.olBCC });
                                    recipient.GetType().InvokeMember("Resolve", System.Reflection.BindingFlags.InvokeMethod, null, recipient, null);
                                }
                            }
                            return;
                        case "ToStaff":
                        case "CcStaff":
                        case "BccStaff":
                            // Same Class 34 substitution and recipient loop again, with addresses
                            // from PickStaffEmail.
                            if ((int)control.Context.GetType().InvokeMember("Class", System.Reflection.BindingFlags.GetProperty, null, control.Context, null) == 34)
                            {
                                item = control.Context.GetType().InvokeMember("ActiveInlineResponse", System.Reflection.BindingFlags.GetProperty, null, control.Context, null);
                            }
                            string staffEmailAddress;
                            if (pyramid.PickStaffEmail(window, out staffEmailAddress))
                            {
                                foreach (string address in staffEmailAddress.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
                                {
                                    object recipients = item.GetType().InvokeMember("Recipients", System.Reflection.BindingFlags.GetProperty, null, item, null);
                                    object recipient = recipients.GetType().InvokeMember("Add", System.Reflection.BindingFlags.InvokeMethod, null, recipients, new object[] { address });
                                    if (control.Id.StartsWith("Cc")) recipient.GetType().InvokeMember("Type", System.Reflection.BindingFlags.SetProperty, null, recipient, new object[] { OlMailRecipientType.olCC });
                                    else if (control.Id.StartsWith("Bcc")) recipient.GetType().InvokeMember("Type", System.Reflection.BindingFlags.SetProperty, null, recipient, new object[] { OlMailRecipientType.olBCC });
                                    recipient.GetType().InvokeMember("Resolve", System.Reflection.BindingFlags.InvokeMethod, null, recipient, null);
                                }
                            }
                            return;
                        case "SendAndCopy":
                            // For Class 34 the item sent is the ActiveInlineResponse.
                            if ((int)control.Context.GetType().InvokeMember("Class", System.Reflection.BindingFlags.GetProperty, null, control.Context, null) == 34)
                            {
                                item = control.Context.GetType().InvokeMember("ActiveInlineResponse", System.Reflection.BindingFlags.GetProperty, null, control.Context, null);
                            }
                            // Appending leaves the existing categories intact, e.g. "Work" becomes
                            // "Work,PyramidCRMConnect:Kopiera".
                            item.Categories += ",PyramidCRMConnect:Kopiera";
                            // If Outlook would delete the item after sending, that flag is cleared
                            // and recorded as a second category, so the sent item is kept and the
                            // original setting can be restored.
                            if (item.DeleteAfterSubmit) 
                            {
                                item.Categories += ",PyramidCRMConnect:Radera";
                                item.DeleteAfterSubmit = false;
                            }

                            try
                            {
                                // The send command is run through the context's CommandBars; on
                                // any failure the catch sends Alt+S as a keystroke instead.
                                control.Context.CommandBars.ExecuteMso("SendDefault");
                            }
                            catch
                            {
                                // SendWait blocks until the keystroke has been processed, before
                                // Sent is read below.
                                System.Windows.Forms.SendKeys.SendWait("%s");
                            }

                            bool sent;
                            try
                            {
                                // Sent tells whether the send went through; a COMException here,
                                // for example because the item is no longer reachable, is taken as
                                // sent.
                                sent = item.Sent;
                            }
                            catch (COMException)
                            {
                                sent = true;
                            }
                            // On an unsent item the categories added above are undone so the item
                            // looks as it did before the button.
                            if (!sent)
                            {
                                // Replace removes only the tag text, so
                                // "Work,PyramidCRMConnect:Kopiera" becomes "Work,".
                                item.Categories = item.Categories.Replace("PyramidCRMConnect:Kopiera", "");
                                if (item.Categories.Contains("PyramidCRMConnect:Radera"))
                                {
                                    item.Categories = item.Categories.Replace("PyramidCRMConnect:Radera", "");
                                    // DeleteAfterSubmit is set back only when the Radera tag shows
                                    // it was cleared above.
                                    item.DeleteAfterSubmit = true;
                                }
                            }
                            // FinalReleaseComObject drops every reference this runtime holds on
                            // the context object, so control.Context must not be used after this
                            // line in this call.
                            if (Marshal.IsComObject(control.Context)) Marshal.FinalReleaseComObject(control.Context);
                            return;
                        default:
                            throw new System.Exception("Oväntat kontroll-id: " + control.Id);
                    }
                }
            }
            catch (System.Exception ex)
            {
                // Any exception from the dispatch, including the thrown unexpected-Class and
                // unexpected-id ones, is shown to the user instead of propagating to Outlook.
                TaskDialog.Show("Ett fel inträffade.", ex, pyramid);
            }
            finally
            {
                // Collect, WaitForPendingFinalizers, then Collect again: finalizers of unreachable
                // COM wrappers run in the middle step, and the second collection reclaims what
                // they freed; this happens on every call, success or failure.
                GC.Collect();
                GC.WaitForPendingFinalizers();
                GC.Collect();
            }
        }
    }
}
