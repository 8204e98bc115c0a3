using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Windows;

namespace PyramidCRMConnect2
{
    /// <summary>
    /// The installer. With no command line it shows InstallWindow. The help text's command lines:
    /// /standarduser does the user's part with the user's configuration, or for a user who has none,
    /// with the choices of the normal installation done once for some user; /simple the whole
    /// installation for this user alone with the assumed Pyramid folder and the files used where
    /// they are. /admin is the administrator's part, run elevated by ElevatedAdminInstallation.
    /// </summary>
    public partial class App : Application
    {
        private void Application_Startup(object sender, StartupEventArgs e)
        {
            string command = e.Args.FirstOrDefault();
            try
            {
                switch (command)
                {
                    case "/admin":
                        Configuration.FromArguments(e.Args.Skip(1)).AdminInstall();
                        Shutdown(0);
                        return;
                    case "/standarduser":
                        Configuration.ForStandardUser().UserInstall();
                        Shutdown(0);
                        return;
                    case "/simple":
                        var configuration = new Configuration
                        {
                            UseInOutlook = true,
                            UseInWord = true,
                            UseInExcel = true,
                            ModifyQat = true,
                            PyramidFolder = Configuration.AssumedPyramidFolder(),
                            CopyFiles = false,
                            ForCurrentUserOnly = true
                        };
                        configuration.AdminInstall();
                        configuration.UserInstall();
                        Shutdown(0);
                        return;
                    default:
                        MainWindow = new InstallWindow();
                        MainWindow.Show();
                        return;
                }
            }
            catch (Exception ex)
            {
                TaskDialog.Show("Installationen kan inte utföras.", ex);
                Shutdown(1);
            }
        }

        /// <summary>
        /// Runs the administrator's part in a new elevated process of this program and waits for it.
        /// </summary>
        public static void ElevatedAdminInstallation(Configuration config)
        {
            var startInfo = new ProcessStartInfo(Assembly.GetExecutingAssembly().Location, "/admin " + config.ToArguments())
            {
                UseShellExecute = true,
                Verb = "runas"
            };
            using (Process process = Process.Start(startInfo))
            {
                process.WaitForExit();
                if (process.ExitCode != 0)
                    throw new Exception("Installationen med administratörsprivilegier misslyckades (felkod " + process.ExitCode + ").");
            }
        }
    }
}
