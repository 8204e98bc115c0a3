/*
 * Ribbon callback that, once the user is logged in, hands the active Word document or Excel
 * workbook's file path to pyramid.CopyDocNoReference. An unsaved or never-saved file first gets a
 * save dialog, and cancelling it stops the copy. Any exception is shown in a task dialog.
 */
using System;
using System.IO;

namespace PyramidCRMConnect2;

public partial class Connect : Extensibility.IDTExtensibility2, Microsoft.Office.Core.IRibbonExtensibility
{
    [System.Security.SecurityCritical]
    [System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
    public void CopyFromWordOrExcelCallback(Microsoft.Office.Core.IRibbonControl control)
    {
        try
        {
            if (MakeSureIsLoggedIn())
            {
                if (Application.Name.ToLower().Contains("word"))
                {
                    var doc = control.Context.Document;
                    // An empty Path means the document has never been written to disk, so there is
                    // no file to copy yet.
                    if (!doc.Saved || doc.Path == "")
                    {
                        var dialog = Application.Dialogs.Item(84);
                        // Any result other than -1 ends the callback without copying.
                        if (dialog.Show() != -1) return;
                    }
                    // Read after the dialog so that a newly chosen location and name are used.
                    string path = Path.Combine(doc.Path, doc.Name);
                    pyramid.CopyDocNoReference(GetActiveWindow(), path);
                }
                else if (Application.Name.ToLower().Contains("excel"))
                {
                    var workbook = Application.ActiveWorkbook;

                    var prevCulture = System.Threading.Thread.CurrentThread.CurrentCulture;
                    int langSetting = Application.LanguageSettings.LanguageID[(int)Microsoft.Office.Core.MsoAppLanguageID.msoLanguageIDInstall];
                    // The Office install language becomes the thread culture only while the save
                    // dialog runs.
                    System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo(langSetting);
                    try
                    {
                        if (!workbook.Saved || workbook.Path == "")
                        {
                            var dialog = Application.Dialogs[5];
                            if (!dialog.Show()) return;
                        }
                    }
                    finally
                    {
                        // Runs even when the early return is taken, so the caller's culture is
                        // never left changed.
                        System.Threading.Thread.CurrentThread.CurrentCulture = prevCulture;
                    }

                    pyramid.CopyDocNoReference(GetActiveWindow(), workbook.FullName);
                }
                else
                    throw new Exception("Okänt applikationsnamn: " + Application.Name);
            }
        }
        catch (Exception ex)
        {
            TaskDialog.Show("Ett fel inträffade.", ex, pyramid);
        }
        finally
        {
            GC.Collect();
            // Waiting for finalizers between the two collections lets the second pass reclaim
            // objects that finalizers released.
            GC.WaitForPendingFinalizers();
            GC.Collect();
        }
    }
}
