using System;
using System.IO;
using System.Runtime.InteropServices;

namespace PyramidCRMConnect2
{
    /// <summary>
    /// Raised with true when the user has logged in to Pyramid and with false when logged out.
    /// </summary>
    public delegate void LoginChangedHandler(bool login);

    /// <summary>
    /// The connection to Pyramid's CRM server object (pbs), created by its ProgId and started on the
    /// Pyramid folder; crm114 is the handle of the CRM module that every event is sent to.
    /// </summary>
    internal partial class Pyramid
    {
        private const string ServerProgId = "Pyramid.PBS";

        private dynamic pbs;
        private int crm114;
        private bool isLoggedIn;

        [DllImport("user32.dll")]
        private static extern IntPtr GetActiveWindow();

        public event LoginChangedHandler LoginChanged;

        public Pyramid(string pyramidFolder)
        {
            PyramidFolder = pyramidFolder;
        }

        public string PyramidFolder { get; private set; }

        public bool IsLoggedIn
        {
            get { return isLoggedIn; }
            private set
            {
                isLoggedIn = value;
                if (LoginChanged != null) LoginChanged(value);
            }
        }

        /// <summary>
        /// A LoginLock.txt in the Pyramid folder locks the login; LockMessage is its text.
        /// </summary>
        public bool IsLoginAllowed
        {
            get { return !File.Exists(LockFile); }
        }

        public string LockMessage
        {
            get { return File.Exists(LockFile) ? File.ReadAllText(LockFile).Trim() : ""; }
        }

        private string LockFile
        {
            get { return Path.Combine(PyramidFolder, "LoginLock.txt"); }
        }

        /// <summary>
        /// The server object, created and started on the Pyramid folder when first needed.
        /// </summary>
        private dynamic Server
        {
            get
            {
                if (pbs == null)
                {
                    pbs = Microsoft.VisualBasic.Interaction.CreateObject(ServerProgId);
                    crm114 = pbs.LoadServer(PyramidFolder);
                }
                return pbs;
            }
        }

        /// <summary>
        /// Shows Pyramid's login (unless hidden and the password is remembered) and logs in.
        /// </summary>
        public void Login(bool rememberPassword, bool hideLogin, string language)
        {
            dynamic server = Server;
            server.SetParent(crm114, GetActiveWindow());
            server.PushBool(crm114, rememberPassword);
            server.PushBool(crm114, hideLogin);
            server.PushString(crm114, language);
            int result = server.ExecuteEvent(crm114, "Login");
            if (result != 1) throw new Exception("Fel vid anrop av @Login. ExecuteEvent returnerade " + result);
            IsLoggedIn = server.ParamB[crm114, 0];
        }
    }
}
