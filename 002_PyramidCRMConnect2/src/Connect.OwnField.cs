/*
 * Inserts a user-defined field into the active Word or Excel document from a ribbon button. The
 * callback reads the text and data number held in the fields below, checks the number, and calls
 * the host-specific insert routine. Each new text or number is then added to a history list, and
 * the matching ribbon control is invalidated so it can show the new entry.
 */
using Outlook = Microsoft.Office.Interop.Outlook;
using Office = Microsoft.Office.Core;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Mail;
using System.Runtime.ExceptionServices;
using System.Security;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Threading;

namespace PyramidCRMConnect2
{
    public partial class Connect : Extensibility.IDTExtensibility2, Office.IRibbonExtensibility
    {
        /// <summary>
        /// These attributes let the catch block below receive corrupted-state exceptions that
        /// interop calls can raise, which .NET would otherwise not deliver to managed handlers.
        /// </summary>
        [SecurityCritical, HandleProcessCorruptedStateExceptions]
        public void InsertOwnFieldCallback(Office.IRibbonControl control)
        {
            try
            {
                string dataNbr = ownFieldCurrentDataNbr;
                if(dataNbr == "")
                {
                    TaskDialog.Show("Ange ett datanummer.", "", "");
                    return;
                }
                // Only one leading character is removed. "D123" becomes "123", "#45" becomes "45",
                // and "DD1" becomes "D1", which the digit check then rejects.
                if(dataNbr.StartsWith("D") || dataNbr.StartsWith("#"))
                    dataNbr = dataNbr.Substring(1);

                if(dataNbr == "")
                {
                    TaskDialog.Show("Inte giltigt datanummer.", ownFieldCurrentDataNbr + " är inte ett giltigt datanummer.", "");
                    return;
                }

                // Any non-digit, including a space, rejects the whole input.
                foreach(char c in dataNbr)
                {
                    if(!Char.IsDigit(c))
                    {
                        TaskDialog.Show("Inte giltigt datanummer.", ownFieldCurrentDataNbr + " är inte ett giltigt datanummer.", "");
                        return;
                    }
                }

                // The host is matched by a case-insensitive substring of its name. For 123, Word
                // receives "D123" and Excel receives "D_123". Any other host throws, which the
                // catch reports.
                if(Application.Name.ToLower().Contains("word"))
                    WordInsertField(control.Context, "D" + dataNbr, ownFieldCurrentText);
                else if(Application.Name.ToLower().Contains("excel"))
                    ExcelInsertField("D_" + dataNbr, ownFieldCurrentText);
                else
                    throw new Exception("Okänt applikationsnamn: " + Application.Name);


                if(!ownFieldTexts.Contains(ownFieldCurrentText))
                {
                    ownFieldTexts.Add(ownFieldCurrentText);
                    ribbon.InvalidateControl("FieldText");
                }

                // The number is stored as typed, so "#45" and "D45" become separate entries.
                if(!ownFieldDataNbrs.Contains(ownFieldCurrentDataNbr))
                {
                    ownFieldDataNbrs.Add(ownFieldCurrentDataNbr);
                    ribbon.InvalidateControl("FieldDataNbr");
                }
            }
            catch(Exception ex)
            {
                TaskDialog.Show("Ett fel inträffade.", ex);
            }
            finally
            {
                // Collecting again after finalizers run also reclaims objects that those
                // finalizers released.
                GC.Collect();
                GC.WaitForPendingFinalizers();
                GC.Collect();
            }
        }

        private List<Outlook.Items> subscribedSentMailFolderItems = new List<Outlook.Items>();
        private string ownFieldCurrentText = "Eget fält";
        /// <summary>
        /// An empty value means no number has been entered yet, and the callback rejects it.
        /// </summary>
        private string ownFieldCurrentDataNbr = "";
        private List<string> ownFieldTexts = new List<string>();
        private List<string> ownFieldDataNbrs = new List<string>();

        public Connect()
        {
        }
    }
}
