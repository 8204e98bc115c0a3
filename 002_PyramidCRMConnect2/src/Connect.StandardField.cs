using System;
using Extensibility;
using System.Xml;
using System.Runtime.ExceptionServices;
using System.Linq;
using System.Windows;
using System.Text;
using IWin32Window = System.Windows.Forms.IWin32Window;
using Forms = System.Windows.Forms;

namespace PyramidCRMConnect2
{
    //
    // Main class, that holds all code 
    //
    public partial class Connect : IDTExtensibility2, Microsoft.Office.Core.IRibbonExtensibility
    {
        //
        // Metod som anropas när användaren vill ett fält specifikt för general administration i Word eller Excel
        //
        [HandleProcessCorruptedStateExceptions, System.Security.SecurityCritical]  // för att kunna fånga i catch
        public void InsertStandardFieldCallback(Microsoft.Office.Core.IRibbonControl control, string selectedId, int selectedIndex)
        {
            try
            {
                // Hämta ut XML för word
                var xmlDocument = new XmlDocument();
                xmlDocument.LoadXml(Resources.GetXml("WordOrExcel"));

                // Skapa en namespace manager som du kan använda för att söka i XML-dokumentet
                var xmlNamespaceManager = new XmlNamespaceManager(xmlDocument.NameTable);
                xmlNamespaceManager.AddNamespace("ui", xmlDocument.DocumentElement.NamespaceURI);

                // Använd XML-pekaren för att läsa ned Code-parametern för xml-noden för kontrollelementet som skickade requesten.
                var node = (XmlElement) xmlDocument.SelectSingleNode("/ui:customUI/ui:ribbon/ui:tabs/ui:tab[@id='PyramidTab']/ui:group[@id='InsertStandardField']/ui:gallery[@id='" + control.Id + "']/ui:item[@id='" + selectedId + "']", xmlNamespaceManager);
                // The label is the item label followed by the gallery's resource string in
                // parentheses. A missing item leaves node null and throws.
                string label = node.Attributes["label"].Value + "(" + Resources.GetString(control.Id) + ")";

                // The host is picked by a case-insensitive substring of the application name.
                if (Application.Name.ToLower().Contains("word"))
                {  
                    WordInsertField(control.Context, selectedId, label);
                }
                else
                if (Application.Name.ToLower().Contains("excel"))
                {
                    // Excel names take "D_" plus the item id without its first character; an id
                    // "X123" gives "D_123". An empty id throws here and goes to the dialog.
                    ExcelInsertField("D_" + selectedId.Substring(1), label);
                }
                else
                {
                    throw new Exception("Okänt applikationsnamn: " + Application.Name);
                }
            } catch (Exception ex)
            {
                // Every failure, including corrupted-state exceptions allowed by the attribute,
                // ends in a dialog instead of reaching Office.
                TaskDialog.Show("Ett fel inträffade.", ex, pyramid);
            }
            finally
            {
                // Tvinga garbage collectorn att rensa upp objekten med .NET objekt som skapats under denna session i ändamål för att divers överföringar till Excel och Word
                GC.Collect();
                // The second Collect reclaims objects whose finalizers just ran, releasing COM
                // references they held to Word or Excel.
                GC.WaitForPendingFinalizers();
                GC.Collect();
            }
        }
    }
}
