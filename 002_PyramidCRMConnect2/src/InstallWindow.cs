/*
 * A WPF installer dialog for the add-in. On load it reports whether the process runs as
 * administrator, shows default folders for a new install, and shows the stored configuration and
 * auto-login setting. The install button builds a new Configuration from the controls. It runs the
 * administrative step, either through an elevated process or in this one, and then the per-user
 * step. The remaining buttons show help text, test the DLL in the currently configured install
 * folder, or turn off auto-login.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Drawing;
using System.Windows.Interop;
using System.Windows.Media.Imaging;
using System.IO;
using System.Security.Principal;

namespace PyramidCRMConnect2
{
    /// <summary>
    /// Interaction logic for InstallWindow.xaml
    /// </summary>
    public partial class InstallWindow : Window
    {
        /// <summary>
        /// Evaluated on every read: it builds a principal from the current Windows identity and
        /// checks membership in the built-in Administrators role.
        /// </summary>
        private bool IsAdmin
        {
            get
            {
                WindowsIdentity id = WindowsIdentity.GetCurrent();
                WindowsPrincipal principal = new WindowsPrincipal(id);
                return principal.IsInRole(WindowsBuiltInRole.Administrator); 
            }
        }

        public InstallWindow()
        {
            InitializeComponent();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Converts the system shield icon to a WPF BitmapSource for the image control;
            // Int32Rect.Empty takes the whole icon.
            using (Icon icon = SystemIcons.Shield)
                shieldImage.Source = Imaging.CreateBitmapSourceFromHIcon(icon.Handle,
                    System.Windows.Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions());

            // When the process is already an administrator, elevation is unchecked and locked, so
            // installing takes the in-process AdminInstall path. Otherwise elevation is
            // preselected but can still be unchecked.
            if (IsAdmin)
            {
                adminInfoTextBlock.Text = "Installationsprocessen har administratörsprivilegier";
                elevateCheckBox.IsChecked = false;
                elevateCheckBox.IsEnabled = false;
            }
            else
            {
                adminInfoTextBlock.Text = "Installationsprocessen har inte administratörsprivilegier";
                elevateCheckBox.IsChecked = true;
                elevateCheckBox.IsEnabled = true;
            }
            // The editable boxes get defaults for a new install, while the current… text blocks
            // below show the stored configuration.
            pyramidFolderTextBox.Text = Configuration.AssumedPyramidFolder();
            installationFolderTextBox.Text = Configuration.DefaultInstallFolder();
            var configuration = Configuration.Current();
            OutlookWordExcelTextBlock.Text = "Outlook: " + (configuration.UseInOutlook ? "ja" : "nej")
                + ", Word: " + (configuration.UseInWord ? "ja" : "nej")
                + ", Excel: " + (configuration.UseInExcel ? "ja" : "nej");
            qatTextBlock.Text = configuration.ModifyQat ? "Snabbvalslisten är modifierad" : "Snabbvalslisten är inte modifierad";
            autoLoginTextBlock.Text = UserSettings.AutoLogin ? "Ja" : "Nej";
            // Reset is only offered while auto-login is on, matching what resetLoginButton_Click
            // leaves behind.
            resetLoginButton.IsEnabled = UserSettings.AutoLogin;
            currentPyramidFolderTextBlock.Text = configuration.PyramidFolder;
            currentInstallFolderTextBlock.Text = configuration.InstallFolder;
        }

        private void installButton_Click(object sender, RoutedEventArgs e)
        {
            // IsChecked.Value throws if a checkbox holds null, and these reads happen before the
            // try block.
            var config = new Configuration
            {
                UseInOutlook = outlookCheckBox.IsChecked.Value,
                UseInWord = wordCheckBox.IsChecked.Value,
                UseInExcel = excelCheckBox.IsChecked.Value,
                ModifyQat = qatCheckBox.IsChecked.Value,
                PyramidFolder = pyramidFolderTextBox.Text,
                CopyFiles = copyFilesRadioButton.IsChecked.Value
            };
            try
            {
                // The administrative part runs first and the per-user part second; if the
                // administrative part throws, UserInstall is skipped.
                if(elevateCheckBox.IsChecked.Value)
                    App.ElevatedAdminInstallation(config);
                else
                    config.AdminInstall();
                config.UserInstall();
            }
            catch (Exception ex)
            {
                // On failure the window stays open so the choices can be changed and installation
                // retried.
                TaskDialog.Show("Installationen kan inte utföras.", ex);
                return;
            }
            TaskDialog.Show("Installationen är utförd.", "");
            Close();
        }

        private void cancelButton_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void helpButton_Click(object sender, RoutedEventArgs e)
        {
            // Verbatim help text covering a normal per-user install and the /standarduser and
            // /simple command lines for terminal server setups.
            const string Instructions = @"Vanlig installation
============
Kör installationen en gång för varje användare.

Terminal Server/Citrix
===============
Gör först en vanlig installation en gång för någon användare. Kör sedan för varje användare:
  addins\PyramidCRMConnect\PyramidCRMConnect2.exe /standarduser
Detta kan t.ex. göras ifrån inloggningsskript.

Terminal Server/Citrix med flera Pyramider
============================
Kör för varje användare ifrån inloggningsskript
  addins\PyramidCRMConnect\PyramidCRMConnect2.exe /simple

Inga extra skript ska köras. (Ta bort UserCRMConnect.vbs/HKCUConnect.vbs från inloggningsskript om sådana körs.)";
            TaskDialog.Show("Information om installation av CRM Connect 2 för Office 2010.", Instructions, "Pyramid CRM Connect 2",
                                "Installationen gäller endast Office 2010 eller nyare. " +
                                "För äldre Office-versioner används som tidigare skripten i setup-mappen.");
        }

        private void testButton_Click(object sender, RoutedEventArgs e)
        {
            // Tests the DLL in the folder from the stored configuration, not the folder typed in
            // installationFolderTextBox.
            var dllPath = Path.Combine(currentInstallFolderTextBlock.Text, "PyramidCRMConnect2.dll");

            // The footer reports whether this process is 32-bit or 64-bit alongside the test
            // result.
            TaskDialog.Show("Testresultat", CreateTest.Run(dllPath), "CRM Connect-installation", 
                Environment.Is64BitProcess ? "Processen är 64 bitars." : "Processen är 32 bitars.");
        }

        private void resetLoginButton_Click(object sender, RoutedEventArgs e)
        {
            // Clears the stored setting and updates the label and button to the same state
            // Window_Loaded shows when auto-login is off.
            UserSettings.AutoLogin = false;
            autoLoginTextBlock.Text = "Nej";
            resetLoginButton.IsEnabled = false;
        }
    }
}
