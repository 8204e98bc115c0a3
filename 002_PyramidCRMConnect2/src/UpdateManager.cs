/*
 * Replaces an installed file with a newer copy taken from an update folder, which is read from a
 * value under this add-in's CLSID InProcServer32 registry key. The old file is first renamed to an
 * OLD_ name in the install folder so it can be restored if the copy fails. TryToRemoveOldTmpFiles
 * later deletes those OLD_ leftovers. InstallFolder must be set before either method is called.
 */
using Microsoft.Win32;
using System;
using System.IO;

namespace PyramidCRMConnect2
{
    class UpdateManager
    {
        public string InstallFolder;

        private string updateFolder;

        public UpdateManager()
        {
            string clsidKey = "HKEY_CLASSES_ROOT\\CLSID\\" +
                    typeof(Connect).GUID.ToString("B") + "\\InProcServer32";

            // GetValue returns "" when the value is missing and null when the key is missing; the
            // update check treats both as "no update folder".
            this.updateFolder = (string)Registry.GetValue(clsidKey, "UpdateFolder", "");

        }

        public bool TryToUpdateSingleFile(string installFilename, string updateFilename)
        {
            //kolla UpdateFolder
            if (string.IsNullOrEmpty(updateFolder) || !Directory.Exists(updateFolder))
                return false;

            string installedFile = Path.Combine(InstallFolder, installFilename);
            string newVersionFile = Path.Combine(updateFolder, updateFilename);

            // A missing file reports a last-write time of 1601, so a missing installed file is
            // always replaced, while a missing update file never triggers an update.
            if (File.GetLastWriteTime(installedFile) >= File.GetLastWriteTime(newVersionFile))
                return false;

            string oldVersionFile = Path.Combine(InstallFolder, "OLD_" + Path.GetRandomFileName());

            try
            {
                // A failed rename is ignored: the copy below then fails because File.Copy won't
                // overwrite an existing file, and the method returns false.
                System.IO.File.Move(installedFile, oldVersionFile);
            }
            catch (Exception)
            { 
            }

            try
            {
                System.IO.File.Copy(newVersionFile, installedFile);
            }
            catch (Exception)
            {
                try
                {
                    // Puts the renamed original back so the install folder still has a working
                    // file after a failed copy.
                    System.IO.File.Move(oldVersionFile, installedFile);
                }
                catch (Exception)
                {}
                return false;
            }

            return true;
        }

        public void TryToRemoveOldTmpFiles()
        {
            try
            {
                // Deletions fail one by one, so a locked OLD_ file stays in place for a later
                // call.
                string[] tmpFiles = Directory.GetFiles(InstallFolder, "OLD_*.*");
                foreach (string fn in tmpFiles)
                {
                    try
                    {
                        File.Delete(fn);
                    }
                    catch (Exception)
                    {}
                }
            }
            catch (Exception)
            {}
        }


    }
}
