using System;
using System.IO;
using Microsoft.Win32;
using Xunit;

namespace PyramidCRMConnect2.Tests
{
    /// <summary>The installer's configuration, with the add-in reading what it wrote.</summary>
    public class InstallationTests : Scratch
    {
        readonly string installFolder = Path.Combine(Path.GetTempPath(), "install-" + Guid.NewGuid().ToString("N"));

        [Fact]
        public void AdminInstallIsReadBackAndReadByTheAddIn()
        {
            new Configuration { PyramidFolder = PyramidFolder, InstallFolder = installFolder, CopyFiles = true }.AdminInstall();

            Configuration current = Configuration.Current();
            Assert.Equal(PyramidFolder, current.PyramidFolder);
            Assert.Equal(installFolder, current.InstallFolder);
            Assert.True(current.CopyFiles);
            Assert.Equal("{92681D91-A75E-4ECC-B06C-19E01FC36C30}", Registry.GetValue(@"HKEY_CLASSES_ROOT\PyramidCRMConnect2.Connect\CLSID", "", null));
            Assert.Equal("PyramidCRMConnect2.Connect", Registry.GetValue(InProcServer32, "Class", null));

            // The add-in's Connect finds its Pyramid folder, and its update manager the folder new versions come from.
            string output = Output.Of(() => ((dynamic)new Connect()).InfoCallback(null));
            Assert.Contains("Pyramid-mapp: " + PyramidFolder, output);
            string installed = Path.Combine(installFolder, "PyramidCRMConnect2.dll");
            File.SetLastWriteTime(installed, new DateTime(2000, 1, 1));
            var updateManager = new UpdateManager { InstallFolder = installFolder };
            Assert.True(updateManager.TryToUpdateSingleFile("PyramidCRMConnect2.dll", "PyramidCRMConnect2.dll"));
            Assert.Single(Directory.GetFiles(installFolder, "OLD_*"));
        }

        [Fact]
        public void UserInstallRegistersTheAddInInTheProgramsItIsUsedIn()
        {
            new Configuration { UseInOutlook = true, UseInWord = false, UseInExcel = true, ModifyQat = true }.UserInstall();
            Configuration current = Configuration.Current();
            Assert.True(current.UseInOutlook && !current.UseInWord && current.UseInExcel && current.ModifyQat);
            Assert.Equal(3, Registry.GetValue(@"HKEY_CURRENT_USER\Software\Microsoft\Office\Excel\Addins\PyramidCRMConnect2.Connect", "LoadBehavior", null));

            new Configuration { UseInOutlook = false, UseInWord = true, UseInExcel = false, ModifyQat = true }.UserInstall();
            current = Configuration.Current();
            Assert.True(!current.UseInOutlook && current.UseInWord && !current.UseInExcel && !current.ModifyQat);
            Assert.Null(Registry.CurrentUser.OpenSubKey(@"Software\Microsoft\Office\Outlook\Addins\PyramidCRMConnect2.Connect"));
        }
    }
}
