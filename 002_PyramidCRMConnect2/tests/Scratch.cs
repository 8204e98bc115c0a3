using System;
using System.IO;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using Xunit;

// Standard output is taken over while a test runs, and the registry is shared: one test at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace PyramidCRMConnect2.Tests
{
    /// <summary>What the program writes to standard output: the dialogs and the CRM server print there.</summary>
    static class Output
    {
        [DllImport("libc")] static extern int dup(int fd);
        [DllImport("libc")] static extern int dup2(int fd, int fd2);
        [DllImport("libc")] static extern int close(int fd);
        [DllImport("libc")] static extern int fflush(IntPtr stream);

        public static string Of(Action action)
        {
            string file = Path.GetTempFileName();
            Console.Out.Flush();
            fflush(IntPtr.Zero);
            int saved = dup(1);
            using (var stream = new FileStream(file, FileMode.Open, FileAccess.Write))
            {
                dup2(stream.SafeFileHandle.DangerousGetHandle().ToInt32(), 1);
                try { action(); }
                finally
                {
                    Console.Out.Flush();
                    fflush(IntPtr.Zero);
                    dup2(saved, 1);
                    close(saved);
                }
            }
            return File.ReadAllText(file);
        }
    }

    /// <summary>
    /// A fresh Pyramid folder, registered as the installation does, and the user's settings
    /// cleared; the registry is the scratch one of the test run settings.
    /// </summary>
    public abstract class Scratch
    {
        protected const string InProcServer32 = @"HKEY_CLASSES_ROOT\CLSID\{92681D91-A75E-4ECC-B06C-19E01FC36C30}\InProcServer32";
        protected readonly string PyramidFolder = Path.Combine(Path.GetTempPath(), "pyramid-" + Guid.NewGuid().ToString("N"));
        protected static readonly string AddInDll = typeof(Connect).Assembly.Location;

        protected Scratch()
        {
            Directory.CreateDirectory(PyramidFolder);
            Registry.SetValue(InProcServer32, "PyramidFolder", PyramidFolder);
            Registry.CurrentUser.DeleteSubKeyTree(@"Software\Fenbezo", false);
            Resources.Culture = new System.Globalization.CultureInfo("sv");
            Directory.SetCurrentDirectory(PyramidFolder);
        }
    }
}
