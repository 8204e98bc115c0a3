/*
 * Connects the add-in to its Office host and controls access to one shared Pyramid session. On
 * connection it keeps the host, hooks Outlook's Quit event and the Sent Items ItemAdd event, and
 * runs UpdateManager.TryToRemoveOldTmpFiles. On disconnection it unhooks the same Items objects it
 * stored. MakeSureIsLoggedIn builds the Pyramid object on first use from a folder stored in the
 * add-in's own COM registration, runs UpdateManager's single-file updates for its .dll and .pdb,
 * and logs in; callers must check its result before using pyramid. Helpers create a uniquely named
 * empty .msg file and test whether a mail lies in its store's default Sent Items folder.
 */
using System;
using System.IO;
using System.Reflection;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using System.Security;
using System.Text;
using System.Windows.Forms;
using Microsoft.Office.Core;
using Microsoft.Win32;
using Outlook = Microsoft.Office.Interop.Outlook;

namespace PyramidCRMConnect2
{
    /// <summary>The object for implementing an Add-in.</summary>
    /// <seealso class='IDTExtensibility2' />
    [ProgId("PyramidCRMConnect2.Connect"), GuidAttribute("92681D91-A75E-4ECC-B06C-19E01FC36C30")]
    public partial class Connect : Extensibility.IDTExtensibility2, IRibbonExtensibility
    {
        private dynamic Application;
        private IRibbonUI ribbon;
        private Pyramid pyramid;


        [DllImport("user32.dll")]
        private static extern IntPtr GetActiveWindow();

        private string PyramidFolder
        {
            get
            {
                // Reads a value under this class's own CLSID key, with the GUID in braced "B"
                // format. A missing value gives the "" default, and a missing key gives null,
                // which Convert.ToString turns into "", so callers only need to test for "".
                return Convert.ToString(Registry.GetValue("HKEY_CLASSES_ROOT\\CLSID\\" + typeof(Connect).GUID.ToString("B") + "\\InProcServer32", "PyramidFolder", ""));
            }
        }

        private int OutlookVersion
        {
            get
            {
                return (new Version(Application.Version)).Major;
            }
        }

        /// <summary>
        /// Keeps the host application. In Outlook, a logged in user is logged out when Outlook
        /// quits, and a mail sent with "Send and copy" is copied when it reaches Sent Items; the
        /// folder's Items are kept so that its event stays hooked.
        /// </summary>
        public void OnConnection(object application, Extensibility.ext_ConnectMode connectMode, object addInInst, ref Array custom)
        {
            Application = application;
            if (Application is Outlook.Application)
            {
                ((Outlook.Application)Application).Quit += QuitCallback;
                Outlook.Items sentMailFolderItems = Application.Session.GetDefaultFolder(5).Items; // olFolderSentMail
                sentMailFolderItems.ItemAdd += SentMailFolderItemAdd;
                // Keeping the Items object in the collection is what lets OnDisconnection later
                // unhook the same object.
                subscribedSentMailFolderItems.Add(sentMailFolderItems);
            }
            UpdateManager updateManager = new UpdateManager();
            // CodeBase is a file URI, so LocalPath is needed to turn it into a path before the
            // directory is taken.
            updateManager.InstallFolder = Path.GetDirectoryName(new Uri(this.GetType().Assembly.CodeBase).LocalPath);
            updateManager.TryToRemoveOldTmpFiles();
        }

        public void OnDisconnection(Extensibility.ext_DisconnectMode removeMode, ref Array custom)
        {
            // Detaches the handler from every stored Items object and then empties the collection,
            // so a later connection starts with no stale subscriptions.
            foreach (Outlook.Items sentMailFolderItems in subscribedSentMailFolderItems)
                sentMailFolderItems.ItemAdd -= SentMailFolderItemAdd;
            subscribedSentMailFolderItems.Clear();
            if (Application is Outlook.Application)
                ((Outlook.Application)Application).Quit -= QuitCallback;
            Application = null;
        }

        public void OnAddInsUpdate(ref Array custom)
        {
        }

        public void OnStartupComplete(ref Array custom)
        {
        }

        public void OnBeginShutdown(ref Array custom)
        {
        }
        
        /// <summary>
        /// These attributes let the catch block also receive corrupted-state exceptions, so a
        /// failure during logout is shown in a dialog instead of escaping into the host's Quit
        /// event.
        /// </summary>
        [HandleProcessCorruptedStateExceptions]
        [SecurityCritical]
        public void QuitCallback()
        {
            try
            {
                if (pyramid != null && pyramid.IsLoggedIn)
                    pyramid.Logout();
            }
            catch (Exception ex)
            {
                TaskDialog.Show("Ett fel inträffade.", ex, null);
            }
        }

        internal bool MakeSureIsLoggedIn()
        {
            // The Pyramid object is created only once; later calls reuse it and go straight to the
            // login check.
            if (pyramid == null)
            {
                var pyramidFolder = PyramidFolder;
                // "" means the registry value is absent, as described for PyramidFolder.
                if (pyramidFolder == "")
                {
                    TaskDialog.Show(Resources.GetString("PyramidFolderNotSet"), Resources.GetString("LoginAborted"), "Pyramid CRM Connect", Resources.GetString("RunWorkplaceInstallation"));
                    return false;
                }
                else if (!Directory.Exists(pyramidFolder))
                {
                    TaskDialog.Show(Resources.GetString("PyramidFolderNotAccessible"), Resources.GetString("LoginAborted"), "Pyramid CRM Connect", Resources.GetString("PyramidFolder") + ": " + pyramidFolder);
                    return false;
                }
                pyramid = new Pyramid(pyramidFolder);
                pyramid.LoginChanged += new LoginChangedHandler(delegate(bool login)
                {
                    // ribbon stays null until it has been assigned, and invalidating "Login" makes
                    // the host query that control's state again after each login change.
                    if (ribbon != null) ribbon.InvalidateControl("Login");
                });
            }

            if (!pyramid.IsLoggedIn)
            {
                if (!pyramid.IsLoginAllowed)
                {
                    TaskDialog.Show(Resources.GetString("LoginIsLocked"), pyramid.LockMessage, "Pyramid CRM Connect 2", "");
                    return false;
                }
                else
                {                                                           
                    bool updated = false;
                    UpdateManager updateManager = new UpdateManager();
                    Uri uri = new Uri(this.GetType().Assembly.CodeBase);
                    updateManager.InstallFolder = Path.GetDirectoryName(uri.LocalPath);
                    var fileNoExt = Path.GetFileNameWithoutExtension(uri.LocalPath);
                    // The non-short-circuit |= makes both update calls run, and updated is true if
                    // either of them reports true.
                    updated |= updateManager.TryToUpdateSingleFile(fileNoExt + ".dll", fileNoExt + ".exe");
                    updated |= updateManager.TryToUpdateSingleFile(fileNoExt + ".pdb", fileNoExt + ".pdb");
                    if (updated && Application is Outlook.Application) 
                    {
                        if (TaskDialog.ShowWithCheckBox(
                            Resources.GetString("Updated"),
                            Resources.GetString("RestartOutlook"),
                            "Pyramid CRM Connect 2", 
                            Resources.GetString("QuitOutlook")))
                        {
                            // The user chose to quit, so no login is attempted.
                            Application.Quit();
                            return false;
                        }
                    }
                    pyramid.Login(UserSettings.RememberPassword, UserSettings.HideLogin, Resources.Culture.TwoLetterISOLanguageName);
                }
            }
            // The result is read after Login rather than assumed, so a login that did not complete
            // yields false.
            return pyramid.IsLoggedIn;
        }
                
        private string CreateUniqueEmptyMsgFile(string folder)
        {
            // Only the low 32 bits of the tick count are kept as the starting number, and the name
            // is that number in hex, so 0x1A2B gives "1A2B.msg".
            var fileNumber = (uint)DateTime.Now.Ticks;
            FileStream msgFile = null;
            var filenameFormat = Path.Combine(folder, "{0:X}.msg");
            string filename;
            do
            {
                filename = String.Format(filenameFormat, fileNumber);
                try
                {
                    // Create an empty msg'file
                    msgFile = new FileStream(filename, FileMode.CreateNew);
                }
                catch (IOException)
                {
                    // An IOException on a name that already exists is a collision. fileNumber is
                    // then incremented and the loop retries, so "1A2B.msg" is followed by
                    // "1A2C.msg".
                    if (!File.Exists(filename))
                    {
                        // The failure is not a name collision, so it cannot be solved by trying the next name
                        throw;
                    }
                }
                fileNumber++;
            }
            while (msgFile == null);
            // The file is closed empty, and only its path is returned.
            msgFile.Close();
            return filename;
        }

        private bool IsInSentMailFolder(dynamic mail)
        {
            byte[] sentMailEntryId;
            // Cannot access Parent.Store if item is not saved yet
            try
            {
                // The read acts as a probe. For an item that cannot reach its store, the
                // COMException leads to false instead of an error.
                sentMailEntryId = mail.Parent.Store.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x35E40102");
            }
            catch (System.Runtime.InteropServices.COMException)
            {
                return false;
            }

            dynamic sentFolder = mail.Parent.Store.GetDefaultFolder(5);

            // The mail counts as sent only when its parent folder's EntryID equals that of the
            // store's default Sent Items folder.
            return mail.Parent.EntryID == sentFolder.EntryID;
        }
    }
}
