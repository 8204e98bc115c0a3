using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Input;
using Microsoft.Web.Administration;
using Microsoft.Win32;

namespace WebServiceSetup
{
	public partial class MainWindow : Window
	{
		delegate bool WindowEnumDelegate(IntPtr hWnd, int lParam);
		[DllImport("user32.dll", EntryPoint = "EnumChildWindows")]
		static extern int EnumChildWindows(IntPtr hWndParent, WindowEnumDelegate lpEnumFunc, int lParam);
		/// <summary>
		/// The count is shared with the enumeration callback and is reset before every enumeration.
		/// </summary>
		static int windowCount;

		public MainWindow()
		{
			InitializeComponent();
		}

		private void Window_Loaded(object sender, RoutedEventArgs e)
		{
			// Fill the connect-to-WTS-list with all services with web service registry settings
			using (var keys = Registry.LocalMachine.OpenSubKey(@"System\CurrentControlSet\Services"))
			{
				foreach (string name in keys.GetSubKeyNames())
				{
					using (RegistryKey parameterKey = keys.OpenSubKey(name + @"\Parameters"))
					{
						// Most services have no Parameters subkey, so a null key is skipped.
						if (parameterKey != null)
						{
							object webServiceValue = parameterKey.GetValue("WebService");
							// The value must be a DWORD. Any other registry type makes the cast
							// throw.
							if (webServiceValue != null && (int)webServiceValue == 1)
							{
								object portValue = parameterKey.GetValue("WtssPortNumber");
								if (portValue != null)
									wtsComboBox.Items.Add(name + " - port " + portValue.ToString());
							}
						}
					}
				}
			}
			wtsComboBox.Items.Add("Extern WTS");
			// Index 0 is the first local service found, or "Extern WTS" when none has web service
			// settings.
			wtsComboBox.SelectedIndex = 0;

			using (ServerManager manager = new ServerManager())
			{
				foreach (var site in manager.Sites)
					SiteComboBox.Items.Add(site.Name);
				SiteComboBox.SelectedIndex = 0;
			}

			ApplicationComboBox.Text = "/pyramid";

			string webConfig = Path.Combine(Environment.ExpandEnvironmentVariables(InstallFolderBox.Text), "Web.config");
			if (File.Exists(webConfig))
				GetSettings(webConfig);
			else
				accessToLogBox.Text += "\r\n" + Environment.MachineName.ToLower();

			// The handler is attached only after the first read of the folder. Setting the default
			// application above can fill InstallFolderBox, and an earlier hook would run
			// GetSettings a second time.
			InstallFolderBox.TextChanged += new TextChangedEventHandler(InstallFolderBox_TextChanged);
		}

		private void Window_ContentRendered(object sender, EventArgs e)
		{
			// Verify that full .Net 4 is installed
			object install = Registry.GetValue(@"HKEY_LOCAL_MACHINE\Software\Microsoft\NET Framework Setup\NDP\v4\Full", "Install", null);
			if (install == null || (int)install != 1)
			{
				TaskDialog.ShowError("Fullständiga .NET 4 Framework är inte installerat.", "Endast klientversionen av .NET 4 är installerad. Installera <A HREF=\"http://localhost\">fullständiga .NET 4</A> från Microsoft Download Center.", "", "Installation av Pyramid webbtjänst", "",
					(hwnd, msg, wParam, lParam, lpRefData) =>
					{
						if (msg == (uint)TaskDialog.TaskDialogNativeMethods.TaskDialogNotifications.TDN_HYPERLINK_CLICKED)
							Process.Start("http://www.microsoft.com/downloads/sv-se/details.aspx?FamilyID=9cfb2d51-5ff4-4491-b0e5-b386f32c0992");
						return 0;
					});
				Close();
				return;
			}

			// See http://technet.microsoft.com/en-us/library/cc731475%28WS.10%29.aspx#BKMK_23 for list of option components names for Windows Vista
			// See http://technet.microsoft.com/en-us/library/cc731475%28WS.10%29.aspx#BKMK_48 for list of features for Windows 7

			// Verify that ASP.NET is installed with IIS
			object aspNet = Registry.GetValue(@"HKEY_LOCAL_MACHINE\Software\Microsoft\InetStp\Components", "ASPNET", null);
			if (aspNet == null || (int)aspNet != 1)
			{
				TaskDialog.ShowError("IIS:ns ASP.NET-funktionalitet är inte aktiverad.", "Aktivera \"ASP.NET\" under \n\nInternet Information Services \n > World Wide Web-tjänster \n   > Programutvecklingsfunktioner\n\nifrån <A HREF=\"OptionalFeatures\">Aktivera eller inaktivera Windows-funktioner</A> i kontrollpanelen.", "", "Installation av Pyramid webbtjänst", "",
					(hwnd, msg, wParam, lParam, lpRefData) =>
					{
						if (msg == (uint)TaskDialog.TaskDialogNativeMethods.TaskDialogNotifications.TDN_HYPERLINK_CLICKED)
							Process.Start("OptionalFeatures");
						return 0;
					});
				Close();
			}
		}

		private void browseFolderButton_Click(object sender, RoutedEventArgs e)
		{
			using (System.Windows.Forms.FolderBrowserDialog dialog = new System.Windows.Forms.FolderBrowserDialog())
			{
				if (dialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
					InstallFolderBox.Text = dialog.SelectedPath;
			}
		}

		private void iisManagerButton_Click(object sender, RoutedEventArgs e)
		{
			Process.Start("inetmgr");
		}

		private void wtsComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			externalWtsGrid.Visibility = (string)wtsComboBox.SelectedItem == "Extern WTS" ? Visibility.Visible : Visibility.Hidden;
		}

		#region Finish buttons
		private void HelpButton_Click(object sender, RoutedEventArgs e)
		{
			TaskDialog.Show("Information", "Webbtjänsten installeras som vald virtuell sökväg under vald webbplats. Installationsfiler kopieras till vald installationsmapp.\r\n\r\nVälj aktuell WTS i rullgardinslistan under WTS-koppling. Lämplig WTS måste på förhand ha installerats i webservice-läge. Finns WTS:n på en annan dator, välj 'Extern WTS' och fyll i datornamn och portnummer.\r\n\r\nFilhämtning måste aktiveras om faktura-pdf:er eller andra filer ska kunna hämtas från WTS.\r\n\r\nTillgång till anropsloggen ges normalt sett endast åt anrop från samma dator. Ska andra datorer ges tillgång till loggen så fyll i dessa adresser.", "Installation av Pyramid webbtjänst", "");
		}

		private void cancelButton_click(object sender, RoutedEventArgs e)
		{
			Close();
		}

		private void InstallButton_Click(object sender, RoutedEventArgs e)
		{
			if (String.IsNullOrEmpty(InstallFolderBox.Text))
			{
				TaskDialog.ShowError("Ange installationsmapp.", "Installationen kan inte utföras eftersom ingen installationmapp är vald.", "Installation av Pyramid webbtjänst");
				return;
			}

			// File operations use the expanded path. For example, "%SystemDrive%\inetpub\pyramid"
			// becomes "C:\inetpub\pyramid".
			string expandedInstallFolder = Environment.ExpandEnvironmentVariables(InstallFolderBox.Text);

			try
			{
				Mouse.OverrideCursor = Cursors.Wait;

				// Make sure application event log source exists
				if (!EventLog.SourceExists("Pyramid"))
					EventLog.CreateEventSource("Pyramid", "Application");

				// See if the correct (v4.0) .NET framework is registered with IIS and if not register it
				// This will happen if IIS is installed AFTER .NET framework
				bool registerAspNetIIS = false;
				using (ServerManager serverManager = new ServerManager())
				{
					// The presence of this pool is taken as the sign that ASP.NET 4 is registered
					// with IIS.
					registerAspNetIIS = serverManager.ApplicationPools["ASP.NET v4.0"] == null;
				}

				if (registerAspNetIIS)
				{
					using (Process aspnet_regiis = new Process())
					{
						// GetRuntimeDirectory is the folder of the running CLR. Because this
						// program runs on .NET 4, the v4 aspnet_regiis is used.
						aspnet_regiis.StartInfo.FileName = Path.Combine(System.Runtime.InteropServices.RuntimeEnvironment.GetRuntimeDirectory(), "aspnet_regiis");
						aspnet_regiis.StartInfo.Arguments = "-iru";
						aspnet_regiis.StartInfo.UseShellExecute = false;
						aspnet_regiis.StartInfo.RedirectStandardOutput = true;
						aspnet_regiis.StartInfo.RedirectStandardError = true;
						aspnet_regiis.StartInfo.CreateNoWindow = true;
						aspnet_regiis.Start();
						// Both outputs are read while the tool runs, so a full pipe cannot stop it;
						// they are shown in the error details on failure.
						var error = aspnet_regiis.StandardError.ReadToEndAsync();
						string output = aspnet_regiis.StandardOutput.ReadToEnd();
						aspnet_regiis.WaitForExit();
						if (aspnet_regiis.ExitCode != 0)
						{
							TaskDialog.ShowError("Fel vid registrering av ASP.NET 4.", aspnet_regiis.StartInfo.FileName + " " + aspnet_regiis.StartInfo.Arguments + "\nreturnerade felkod " + aspnet_regiis.ExitCode + ".", output + "\n\n" + error.Result, "Installation av Pyramid webbtjänst");
							return;
						}
					}
				}

				// Give IIS_IUSRS read right to (%SystemRoot%)\temp so installation files can be unpacked there                             
				DirectoryInfo info = new DirectoryInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Windows), "Temp"));
				DirectorySecurity folderAccess = info.GetAccessControl();
				SecurityIdentifier iisUsers = new SecurityIdentifier("S-1-5-32-568"); // Use well-known security ID:s so it work in all languages. See http://support.microsoft.com/kb/243330/en-us or http://en.wikipedia.org/wiki/Security_Identifier#Well-known_SIDs
				FileSystemAccessRule rule = new FileSystemAccessRule(iisUsers, FileSystemRights.ReadData, AccessControlType.Allow);
				folderAccess.SetAccessRule(rule);
				// SetAccessRule replaces any existing Allow rule for this group on the folder
				// instead of adding a second one.
				info.SetAccessControl(folderAccess);

				// The zip is looked up next to the executable, not in the working directory.
				string zipFile = Path.Combine(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName), "WebService.zip");
				string appData = Path.Combine(expandedInstallFolder, "App_Data");
				string webConfig = Path.Combine(expandedInstallFolder, "web.config");			
				
				if (!File.Exists(zipFile))
				{
					TaskDialog.ShowError("Installationsfilen " + Path.GetFileName(zipFile) + " saknas.", zipFile, "", "Installation av Pyramid webbtjänst");
					return;
				}

				// Create target directory
				if (!Directory.Exists(expandedInstallFolder))
					Directory.CreateDirectory(expandedInstallFolder);

				#region Unzip WebService.zip to install folder
				/* Need Shell32.dll but it's not in the GAC. MSDN says that "To locate the assembly,
				 * the common language runtime examines the Native value for the assembly's RuntimeAssemblyAttribute,
				 * which is set when you import a type library.". Registry query returned
				 * 
				 * [HKEY_CLASSES_ROOT\TypeLib\put-lots-of-hexa-numbers-here\1.0\0\win32]
				 * @="%SystemRoot%\system32\\shell32.dll"
				 * 
				 * which explains why assembly cannot be found in the GAC so try to import Shell32.dll.
				 * Also tried TlbImp.exe but got error message "Only assemblies that contain no value types 
				 * can be converted."
				 * 
				 * Now had to rewrite unzipping code since ICSharpCode.SharpZipLib.WinformSample.exe DLLs are not
				 * included in distribution packages we are building.
				 */
				bool tryWithShell32 = true;
				// Passing true makes GetTypeFromProgID throw if Shell.Application is not
				// registered.
				Type shellApplication = Type.GetTypeFromProgID("Shell.Application", true); // This code requires that the program has admin rights ('Run as Administrator')
				dynamic shell = Activator.CreateInstance(shellApplication);
				dynamic zipPackage = null;
				try
				{
					// NameSpace on a zip path exposes the archive contents as a shell folder. If
					// it fails, the user is asked to copy the files by hand. The dialog is modal,
					// so setup continues after OK with the copy skipped.
					zipPackage = shell.NameSpace(zipFile);
				}
				catch (System.Runtime.InteropServices.COMException exc)
				{
					TaskDialog.ShowError("Windows zip-hantering är skadad.","Kopiera på egen hand filerna i '" + zipFile + "' till '" + expandedInstallFolder +"' och klicka sedan på OK för att låta installationen fortsätta.",exc.Message + "\n\n" + TaskDialog.GetDescription(exc),"Installation av Pyramid webbtjänst");
					tryWithShell32 = false;
				}
				if (tryWithShell32)
				{
					// The target folder must already exist, which is why it is created above
					// before this call.
					dynamic destinationFolder = shell.NameSpace(expandedInstallFolder);

					// Store current number of windows
					windowCount = 0;
					WindowEnumDelegate callback = delegate(IntPtr hwnd, int lParam)
					{
						windowCount++;
						// Returning true continues the enumeration over all windows.
						return true;
					};
					// A null parent makes EnumChildWindows walk the top-level windows. This count
					// is the baseline used to spot the extra progress window that CopyHere opens.
					EnumChildWindows(IntPtr.Zero, callback, 0);

					int prevCount = windowCount;

					/* Copy the zip contents to the destination folder.
					 * Flag 16 = FOF_NOCONFIRMATION, respond with 'Yes to All' to any dialog box that is displayed.
					 * 
					 * A FOF_-flags table is given here: http://msdn.microsoft.com/en-us/library/bb787866.aspx
					 * */
					destinationFolder.CopyHere(zipPackage.Items(), 16);

					/* Wait while the extra progress window is shown,
					 * at least 1 second and at most 10 seconds */
					Stopwatch watch = new Stopwatch();
					watch.Start();
					do
					{
						Thread.Sleep(100);
						System.Windows.Forms.Application.DoEvents(); // This is needed for actual window show up as well
						windowCount = 0;
						EnumChildWindows(IntPtr.Zero, callback, 0);
						if (windowCount == prevCount && watch.ElapsedMilliseconds >= 1000)
							break; // No extra progress window
					}
					while (watch.ElapsedMilliseconds < 10000); // Wait 10s            
					watch.Stop();

					// The window count still differs after 10 s, so the copy may still be running
					// and the user has to confirm before web.config is edited.
					if (windowCount != prevCount)
						MessageBox.Show("Klicka OK om filkopieringen är klar för att slutföra installationen.", "Installation av Pyramid webbtjänst");
				} 
				#endregion

				// Create App_Data if it doesn't exist in folder
				if (!Directory.Exists(appData))
					Directory.CreateDirectory(appData);

				// Update web.config with settings
				new FileInfo(webConfig).IsReadOnly = false;
				System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
				// With no resolver, Load does not fetch external DTDs or entities.
				doc.XmlResolver = null;
				doc.Load(webConfig);
				// web.config must contain these settings. A missing one gives a null element, and
				// the assignment below then throws.
				System.Xml.XmlElement wtsHost = (System.Xml.XmlElement)doc.SelectSingleNode("/configuration/applicationSettings/Pyramid.Properties.Settings/setting[@name='WtsHostNameOrAddress']/value");
				System.Xml.XmlElement wtsPort = (System.Xml.XmlElement)doc.SelectSingleNode("/configuration/applicationSettings/Pyramid.Properties.Settings/setting[@name='WtsPort']/value");
				if ((string)wtsComboBox.SelectedItem == "Extern WTS")
				{
					wtsHost.InnerText = WtsHostBox.Text;
					wtsPort.InnerText = WtsPortBox.Text;
				}
				else
				{
					wtsHost.InnerText = "localhost";
					string item = (string)wtsComboBox.SelectedItem;
					// Each local item reads "name - port N", and "port " is five characters. So
					// "Svc - port 8080" yields "8080". LastIndexOf keeps a service name that
					// itself contains "port" from shifting the cut.
					wtsPort.InnerText = item.Substring(item.LastIndexOf("port") + 5);
				}

				System.Xml.XmlElement fileTransfer = (System.Xml.XmlElement)doc.SelectSingleNode("/configuration/applicationSettings/Pyramid.Properties.Settings/setting[@name='AllowFileTransfer']/value");
				// bool.ToString writes "True" or "False". GetSettings lowercases before comparing,
				// so both forms read back.
				fileTransfer.InnerText = activateFileTransferCheckBox.IsChecked.Value.ToString();

				System.Xml.XmlElement accessToLog = (System.Xml.XmlElement)doc.SelectSingleNode("/configuration/applicationSettings/Pyramid.Properties.Settings/setting[@name='AllowAccessToLog']/value");
				System.Collections.Specialized.StringCollection lines = new System.Collections.Specialized.StringCollection();
				// Only "\r\n" separates entries, and blank lines are dropped. This also removes
				// the leading empty line added at load and the trailing break that GetSettings
				// appends.
				lines.AddRange(accessToLogBox.Text.Split(new string[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries));
				System.Xml.XmlWriterSettings xWSettings = new System.Xml.XmlWriterSettings();
				// The serialized list is placed as InnerXml inside a value element, where an XML
				// declaration could not appear.
				xWSettings.OmitXmlDeclaration = true;
				using (StringWriter stringWriter = new StringWriter())
				{
					using (System.Xml.XmlWriter writer = System.Xml.XmlWriter.Create(stringWriter, xWSettings))
					{
						System.Xml.Serialization.XmlSerializerNamespaces xmlNamespaces = new System.Xml.Serialization.XmlSerializerNamespaces();
						// Mapping the empty prefix to the empty namespace keeps the serializer
						// from adding xmlns:xsi and xmlns:xsd to the stored list.
						xmlNamespaces.Add("", ""); // No namespaces specified see http://stackoverflow.com/questions/114402/xml-serialization-and-overriding-namespaces-in-c-sharp
						System.Xml.Serialization.XmlSerializer serializer = new System.Xml.Serialization.XmlSerializer(typeof(System.Collections.Specialized.StringCollection));
						serializer.Serialize(writer, lines, xmlNamespaces);
						writer.Flush();
						accessToLog.InnerXml = stringWriter.ToString();
					}
				}
				doc.Save(webConfig);
					
				#region Configure IIS virtual site, virtual directory and application
				using (ServerManager serverManager = new ServerManager())
				{
					// Create or update virtual folder (i.e. virtual directory) and application
					Site site = serverManager.Sites[SiteComboBox.SelectedIndex];
					Microsoft.Web.Administration.Application iisApplication = site.Applications[ApplicationComboBox.Text];
					if (iisApplication == null)
						iisApplication = site.Applications.Add(ApplicationComboBox.Text, InstallFolderBox.Text);
					else
						iisApplication.VirtualDirectories["/"].PhysicalPath = InstallFolderBox.Text;

					// Make sure processmodel is 'Integrated' and runtimeVersion is 'v4.0', else show error
					string appPoolName = iisApplication.ApplicationPoolName;
					if (string.IsNullOrEmpty(appPoolName) || serverManager.ApplicationPools[appPoolName].ManagedRuntimeVersion != "v4.0" || serverManager.ApplicationPools[appPoolName].ManagedPipelineMode != ManagedPipelineMode.Integrated)
					{
						// The fixed pool name is assumed to exist. Its absence was what triggered
						// the aspnet_regiis registration earlier.
						iisApplication.ApplicationPoolName = "ASP.NET v4.0"; // Always set to '...v4.0' even if it's correctly configured already but not correctly used by the application (under Advanced Settings -> Application pool...)
						if (serverManager.ApplicationPools["ASP.NET v4.0"].ManagedRuntimeVersion != "v4.0")
						{
							TaskDialog.ShowError("'ASP.NET v4.0'-poolen har fel .NET-version", "Programpoolen 'ASP.NET v4.0' har fel .NET-version. Korrigera detta genom att i <A HREF=\"inetmgr\">IIS-hanteraren</A> ändra så att 'ASP.NET v4.0' är kopplad till .NET v4.0.", "", "Installation av Pyramid webbtjänst", "",
								(hwnd, msg, wParam, lParam, lpRefData) =>
								{
									if (msg == (uint)TaskDialog.TaskDialogNativeMethods.TaskDialogNotifications.TDN_HYPERLINK_CLICKED)
										Process.Start("inetmgr");
									return 0;
								});
							return;
						}
						else if (serverManager.ApplicationPools["ASP.NET v4.0"].ManagedPipelineMode != ManagedPipelineMode.Integrated)
						{
							TaskDialog.ShowError("'ASP.NET v4.0'-poolen har fel förvaltat pipelineläge.", "Programpoolen 'ASP.NET v4.0' har fel förvaltat pipelineläge. Korrigera detta genom att i <A HREF=\"inetmgr\">IIS-hanteraren</A> ändra så att 'ASP.NET v4.0' har pipelineläge Integrerad.", "", "Installation av Pyramid webbtjänst", "",
								(hwnd, msg, wParam, lParam, lpRefData) =>
								{
									if (msg == (uint)TaskDialog.TaskDialogNativeMethods.TaskDialogNotifications.TDN_HYPERLINK_CLICKED)
										Process.Start("inetmgr");
									return 0;
								});
							return;
						}
					}

					/* Have observed that system.webServer/httErrors needs to be configured at applicationHost-level for the virtual
					 * folder. If any of these overrides are made in web.config (even an empty "<overrides />"), even the  for 
					 * HTTP errors will no longer work. Not sure why this is. E.g.
					 * <location path="WebService" overrideMode="Allow">
					 *   <system.webServer>
					 *     <overrides />
					 *   </system.webServer>
					 * </location>
					 */
					Configuration config = serverManager.GetApplicationHostConfiguration();
					// The location path is the site name plus the application path. For example,
					// "Default Web Site" and "/pyramid" give "Default Web Site/pyramid".
					ConfigurationSection siteSection = config.GetSection("system.webServer/httpErrors", SiteComboBox.SelectedItem + ApplicationComboBox.Text);
					ConfigurationAttribute errorModeAttribute = siteSection.GetAttribute("errorMode");
					errorModeAttribute.Value = 2;
					// One commit covers the new application, the pool assignment and httpErrors.
					// The early returns above skip it, so none of those IIS changes are saved.
					serverManager.CommitChanges();
				} 
				#endregion
			}
			finally
			{
				// Restoring the cursor here also covers the early returns and any exception.
				Mouse.OverrideCursor = null;
			}

			// Show installation done and possibly open URL of installed web service
			string url = GetBaseUrl(SiteComboBox.SelectedIndex) + ApplicationComboBox.Text;
			if (TaskDialog.ShowWithCheckBox("Installationen utförd.", "Webbtjänsten installerades under adressen " + url, "Installation av Pyramid webbtjänst", "Öppna webbtjänsten i en webbläsare."))
				Process.Start(url); 

			Close();
		}

		private string GetBaseUrl(int siteIndex)
		{
			string url = "";
			using (ServerManager serverManager = new ServerManager())
			{
				Site site = serverManager.Sites[siteIndex];
				foreach (Microsoft.Web.Administration.Binding binding in site.Bindings)
				{
					string protocol = binding.Protocol.ToLower();
					if (protocol == "http" || protocol == "https")
					{
						string[] compositeBindings = binding.BindingInformation.Split(':');
						string ipAddress = compositeBindings[0];
						string portNumber = compositeBindings[1];
						string hostname = compositeBindings[2];
						if (hostname == "" && ipAddress == "*")
							hostname = "localhost";
						url = protocol + "://" + (hostname != "" ? hostname : ipAddress);
						// && binds tighter than ||, so a port is appended only when it is not the
						// default for its protocol.
						if (protocol == "http" && portNumber != "80" || protocol == "https" && portNumber != "443")
							url += ":" + portNumber;
						return url;
					}
				}
			}
			throw new Exception("Ingen http- eller https-bindning definierad för vald webbplats. Kan därför inte bestämma någon URL för webbplatsen.");
		}

		/// <summary>
		/// Read settings from Web.config into new form for easier modification
		/// </summary>
		private void GetSettings(string webConfig)
		{
			System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
			doc.XmlResolver = null;
			doc.Load(webConfig);
			System.Xml.XmlElement wtsHost = (System.Xml.XmlElement)doc.SelectSingleNode("/configuration/applicationSettings/Pyramid.Properties.Settings/setting[@name='WtsHostNameOrAddress']/value");
			System.Xml.XmlElement wtsPort = (System.Xml.XmlElement)doc.SelectSingleNode("/configuration/applicationSettings/Pyramid.Properties.Settings/setting[@name='WtsPort']/value");
			bool localHost = false;
			if (wtsHost.InnerText == "localhost")
			{
				// The upper bound skips the last item. This relies on "Extern WTS" always being
				// added after every local service in Window_Loaded.
				for (int i = 0; i < wtsComboBox.Items.Count - 1; i++) // All but the last (Extern WTS) item
				{
					string item = (string)wtsComboBox.Items[i];
					if (wtsPort.InnerText == item.Substring(item.LastIndexOf("port") + 5))
					{
						wtsComboBox.SelectedIndex = i;
						localHost = true;
						break;
					}
				}
			}
			if (!localHost)
			{
				wtsComboBox.SelectedItem = "Extern WTS";
				WtsHostBox.Text = wtsHost.InnerText;
				WtsPortBox.Text = wtsPort.InnerText;
			}

			System.Xml.XmlElement fileTransfer = (System.Xml.XmlElement)doc.SelectSingleNode("/configuration/applicationSettings/Pyramid.Properties.Settings/setting[@name='AllowFileTransfer']/value");
			activateFileTransferCheckBox.IsChecked = fileTransfer != null && fileTransfer.InnerText.ToLower() == "true";

			System.Xml.XmlElement accessToLog = (System.Xml.XmlElement)doc.SelectSingleNode("/configuration/applicationSettings/Pyramid.Properties.Settings/setting[@name='AllowAccessToLog']/value");
			// The value holds a serialized StringCollection, and each entry becomes one line in
			// the box.
			using (StringReader stringReader = new StringReader(accessToLog.InnerXml))
			{
				System.Xml.Serialization.XmlSerializer serializer = new System.Xml.Serialization.XmlSerializer(typeof(System.Collections.Specialized.StringCollection));
				accessToLogBox.Text = "";
				foreach (string item in (System.Collections.Specialized.StringCollection)serializer.Deserialize(stringReader))
					accessToLogBox.Text += item + "\r\n";
			}
		}

		private void SiteComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			using (ServerManager serverManager = new ServerManager())
			{
				Site site = serverManager.Sites[SiteComboBox.SelectedIndex];
				// The typed path is kept across a site change even when it matches no existing
				// application.
				string selectedItem = ApplicationComboBox.Text ?? (string)ApplicationComboBox.SelectedItem;
				ApplicationComboBox.Items.Clear();
				foreach (var app in site.Applications)
					ApplicationComboBox.Items.Add(app.Path);
				// If the path already exists on the new site, selecting it fills the install
				// folder from that application.
				if (ApplicationComboBox.Items.Contains(selectedItem))
					ApplicationComboBox.SelectedItem = selectedItem;
				else
					ApplicationComboBox.Text = selectedItem;
			}
		}

		private void ApplicationComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			string path = (string)ApplicationComboBox.SelectedItem;
			// SelectedItem is null for a typed path that is not in the list. Clearing the folder
			// keeps a previous application's path from being reused.
			if (path == null)
			{
				InstallFolderBox.Text = "";
				return;
			}

			using (ServerManager serverManager = new ServerManager())
			{
				Site site = serverManager.Sites[SiteComboBox.SelectedIndex];
				string physicalPath = site.Applications[path].VirtualDirectories["/"].PhysicalPath;
				InstallFolderBox.Text = physicalPath;
			}
		}

		private void InstallFolderBox_TextChanged(object sender, TextChangedEventArgs e)
		{
			string webConfig = Path.Combine(Environment.ExpandEnvironmentVariables(InstallFolderBox.Text), "Web.config");
			// GetSettings runs on every edit, but only when the folder holds a Web.config. Windows
			// paths are case-insensitive, so "Web.config" and "web.config" are the same file.
			if (File.Exists(webConfig))
				GetSettings(webConfig);
		}
		#endregion
	}
}
