/*
 * Supplies the Office ribbon callbacks for the add-in. It picks the ribbon XML for each Outlook
 * window type or Word/Excel host, and resolves labels, screen tips and images from Resources,
 * partly by the login state of the shared pyramid field. The checkbox and language dropdown
 * callbacks read and write UserSettings. The ribbon saved in OnLoad is invalidated after a
 * language change so Office asks for every label again. A handler for added items copies mails
 * marked by category to Pyramid, and ConstructHtml turns cid image references into inline base64
 * data.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using Extensibility;
using Microsoft.Office.Core;
using Microsoft.Win32;
using Outlook = Microsoft.Office.Interop.Outlook;

namespace PyramidCRMConnect2
{
    /// <summary>
    /// The object for implementing an Add-in.
    /// The object is referenced by the Add-in registration in the registry.
    /// </summary>
    public partial class Connect : IDTExtensibility2, IRibbonExtensibility
    {
        /// <summary>
        /// Office calls this once per ribbon id it needs; returning an empty string for any other
        /// id means that window gets no custom UI. For the explorer, an auto-login is tried first,
        /// and a failure only shows a dialog, so the ribbon XML is still returned.
        /// </summary>
        public string GetCustomUI(string ribbonID)
        {
            switch (ribbonID)
            {
                case "Microsoft.Outlook.Explorer":
                    try { if (UserSettings.AutoLogin) MakeSureIsLoggedIn(); }
                        catch (Exception e) { TaskDialog.Show("Ett fel inträffade.", e, pyramid); }
                    var result = Resources.GetXml("OutlookExplorer");
                    // The explorer XML must contain <contextualTabs> after everything to keep,
                    // because everything from that tag on is cut and the ribbon and customUI
                    // elements are closed again by hand.
                    if (OutlookVersion == 14) // Remove contextual tabs in Office 2010
                        result = result.Remove(result.IndexOf("<contextualTabs>"))
                        + "</ribbon></customUI>";
                    return result;
                case "Microsoft.Outlook.Mail.Compose":
                    return Resources.GetXml("MailComposeRibbon");
                case "Microsoft.Outlook.Mail.Read":
                    return Resources.GetXml("MailReadRibbon");
                case "Microsoft.Outlook.Appointment":
                    return Resources.GetXml("AppointmentRibbon");
                case "Microsoft.Outlook.Task":
                    return Resources.GetXml("TaskRibbon");
                case "Microsoft.Word.Document":
                case "Microsoft.Excel.Workbook":
                    return Resources.GetXml("WordOrExcel");
                    default:
                        return "";
            }
        }

        /// <summary>
        /// The stored ribbon is what LanguageDropDownCallback invalidates; it stays null until
        /// Office has loaded the ribbon.
        /// </summary>
        public void OnLoad(IRibbonUI ribbon)
        {
            this.ribbon = ribbon;
        }

        public object LoadImage(string imageName)
        {
            try { return Resources.GetObject(imageName); }
            catch (Exception e) { TaskDialog.Show("Ett fel inträffade.", e, null); return null; }
        }

        /// <summary>
        /// Chooses between two image resources by login state; no pyramid object yet counts as not
        /// logged in.
        /// </summary>
        public object GetLoginImage(IRibbonControl control)
        {
            try
            {
                if (pyramid != null && pyramid.IsLoggedIn)
                    return Resources.GetObject("about1"); // Logged in
                else
                    return Resources.GetObject("about0"); // Not logged in
            }
            catch (Exception e) { TaskDialog.Show("Ett fel inträffade.", e, null); return null; }
        }

        /// <summary>
        /// Resource keys equal control ids, except Login, whose text flips between log in and log
        /// out with the login state.
        /// </summary>
        public string GetLabel(IRibbonControl control)
        {
            try
            {
                switch (control.Id)
                {
                    case "Login":
                        if (pyramid != null && pyramid.IsLoggedIn)
                            return Resources.GetString("LogOut");
                        else
                            return Resources.GetString("LogIn");
                    default:
                        return Resources.GetString(control.Id);
                }
            }
            catch (Exception e) { TaskDialog.Show("Ett fel inträffade.", e, null); return ""; }
        }

        /// <summary>
        /// Tip keys are the control id with a Tip prefix, so a control named X needs a TipX
        /// resource.
        /// </summary>
        public string GetScreenTip(IRibbonControl control)
        {
            try
            {
                switch (control.Id)
                {
                    case "Login":
                        if (pyramid != null && pyramid.IsLoggedIn)
                            return Resources.GetString("TipLogOut");
                        else
                            return Resources.GetString("TipLogIn");
                    default:
                        return Resources.GetString("Tip" + control.Id);
                }
            }
            catch (Exception e) { TaskDialog.Show("Ett fel inträffade.", e, null); return ""; }
        }

        /// <summary>
        /// ShowLoginCheckBox is stored inverted as HideLogin, so a checked box means HideLogin is
        /// false. An unknown id throws, is shown in a dialog and yields false.
        /// </summary>
        public bool GetCheckedCallback(IRibbonControl control)
        {
            try
            {
                switch (control.Id)
                {
                    case "AutoLoginCheckBox": return UserSettings.AutoLogin;
                    case "RememberPasswordCheckBox": return UserSettings.RememberPassword;
                    case "ShowLoginCheckBox": return !UserSettings.HideLogin;
                    default: throw new Exception("Oväntat kontroll-id: " + control.Id);
                }
            }
            catch (Exception e) { TaskDialog.Show("Ett fel inträffade.", e, null); return false; }
        }

        /// <summary>
        /// Writes back the same three settings, keeping the inversion for ShowLoginCheckBox so that
        /// this stays consistent with GetCheckedCallback.
        /// </summary>
        public void CheckboxCallback(IRibbonControl control, bool isChecked)
        {
            try
            {
                switch (control.Id)
                {
                    case "AutoLoginCheckBox": UserSettings.AutoLogin = isChecked; break;
                    case "RememberPasswordCheckBox": UserSettings.RememberPassword = isChecked; break;
                    case "ShowLoginCheckBox": UserSettings.HideLogin = !isChecked; break;
                    default: throw new Exception("Oväntat kontroll-id: " + control.Id);
                }
            }
            catch (Exception e) { TaskDialog.Show("Ett fel inträffade.", e, null); }
        }

        /// <summary>
        /// This count must match the indexes handled in GetLanguageLabel, GetLanguageIndex and
        /// LanguageDropDownCallback: 0 is Swedish and 1 is English.
        /// </summary>
        public int GetLanguageCount(IRibbonControl control)
        {
            return 2;
        }

        public string GetLanguageLabel(IRibbonControl control, int index)
        {
            try
            {
                switch (index)
                {
                    case 0: return Resources.GetString("sv");
                    case 1: return Resources.GetString("en");
                    default: throw new Exception("Oväntat dropdownindex: " + index);
                }
            }
            catch (Exception e) { TaskDialog.Show("Ett fel inträffade.", e, null); return ""; }
        }

        /// <summary>
        /// Any stored language other than sv or en, including none, selects index 0, Swedish.
        /// </summary>
        public int GetLanguageIndex(IRibbonControl control)
        {
            try
            {
                switch (UserSettings.Language)
                {
                    case "sv": return 0;
                    case "en": return 1;
                    default: return 0;
                }
            }
            catch (Exception e) { TaskDialog.Show("Ett fel inträffade.", e, null); return 0; }
        }

        /// <summary>
        /// Maps the dropdown index back to a culture code. The Resources culture is switched before
        /// Invalidate, so the label and tip callbacks that Office then reruns return strings in the
        /// new language.
        /// </summary>
        public void LanguageDropDownCallback(IRibbonControl control, String selectedId, int selectedIndex)
        {
            try
            {
                string language;
                switch (selectedIndex)
                {
                    case 0: language = "sv"; break;
                    case 1: language = "en"; break;
                    default: throw new Exception("Oväntat dropdownindex: " + selectedIndex);
                }
                Resources.Culture = new System.Globalization.CultureInfo(language);
                UserSettings.Language = language;
                ribbon.Invalidate();
            }
            catch (Exception e) { TaskDialog.Show("Ett fel inträffade.", e, null); }
        }
        
        /// <summary>
        /// These attributes let the catch below handle corrupted-state exceptions, such as access
        /// violations from COM calls, instead of letting them end the process.
        /// </summary>
        [System.Security.SecurityCritical]
        [System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
        public void LoginCallback(IRibbonControl control)
        {
            try
            {
                if (pyramid == null || !pyramid.IsLoggedIn)
                    MakeSureIsLoggedIn();
                else pyramid.Logout();
            }
            catch (Exception e) { TaskDialog.Show("Ett fel inträffade.", e, pyramid); }
            finally
            {
                // Forces a collection so unreferenced COM wrappers are finalized and their Outlook
                // objects released. The second Collect reclaims what those finalizers freed.
                GC.Collect();
                GC.WaitForPendingFinalizers();
                GC.Collect();
            }
            
        }

        [System.Security.SecurityCritical]
        [System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
        private void SentMailFolderItemAdd(object item)
        {
            try
            {
                // Items that are not mails, or mails without the copy category, are ignored.
                Outlook.MailItem emailItem = item as Outlook.MailItem;

                if (emailItem == null || emailItem.Categories == null || !emailItem.Categories.Contains("PyramidCRMConnect:Kopiera"))
                    return;
                // The delete flag must be read before the markers are stripped below.
                bool deleteItemAferCopy = emailItem.Categories.Contains("PyramidCRMConnect:Radera");


                // Clean up markers
                emailItem.Categories = emailItem.Categories.Replace("PyramidCRMConnect:Radera", "");
                // Replace leaves other categories and separators in place, for example "A,
                // PyramidCRMConnect:Kopiera" becomes "A, ". The item is saved without markers
                // before login, so a failed login or copy does not leave it marked.
                emailItem.Categories = emailItem.Categories.Replace("PyramidCRMConnect:Kopiera", "");
                emailItem.Save();

                // Copying happens only when a login succeeds. The mail is deleted only if it was
                // marked for deletion and the copy returned without throwing.
                if (MakeSureIsLoggedIn())
                {
                    IOleWindow explorerWindow = Application.ActiveExplorer();
                    // The explorer window handle is passed on to the copy; it is IntPtr.Zero when
                    // no explorer is open.
                    IntPtr windowHandle = explorerWindow != null ? explorerWindow.GetWindow() : IntPtr.Zero;

                    CopyOutlookItemToPyramid(windowHandle, emailItem);

                    if (deleteItemAferCopy) emailItem.Delete();
                }
            }
            catch (Exception e) { TaskDialog.Show("Ett fel inträffade.", e, null); }
            finally
            {
                GC.Collect();
                GC.WaitForPendingFinalizers();
                GC.Collect();
            }

        }

        public void InfoCallback(IRibbonControl control)
        {
            try
            {
                // CodeBase is a URI, so it is converted to a local path before the folder is taken
                // from it.
                var pyramidConnectFolder = System.IO.Path.GetDirectoryName(new Uri(this.GetType().Assembly.CodeBase).LocalPath);
                // The trust line is only added when the host is Outlook.
                string trust = (Application is Outlook.Application)
                    ? Resources.GetString(Application.IsTrusted ? "Trusted" : "NotTrusted") + "\n"
                    : "";
                var message = "FENBEZO datasystem ab\n\n" + Resources.GetString("PyramidFolder") + ": " + PyramidFolder + "\n" +
                              Resources.GetString("InstallationFolder") + ": " + pyramidConnectFolder + "\n"+trust+
                              Resources.GetString((System.Environment.Is64BitProcess ? "ProcessIs64" : "ProcessIs32"));
                TaskDialog.Show("", message, Resources.GetString("InfoTitle"), "");
            }
            catch (Exception e) { TaskDialog.Show("Ett fel inträffade.", e, null); }
        }


        /// <summary>
        /// Replaces each &lt;img src="cid:..."&gt; whose content id matches an attachment with a
        /// base64 data URI built from that attachment's bytes. Images with no matching attachment
        /// keep their cid reference.
        /// </summary>
        private string ConstructHtml(dynamic item)
        {
            string originalResult = item.HTMLBody;
            MatchCollection matches = Regex.Matches(originalResult, @"\<img (?:.*? )?src=(\""|')cid\:(.*?)(\""|').*?>", RegexOptions.IgnoreCase);
            // With no cid images the body is returned unchanged, and the attachments are never
            // read.
            if (matches.Count==0) return originalResult;
            Dictionary<string, int> cids = new Dictionary<string, int>();
            int attachmentCount = item.Attachments.Count;
            // Outlook attachment indexes start at 1. When two attachments share a content id, the
            // first one wins.
            for (int i = 1; i <= attachmentCount; i++)
            {
                string cid;
                // An attachment without a content id, such as an ordinary attached file, is no
                // inline image.
                try { cid = item.Attachments[i].PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x3712001E"); }
                catch (System.Runtime.InteropServices.COMException) { continue; }
                if (!cids.ContainsKey(cid)) cids.Add(cid, i);

            }

            // The extra 10000 is only an initial capacity; the builder grows as the base64 text
            // needs.
            StringBuilder result = new StringBuilder(originalResult.Length + 10000);
            int pos = 0;
            foreach (Match match in matches)
            {
                Group capture = match.Groups[2];
                int i;
                if (cids.TryGetValue(capture.Value, out i))
                {
                    // The four characters before the captured id are "cid:". Example: with the id
                    // at index 104, text up to index 100 is copied, "cid:" is dropped and replaced
                    // by the data URI, and copying resumes at the closing quote after the id.
                    result.Append(originalResult, pos, capture.Index - pos - 4);
                    // The media type is left empty; only the base64 marker is given.
                    result.Append("data:;base64,");
                    byte[] imageBytes = item.Attachments[i].PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x37010102");
                    result.Append(Convert.ToBase64String(imageBytes));
                    pos = capture.Index + capture.Length;
                }
            }
            // Appends the text after the last replaced image, or the whole body if no cid matched
            // an attachment.
            result.Append(originalResult, pos, originalResult.Length - pos);
            return result.ToString();
        }
    }
}
