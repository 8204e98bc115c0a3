/*
 * Checks the Configuration class the installer uses: that what AdminInstall and UserInstall write
 * is read back by Configuration.Current, that the registry keys Office and the add-in read are set
 * or removed, and that admin settings survive a round trip through a command line.
 * WindowsArguments splits a command line by the Windows rules, so the ToArguments and
 * FromArguments test sees the same arguments a started process would get.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using Microsoft.Win32;
using Xunit;

namespace PyramidCRMConnect2.Tests
{
    /// <summary>The installer's configuration, with the add-in reading what it wrote.</summary>
    public class InstallationTests : Scratch
    {
        /// <summary>
        /// A new GUID gives each test instance its own install folder, so no test finds files left
        /// by another.
        /// </summary>
        readonly string installFolder = Path.Combine(Path.GetTempPath(), "install-" + Guid.NewGuid().ToString("N"));

        [Fact]
        public void AdminInstallIsReadBackAndReadByTheAddIn()
        {
            // CopyFiles is true, so the add-in dll is expected in installFolder, which the update
            // check below relies on.
            new Configuration { PyramidFolder = PyramidFolder, InstallFolder = installFolder, CopyFiles = true }.AdminInstall();

            Configuration current = Configuration.Current();
            Assert.Equal(PyramidFolder, current.PyramidFolder);
            Assert.Equal(installFolder, current.InstallFolder);
            Assert.True(current.CopyFiles);
            // The ProgId's CLSID key must hold the add-in's fixed class id, and InProcServer32
            // must name the Connect class.
            Assert.Equal("{92681D91-A75E-4ECC-B06C-19E01FC36C30}", Registry.GetValue(@"HKEY_CLASSES_ROOT\PyramidCRMConnect2.Connect\CLSID", "", null));
            Assert.Equal("PyramidCRMConnect2.Connect", Registry.GetValue(InProcServer32, "Class", null));

            // The add-in's Connect finds its Pyramid folder, and its update manager the folder new versions come from.
            string output = Output.Of(() => ((dynamic)new Connect()).InfoCallback(null));
            Assert.Contains("Pyramid-mapp: " + PyramidFolder, output);
            string installed = Path.Combine(installFolder, "PyramidCRMConnect2.dll");
            // Backdating the copied dll gives the update manager an outdated file; the test
            // expects TryToUpdateSingleFile to succeed and exactly one file with the OLD_ prefix
            // to remain.
            File.SetLastWriteTime(installed, new DateTime(2000, 1, 1));
            var updateManager = new UpdateManager { InstallFolder = installFolder };
            Assert.True(updateManager.TryToUpdateSingleFile("PyramidCRMConnect2.dll", "PyramidCRMConnect2.dll"));
            Assert.Single(Directory.GetFiles(installFolder, "OLD_*"));
        }

        [Fact]
        public void UserInstallRegistersTheAddInInTheProgramsItIsUsedIn()
        {
            // With Excel in use, its add-in key must have LoadBehavior 3.
            new Configuration { UseInOutlook = true, UseInWord = false, UseInExcel = true, ModifyQat = true }.UserInstall();
            Configuration current = Configuration.Current();
            Assert.True(current.UseInOutlook && !current.UseInWord && current.UseInExcel && current.ModifyQat);
            Assert.Equal(3, Registry.GetValue(@"HKEY_CURRENT_USER\Software\Microsoft\Office\Excel\Addins\PyramidCRMConnect2.Connect", "LoadBehavior", null));

            // The second install turns Outlook off, so its add-in key must be removed, not only
            // disabled; ModifyQat is passed true again but is expected back as false with this set
            // of programs.
            new Configuration { UseInOutlook = false, UseInWord = true, UseInExcel = false, ModifyQat = true }.UserInstall();
            current = Configuration.Current();
            Assert.True(!current.UseInOutlook && current.UseInWord && !current.UseInExcel && !current.ModifyQat);
            Assert.Null(Registry.CurrentUser.OpenSubKey(@"Software\Microsoft\Office\Outlook\Addins\PyramidCRMConnect2.Connect"));
        }

        // A normal installation by one user (as InstallWindow does it), then /standarduser by another
        // user, who has the add-in in no program yet.
        [Fact]
        public void StandardUserGetsTheProgramsOfTheNormalInstallation()
        {
            var normal = new Configuration { UseInOutlook = true, UseInWord = true, UseInExcel = false, PyramidFolder = PyramidFolder, CopyFiles = false };
            normal.AdminInstall();
            normal.UserInstall();
            // Deleting the current user's Office key leaves a user who has the add-in in no
            // program, as a second user would be.
            Registry.CurrentUser.DeleteSubKeyTree(@"Software\Microsoft\Office", false);

            // ForStandardUser must bring back Outlook and Word from the normal installation
            // although the user's own Office keys are gone.
            Configuration.ForStandardUser().UserInstall();

            Configuration current = Configuration.Current();
            Assert.True(current.UseInOutlook && current.UseInWord && !current.UseInExcel);
        }

        [Fact]
        public void AdminArgumentsKeepFoldersEndingInABackslash()
        {
            // Trailing backslashes are the hard case: before a closing quote they would escape it,
            // so ToArguments must write these folders in a form FromArguments reads back
            // unchanged.
            var configuration = new Configuration { PyramidFolder = @"\\server\pyramid\", InstallFolder = @"C:\", CopyFiles = true, UseInWord = true };

            Configuration admin = Configuration.FromArguments(WindowsArguments(configuration.ToArguments()));

            Assert.Equal(@"\\server\pyramid\", admin.PyramidFolder);
            Assert.Equal(@"C:\", admin.InstallFolder);
            Assert.True(admin.CopyFiles && admin.UseInWord && !admin.UseInOutlook);
        }

        /// <summary>A command line split into arguments by Windows' rules (CommandLineToArgvW).</summary>
        static List<string> WindowsArguments(string line)
        {
            var arguments = new List<string>();
            var argument = new StringBuilder();
            // quoted is true between an opening and a closing quote; started tells an empty quoted
            // argument, written as two quotes, from no argument at all.
            bool quoted = false, started = false;
            for (int i = 0; i < line.Length; i++)
            {
                int backslashes = 0;
                // A run of backslashes is counted first, because its meaning depends on whether a
                // quote follows it.
                while (i < line.Length && line[i] == '\\') { backslashes++; i++; }
                if (i < line.Length && line[i] == '"')
                {
                    // 2n backslashes and a quote are n backslashes and a quote mark; 2n+1, n and a quote.
                    argument.Append('\\', backslashes / 2);
                    // Worked example: the text "C:\\" gives C: inside quotes, then two backslashes
                    // and a quote give one backslash and end the quoting, so the argument is C:\.
                    if (backslashes % 2 == 1) argument.Append('"'); else quoted = !quoted;
                    started = true;
                    // continue skips the quote itself; the loop's i++ moves past it.
                    continue;
                }
                // Backslashes not followed by a quote are kept as they are, so \\server stays
                // \\server.
                argument.Append('\\', backslashes);
                started |= backslashes > 0;
                // The backslash run reached the end of the line, so there is no character left to
                // handle.
                if (i == line.Length) break;
                // An unquoted space ends the argument; a run of spaces adds no empty arguments,
                // because started is false after the first.
                if (line[i] == ' ' && !quoted)
                {
                    if (started) arguments.Add(argument.ToString());
                    argument.Clear();
                    started = false;
                }
                else
                {
                    argument.Append(line[i]);
                    started = true;
                }
            }
            // The last argument has no space after it and is added here, even if it was only an
            // empty quoted pair.
            if (started) arguments.Add(argument.ToString());
            return arguments;
        }
    }
}
