/*
 * Sends the selected Outlook item to the pyramid object, choosing what to pass by the item's
 * class. It first makes sure the session has the category named by the "CopiedToPyramid" resource,
 * without assigning it to the item here. Mail and post items are saved as a file in the path
 * pyramid supplies, then passed on with recipients and HTML. Tasks and appointments pass their
 * fields, with importance as a letter code.
 */
using System;
using System.Linq;
using System.Text;
using Extensibility;
using Outlook = Microsoft.Office.Interop.Outlook;
using Office = Microsoft.Office.Core;
using System.Windows.Forms;
using System.Windows.Interop;
using System.Runtime.CompilerServices;
using Microsoft.CSharp.RuntimeBinder;

namespace PyramidCRMConnect2
{
    /// <summary>
    /// The object for implementing an Add-in.
    /// </summary>
    public partial class Connect : Object, Extensibility.IDTExtensibility2, Office.IRibbonExtensibility
    {
        internal void CopyOutlookItemToPyramid(IntPtr window, dynamic item)
        {
            Outlook.Categories categories = item.Session.Categories;
            // The category is created only when looking it up by the resource name gives null.
            if (categories[Resources.GetString("CopiedToPyramid")] == null)
            {
                // catch exception on english versions or current non-english language versions
                try
                {
                    categories.Add(Resources.GetString("CopiedToPyramid"), Outlook.OlCategoryColor.olCategoryColorDarkBlue);
                }
                catch (System.ArgumentException)
                {
                }
            }

            // 43 olMail
            switch ((int)item.Class)
            {
                // Mail and post share one path: get a folder, save the item there, then hand over
                // its file.
                case 43 /*olMail*/:
                case 45 /*olPost*/:
                    string emailDefaultPath;
                    // If no default path is supplied, the method returns before any file is
                    // created or saved.
                    if (!pyramid.GetEmailDefaultPath(window, out emailDefaultPath)) return;
                    string msgFile = CreateUniqueEmptyMsgFile(emailDefaultPath);
                    item.SaveAs(msgFile);
                    // Recipient addresses are joined with semicolons, so two addresses give
                    // "a@x;b@y".
                    string sTo = string.Join(";", GetEmailAddresses(item));
                    pyramid.CopyMail(window, sTo, item.EntryId, item.Subject, ConstructHtml(item), msgFile, IsInSentMailFolder(item));
                    break;
                case 48 /*olTask*/:
                    string importance = "";
                    // Any importance value other than 0, 1 or 2 leaves the code as an empty
                    // string.
                    switch ((int)item.Importance)
                    {
                        case 2/*olImportanceHigh*/:
                            importance = "H"; break;
                        case 1/*olImportanceNormal*/:
                            importance = "N"; break;
                        case 0/*olImportanceLow*/:
                            importance = "L"; break;
                    }
                    string entryId = item.EntryId;
                    string subject = item.Subject;
                    string body = item.Body;
                    DateTime startDate = item.StartDate;
                    // A start date of exactly 4501-01-01 is replaced by a default DateTime before
                    // the task is copied.
                    if (startDate == new DateTime(4501, 1, 1))
                        pyramid.CopyTask(window, entryId, subject, body, importance, new DateTime());
                    else
                        pyramid.CopyTask(window, entryId, subject, body, importance, startDate);
                    break;
                case 26 /*olAppoinment*/:
                    string appImportance = "";
                    switch ((int)item.Importance)
                    {
                        case 2/*olImportanceHigh*/:
                            appImportance = "H"; break;
                        case 1/*olImportanceNormal*/:
                            appImportance = "N"; break;
                        case 0/*olImportanceLow*/:
                            appImportance = "L"; break;
                    }
                    pyramid.CopyAppointment(window, item.EntryId, item.Subject, item.Body, appImportance, item.Location, item.AllDayEvent, item.Start, item.End);
                    break;
                // Notes, and any class not listed, are left without any further action.
                case 44 /*olNote*/:
                    break;
            }
        }
    }
}
