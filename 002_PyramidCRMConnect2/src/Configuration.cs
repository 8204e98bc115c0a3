using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Xml.Linq;

namespace PyramidCRMConnect2
{
    /// <summary>
    /// What the installation does and what it did. The administrator's part registers the add-in's
    /// COM class (Connect) with the values the add-in reads; the user's part registers the add-in in
    /// Outlook, Word and Excel and puts its buttons on Outlook's quick access toolbar.
    /// </summary>
    public class Configuration
    {
        private const string Clsid = "{92681D91-A75E-4ECC-B06C-19E01FC36C30}";
        private const string ProgId = "PyramidCRMConnect2.Connect";
        private const string ServerKey = @"CLSID\" + Clsid + @"\InprocServer32";
        private const string AddInFile = "PyramidCRMConnect2.dll";
        private static readonly string[] OfficePrograms = { "Outlook", "Word", "Excel" };
        private static readonly string[] QatButtons = { "Login", "CopyToPyramid", "Calendar", "NewActivity", "SearchContact", "ContactCentral", "CustomerCentral" };
        private static readonly XNamespace Mso = "http://schemas.microsoft.com/office/2009/07/customui";

        private string installFolder;

        public bool UseInOutlook { get; set; }
        public bool UseInWord { get; set; }
        public bool UseInExcel { get; set; }
        public bool ModifyQat { get; set; }
        public string PyramidFolder { get; set; }
        public bool CopyFiles { get; set; }

        /// <summary>
        /// Registers the COM class for the current user only (HKCU\Software\Classes) instead of for
        /// the machine.
        /// </summary>
        public bool ForCurrentUserOnly { get; set; }

        public string InstallFolder
        {
            get { return installFolder ?? DefaultInstallFolder(); }
            set { installFolder = value; }
        }

        /// <summary>
        /// The folder the installer runs from: &lt;Pyramid folder&gt;\addins\PyramidCRMConnect.
        /// </summary>
        public static string RunFolder()
        {
            return Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
        }

        public static string AssumedPyramidFolder()
        {
            return Path.GetFullPath(Path.Combine(RunFolder(), "..", ".."));
        }

        public static string DefaultInstallFolder()
        {
            return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "Fenbezo", "PyramidCRMConnect2");
        }

        private static string QatFile
        {
            get { return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Microsoft", "Office", "olkexplorer.officeUI"); }
        }

        private static string OfficeAddInKey(string program)
        {
            return @"Software\Microsoft\Office\" + program + @"\Addins\" + ProgId;
        }

        /// <summary>
        /// What is installed: read back from the COM registration and the user's Office settings.
        /// </summary>
        public static Configuration Current()
        {
            var configuration = new Configuration();
            using (RegistryKey server = Registry.ClassesRoot.OpenSubKey(ServerKey))
            {
                if (server != null)
                {
                    configuration.PyramidFolder = (string)server.GetValue("PyramidFolder", "");
                    string codeBase = (string)server.GetValue("CodeBase", null);
                    if (codeBase != null) configuration.InstallFolder = Path.GetDirectoryName(new Uri(codeBase).LocalPath);
                    configuration.CopyFiles = (string)server.GetValue("UpdateFolder", "") != "";
                }
            }
            configuration.UseInOutlook = IsUsedIn("Outlook");
            configuration.UseInWord = IsUsedIn("Word");
            configuration.UseInExcel = IsUsedIn("Excel");
            configuration.ModifyQat = File.Exists(QatFile) && XDocument.Load(QatFile).Descendants(Mso + "control").Any(IsOurs);
            return configuration;
        }

        /// <summary>
        /// What /standarduser installs: the user's own configuration, or for a user who has the add-in
        /// in no program, the choices that the normal installation left under the COM registration.
        /// </summary>
        public static Configuration ForStandardUser()
        {
            var configuration = Current();
            if (configuration.UseInOutlook || configuration.UseInWord || configuration.UseInExcel) return configuration;
            using (RegistryKey server = Registry.ClassesRoot.OpenSubKey(ServerKey))
            {
                if (server != null)
                {
                    configuration.UseInOutlook = Convert.ToBoolean(server.GetValue("UseInOutlook", false));
                    configuration.UseInWord = Convert.ToBoolean(server.GetValue("UseInWord", false));
                    configuration.UseInExcel = Convert.ToBoolean(server.GetValue("UseInExcel", false));
                    configuration.ModifyQat = Convert.ToBoolean(server.GetValue("ModifyQat", false));
                }
            }
            return configuration;
        }

        private static bool IsUsedIn(string program)
        {
            using (RegistryKey addIn = Registry.CurrentUser.OpenSubKey(OfficeAddInKey(program)))
                return addIn != null && Convert.ToInt32(addIn.GetValue("LoadBehavior", 0)) == 3;
        }

        private static bool IsOurs(XElement control)
        {
            string idQ = (string)control.Attribute("idQ") ?? "";
            return idQ.Contains(":") && control.GetNamespaceOfPrefix(idQ.Split(':')[0]) == ProgId;
        }

        /// <summary>
        /// The administrator's part: copies the add-in's files to the install folder when CopyFiles
        /// is set, and registers Connect's COM class, in process through the .NET runtime, with the
        /// Pyramid folder and the update folder that the add-in reads under InprocServer32, and the
        /// choices that /standarduser reads there.
        /// </summary>
        public void AdminInstall()
        {
            string runFolder = RunFolder();
            string folder = CopyFiles ? InstallFolder : runFolder;
            if (CopyFiles)
            {
                Directory.CreateDirectory(folder);
                foreach (string file in Directory.GetFiles(runFolder).Where(f => !Path.GetFileName(f).StartsWith("PyramidCRMConnect2.exe")))
                    File.Copy(file, Path.Combine(folder, Path.GetFileName(file)), true);
            }
            string addIn = Path.Combine(folder, AddInFile);
            string assembly = AssemblyName.GetAssemblyName(addIn).FullName;

            using (RegistryKey classes = ForCurrentUserOnly ? Registry.CurrentUser.CreateSubKey(@"Software\Classes") : Registry.ClassesRoot)
            {
                using (RegistryKey progId = classes.CreateSubKey(ProgId))
                {
                    progId.SetValue("", ProgId);
                    using (RegistryKey clsid = progId.CreateSubKey("CLSID")) clsid.SetValue("", Clsid);
                }
                using (RegistryKey clsid = classes.CreateSubKey(@"CLSID\" + Clsid))
                {
                    clsid.SetValue("", ProgId);
                    using (RegistryKey progId = clsid.CreateSubKey("ProgId")) progId.SetValue("", ProgId);
                    clsid.CreateSubKey(@"Implemented Categories\{62C8FE65-4EBB-45E7-B440-6E39B2CDBF29}").Close();
                    using (RegistryKey server = clsid.CreateSubKey("InprocServer32"))
                    {
                        server.SetValue("", "mscoree.dll");
                        server.SetValue("ThreadingModel", "Both");
                        server.SetValue("Class", ProgId);
                        server.SetValue("Assembly", assembly);
                        server.SetValue("RuntimeVersion", "v4.0.30319");
                        server.SetValue("CodeBase", new Uri(addIn).AbsoluteUri);
                        server.SetValue("PyramidFolder", PyramidFolder);
                        // New versions are put where the installer ran; files used in place are not updated.
                        server.SetValue("UpdateFolder", CopyFiles ? runFolder : "");
                        server.SetValue("UseInOutlook", UseInOutlook.ToString());
                        server.SetValue("UseInWord", UseInWord.ToString());
                        server.SetValue("UseInExcel", UseInExcel.ToString());
                        server.SetValue("ModifyQat", ModifyQat.ToString());
                    }
                }
            }
        }

        /// <summary>
        /// The user's part: the add-in is registered, loading at start-up, in each Office program it
        /// is used in and removed from the others; ModifyQat puts its buttons on Outlook's quick
        /// access toolbar.
        /// </summary>
        public void UserInstall()
        {
            foreach (string program in OfficePrograms)
            {
                bool use = program == "Outlook" ? UseInOutlook : program == "Word" ? UseInWord : UseInExcel;
                if (!use)
                {
                    Registry.CurrentUser.DeleteSubKeyTree(OfficeAddInKey(program), false);
                    continue;
                }
                using (RegistryKey addIn = Registry.CurrentUser.CreateSubKey(OfficeAddInKey(program)))
                {
                    addIn.SetValue("FriendlyName", "Pyramid CRM Connect 2");
                    addIn.SetValue("Description", "Pyramid CRM Connect 2");
                    addIn.SetValue("LoadBehavior", 3, RegistryValueKind.DWord);
                }
            }
            ChangeQat(UseInOutlook && ModifyQat);
        }

        private static void ChangeQat(bool add)
        {
            XDocument qat = File.Exists(QatFile) ? XDocument.Load(QatFile)
                : new XDocument(new XElement(Mso + "customUI", new XAttribute(XNamespace.Xmlns + "mso", Mso.NamespaceName)));
            XElement controls = qat.Root.Element(Mso + "ribbon")?.Element(Mso + "qat")?.Element(Mso + "sharedControls");
            if (controls == null)
            {
                controls = new XElement(Mso + "sharedControls");
                qat.Root.Add(new XElement(Mso + "ribbon", new XElement(Mso + "qat", controls)));
            }
            controls.Elements(Mso + "control").Where(IsOurs).Remove();
            if (add)
            {
                qat.Root.SetAttributeValue(XNamespace.Xmlns + "pyramid", ProgId);
                foreach (string button in QatButtons)
                    controls.Add(new XElement(Mso + "control", new XAttribute("idQ", "pyramid:" + button), new XAttribute("visible", "true")));
            }
            Directory.CreateDirectory(Path.GetDirectoryName(QatFile));
            qat.Save(QatFile);
        }

        /// <summary>
        /// The administrator's part on the command line of an elevated installer, and back. Windows
        /// reads backslashes before a quote as escaping it, so those that end a folder are doubled.
        /// </summary>
        public string ToArguments()
        {
            return Quoted("/pyramid=" + PyramidFolder) + " " + Quoted("/install=" + InstallFolder) + " /copy=" + CopyFiles
                + " /outlook=" + UseInOutlook + " /word=" + UseInWord + " /excel=" + UseInExcel + " /qat=" + ModifyQat;
        }

        private static string Quoted(string argument)
        {
            return "\"" + Regex.Replace(argument, @"\\+$", m => m.Value + m.Value) + "\"";
        }

        public static Configuration FromArguments(IEnumerable<string> arguments)
        {
            var values = arguments.Select(a => a.Split(new[] { '=' }, 2)).ToDictionary(a => a[0], a => a[1]);
            return new Configuration
            {
                PyramidFolder = values["/pyramid"],
                InstallFolder = values["/install"],
                CopyFiles = bool.Parse(values["/copy"]),
                UseInOutlook = bool.Parse(values["/outlook"]),
                UseInWord = bool.Parse(values["/word"]),
                UseInExcel = bool.Parse(values["/excel"]),
                ModifyQat = bool.Parse(values["/qat"])
            };
        }
    }
}
