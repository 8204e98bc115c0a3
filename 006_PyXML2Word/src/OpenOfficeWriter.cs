/*
 * Connects a .NET program to an installed OpenOffice.org through the UNO bridge, then fills a
 * Writer document from data the caller supplies and saves it. InitiateComponentLoader must run
 * first: it finds the install path in the registry, updates the UNO_PATH and PATH environment
 * variables, bootstraps UNO and creates the Desktop loader. LoadDocument then opens a file and
 * stores the document, text, cursor, controller and frame references that the later calls depend
 * on. AddFieldsToWrkTables reads the Input fields' hints to map them onto head, foot and table
 * data, writes text or images into fields and cells, and expands one table into item rows.
 * SaveDocument writes the result, using a Word filter for .doc names.
 */
using System;
using System.Diagnostics;
using System.Collections;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;

using uno;
using unoidl.com.sun.star.beans;
using unoidl.com.sun.star.frame;
using unoidl.com.sun.star.text;
using unoidl.com.sun.star.container;
using unoidl.com.sun.star.lang;
using unoidl.com.sun.star.table;
using unoidl.com.sun.star.uno;
using unoidl.com.sun.star.ucb;
using unoidl.com.sun.star.view;
using unoidl.com.sun.star.io;
using unoidl.com.sun.star.style;
using unoidl.com.sun.star.util;

namespace PyXML2Word
{
    /// <summary>
    /// Represents the static methods to manage OpenOffice.
    /// </summary>
    public class OpenOfficeWriter
    {
        /// <summary>
        /// Registry fragments and variable names used by SetEnvironmentVariables; the base
        /// directory is chosen by process bitness and joined with these install keys.
        /// </summary>
        private const string OO_PATH_SUFFIX = "bin";
        private const string OO_REG_OOO_BASE_DIRECTORY = "Software\\OpenOffice.org\\";
        private const string OO_REG_OOO_BASE_DIRECTORY_WOW = "Software\\Wow6432Node\\OpenOffice.org\\";
        private const string OO_REG_UNO_INSTALL_KEY = "UNO\\InstallPath";
        /// <summary>
        /// Matched as a substring of the value names under the UNO install key, so any value whose
        /// name contains it is accepted.
        /// </summary>
        private const string OO_REG_UNO_INSTALL_NAME = "OpenOffice.org 3.";
        private const string OO_REG_UNO_ENV_VAR = "UNO_PATH";
        private const string OO_REG_URE_INSTALL_KEY = "Layers\\URE\\1";
        private const string OO_REG_URE_INSTALL_NAME = "UREINSTALLLOCATION";
        /// <summary>
        /// The URE location is appended to this variable rather than replacing it, unlike UNO_PATH.
        /// </summary>
        private const string OO_REG_URE_ENV_VAR = "PATH";
        public const string WRITER_CAPTION = "OpenOffice.org Writer";

        /// <summary>
        /// Bridge references shared by the methods below: the first three are set by
        /// InitiateComponentLoader, the next seven by LoadDocument, the field-related ones by
        /// AddFieldsToWrkTables, and xNameContainer on first use by LoadGraphicIntoDocument.
        /// </summary>
        unoidl.com.sun.star.uno.XComponentContext localContext;
        unoidl.com.sun.star.lang.XMultiServiceFactory multiServiceFactory;
        unoidl.com.sun.star.frame.XComponentLoader componentLoader;
        unoidl.com.sun.star.lang.XComponent xComponent;
        unoidl.com.sun.star.text.XTextDocument xTextDocument;
        unoidl.com.sun.star.text.XText xText;
        unoidl.com.sun.star.text.XSimpleText xSimpleText;
        unoidl.com.sun.star.text.XTextCursor xTextCursor;
        unoidl.com.sun.star.frame.XController xController;
        unoidl.com.sun.star.frame.XFrame xFrame;
        unoidl.com.sun.star.text.XTextViewCursor xTextViewCursor;
        unoidl.com.sun.star.text.XTextFieldsSupplier xTextFields;
        unoidl.com.sun.star.container.XNameAccess xNamedTxtFieldMasters;
        unoidl.com.sun.star.container.XEnumerationAccess xEnumTxtFieldsAccess;
        unoidl.com.sun.star.container.XEnumeration xEnumTxtFields;
        unoidl.com.sun.star.container.XNameContainer xNameContainer;

        /// <summary>
        /// Static, so every new instance replaces the paths used by all instances; the image insert
        /// methods read gsBmpPath from it.
        /// </summary>
        private static Form1.pathClass _paths;

        public OpenOfficeWriter(Form1.pathClass paths)
        {
            _paths = paths;
        }

        #region OOo interop methods

        /// <summary>
        /// Gets a value from the Windows Registry (current user first, then local machine).
        /// </summary>
        /// <returns>False if the key or the value could not be found.</returns>
        private bool GetRegistryKey(string key, string name, bool contains, out string target, out object value)
        {
            // Both outputs are reset first so every return path leaves them defined.
            target = "";
            value = null;
            try
            {
                // Opens the key and gets its values based on the string fragments we've recieved
                string openKeyTarget = Program.HKCU;
                // HKLM is tried only when the key itself is missing from HKCU; if the key exists
                // in HKCU but lacks the value, no HKLM lookup is made.
                Microsoft.Win32.RegistryKey openKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(key);
                if (openKey == null)
                {
                    openKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(key);
                    openKeyTarget = Program.HKLM;
                }
                // Disposes whichever hive's key was opened; the null check inside covers the case
                // where neither hive has it.
                using (openKey)
                if (openKey != null)
                {
                    // In substring mode the first value name containing the fragment wins, in the
                    // order GetValueNames returns them.
                    if (contains)
                    {
                        string[] keyNames = openKey.GetValueNames();
                        foreach (string keyName in keyNames)
                        {
                            if (keyName.Contains(name))
                            {
                                value = openKey.GetValue(keyName);
                                target = openKeyTarget;
                                return true;
                            }
                        }
                    }
                    else
                    {
                        // Exact mode reports success once the key opens, even if the named value
                        // is absent and GetValue returns null; callers check the value for null
                        // themselves.
                        value = openKey.GetValue(name);
                        target = openKeyTarget;
                        return true;
                    }
                }
                // Reached when the key is missing from both hives or no value name matched; any
                // registry exception also ends in false below.
                return false;
            }
            catch
            {
            }

            return false;
        }

        /// <summary>
        /// Checks the local machine's environment variables and inserts (in case they're non-existent) the OO paths.
        /// </summary>
        /// <returns>False if the UNO install path could not be looked up.</returns>
        private bool SetEnvironmentVariables()
        {
            // Checks if the UNO path is in the environment variable path - if not, inserts it.
            object unoKeyValue = null;
            string unoKeyTarget = "";
            string basedir = "";

            // On Win64, OO.org is in the Wow6432Node registry node...
            basedir = Marshal.SizeOf(typeof(IntPtr)) == 8 ? OO_REG_OOO_BASE_DIRECTORY_WOW : OO_REG_OOO_BASE_DIRECTORY;

            // The only lookup whose failure aborts the whole setup; a missing URE entry later
            // still lets the method return true.
            if (!GetRegistryKey(basedir + OO_REG_UNO_INSTALL_KEY, OO_REG_UNO_INSTALL_NAME, true, out unoKeyTarget, out unoKeyValue))
                return false;

            // The target marker returned with the value decides whether the user or machine
            // environment scope is read and written.
            if (unoKeyValue != null)
            {
                try
                {
                    string pathVar = System.Environment.GetEnvironmentVariable(OO_REG_UNO_ENV_VAR,
                        unoKeyTarget == Program.HKCU ? EnvironmentVariableTarget.User : EnvironmentVariableTarget.Machine);
                    // UNO_PATH is overwritten with the install path only when its current value
                    // does not already contain it; a null variable counts as not containing it.
                    if (!(pathVar != null && pathVar.Contains(unoKeyValue.ToString())))
                    {
                        System.Environment.SetEnvironmentVariable(OO_REG_UNO_ENV_VAR,
                            unoKeyValue.ToString(),
                            unoKeyTarget == Program.HKCU ? EnvironmentVariableTarget.User : EnvironmentVariableTarget.Machine);
                    }
                }
                catch (System.Exception ex)
                {
                    Log.AddEntry("(04)Fel i SetEnvironmentVariables(): " + ex.Message);
                }
            }

            // Both outputs are cleared so the URE lookup cannot inherit the UNO values.
            unoKeyValue = null;
            unoKeyTarget = "";

            // Check if the UREinstall path exists in the win environment variable path, if not, then...
            
            bool exists = GetRegistryKey(basedir + OO_REG_URE_INSTALL_KEY, OO_REG_URE_INSTALL_NAME, false, out unoKeyTarget, out unoKeyValue);
            
            // In exact mode the value can be null even when the lookup succeeded, so this guard,
            // not the return flag, decides whether PATH is touched.
            if (unoKeyValue != null)
            {
                // The suffix is joined with no separator, so a stored location ending in a
                // backslash gives that folder's bin subfolder.
                unoKeyValue += OO_PATH_SUFFIX;
                try
                {
                    string pathVar = System.Environment.GetEnvironmentVariable(OO_REG_URE_ENV_VAR,
                        unoKeyTarget == Program.HKCU ? EnvironmentVariableTarget.User : EnvironmentVariableTarget.Machine);
                    // When PATH is null the concatenation below yields a value starting with a
                    // semicolon followed by the bin path.
                    if (!(pathVar != null && pathVar.Contains(unoKeyValue.ToString())))
                    {
                        System.Environment.SetEnvironmentVariable(OO_REG_URE_ENV_VAR,
                            pathVar + ";" + unoKeyValue.ToString(),
                            unoKeyTarget == Program.HKCU ? EnvironmentVariableTarget.User : EnvironmentVariableTarget.Machine);
                    }
                }
                catch (System.Exception ex)
                {
                    Log.AddEntry("(14)Fel i SetEnvironmentVariables(): " + ex.Message);
                }
            }

            return true;
        }

        /// <summary>
        /// This method just sets up the links between OpenOffice and the .net application.
        /// its' necessary to hook them up in order to make the OO methods available for use.
        /// </summary>
        /// <returns>True if the desktop has succesfully initiated.</returns>
        public bool InitiateComponentLoader()
        {
            // Exceptions from bootstrapping or service creation are rethrown unchanged to the
            // caller.
            try
            {
                bool pathSet = SetEnvironmentVariables();
                if (!pathSet)
                    return false;

                // Starts or connects to an office process; the environment variables set above are
                // meant to let the bridge find the installation.
                localContext = uno.util.Bootstrap.bootstrap();

                // The service manager is kept for creating the Desktop;
                // GetXFileIdentifierConverter later uses localContext instead.
                multiServiceFactory = (XMultiServiceFactory)localContext.getServiceManager();
                // reference to the method that creates the loader
                componentLoader =
                    (XComponentLoader)multiServiceFactory.createInstance("com.sun.star.frame.Desktop");
                // LoadDocument assumes componentLoader is set, so a false return here means no
                // document can be loaded.
                if (componentLoader == null)
                    return false;

                return true;

            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Sets the title of the template to be the filename.
        /// </summary>
        /// <param name="URL">The URL (filename) to be set as the title.</param>
        private void SetTemplateTitle( string URL)
        {
            // Any failure, including a title with no dash, is swallowed and the title stays
            // unchanged.
            try
            {
                // Get the current document title
                string oldTitle = (string)((XPropertySet)xFrame).getPropertyValue( "Title").Value;
                // The kept part starts at the first dash and includes it; with no dash IndexOf
                // gives -1 and Substring throws.
                int titlePos = oldTitle.IndexOf('-', 0);
                string nTitle = oldTitle.Substring( titlePos);

                // Get the filename
                FileInfo file = new FileInfo( URL);
                string fileName = file.Name;

                // For example, a frame titled "Untitled 1 - OpenOffice.org Writer" and a URL
                // ending in report.odt become "report.odt - OpenOffice.org Writer".
                string title = fileName + " " + nTitle;

                ((XPropertySet)xFrame).setPropertyValue( "Title", new uno.Any( title));
            }
            catch
            {

            }
        }

        /// <summary>
        /// This method creates an array of PropertyValue elements and initializes them.
        /// This array is used to load a component... (in this case, a Writer document).
        /// </summary>
        /// <returns>An array of PorpertyValue elements, ready to be used for loading an OO Writer doc.</returns>
        PropertyValue[] CreateLoadComponentFromURLProperties( bool openTemplate)
        {
            // Builds the media descriptor passed to loadComponentFromURL in LoadDocument.
            PropertyValue[] propertyValues = null;

            // this creates the propertyvalue array that will be sent
            // with loadComponentFromURL call below

            if (openTemplate)
            {
                // With openTemplate set, one AsTemplate property is sent with the value false.
                propertyValues = new PropertyValue[1];

                bool hidden = false;
                propertyValues[0] = new PropertyValue();
                propertyValues[0].Name = "AsTemplate";
                propertyValues[0].Value = new uno.Any(hidden);
            }
            else
            {
                // Without it an empty array is sent, so the loader uses its default handling for
                // the file type.
                propertyValues = new PropertyValue[0];
            }

            return propertyValues;
        }

        /// <summary>
        /// This method returns the XFileIdentifierConverter, which is used for identifiying the full path to a file.
        /// </summary>
        /// <returns>A reference to the XFileIdentifierConvert interface.</returns>
        XFileIdentifierConverter GetXFileIdentifierConverter()
        {
            // A new FileContentProvider is created from the bootstrapped context on each call, so
            // InitiateComponentLoader must already have run.
            XFileIdentifierConverter idc = (XFileIdentifierConverter)localContext
                .getServiceManager()
                .createInstanceWithContext(
                "com.sun.star.ucb.FileContentProvider", localContext);

            return idc;
        }

        /// <summary>
        /// This method converts a path to an OS readable path for OO. Uses the XFileIdentifierConverted to add stuff, which is removed by Windows.
        /// </summary>
        /// <param name="filePath">The full path to the file to be converted.</param>
        /// <returns>The path (URL) to the file, which can be fed to OO.</returns>
        string ConvertToURL(string filePath)
        {
            // The path's root is passed as the base argument of the conversion along with the full
            // path.
            string root = Path.GetPathRoot(filePath);
            XFileIdentifierConverter idc = GetXFileIdentifierConverter();
            // The URL form is what loadComponentFromURL and storeAsURL accept.
            string fileURL = idc.getFileURLFromSystemPath(root, filePath);
            return fileURL;
        }

        /// <summary>
        /// Returns the system path, based on a URL path.
        /// </summary>
        /// <param name="URL">The URL (path+filename) to the file.</param>
        /// <returns>The system path to the file.</returns>
        string ConvertFromURL(string URL)
        {
            // Reverse of ConvertToURL, turning a file URL back into a system path with a fresh
            // converter.
            XFileIdentifierConverter idc = GetXFileIdentifierConverter();
            string filePath = idc.getSystemPathFromFileURL(URL);
            return filePath;
        }

        /// <summary>
        /// This method tells OpenOffice what document (URL) to load. 
        /// It also sets the component to a Text-document and provides references to the different interfaces to manage the document.
        /// </summary>
        /// <param name="filePath">The path to the file.</param>
        /// <param name="openTemplate">True if the AsTemplate load property should be passed.</param>
        /// <returns>True if the document is loaded.</returns>
        public bool LoadDocument(string filePath, bool openTemplate)
        {
            // Conversion, loading and interface casts may all throw; the catch rethrows, so a
            // failed load reaches the caller as an exception rather than false.
            try
            {
                string fileurl = ConvertToURL(filePath);
                PropertyValue[] propertyValues = CreateLoadComponentFromURLProperties( openTemplate);

                // The "_blank" target opens the document in a new frame; the search flags are
                // zero.
                xComponent = componentLoader.loadComponentFromURL(fileurl, "_blank", 0, propertyValues);

                // gives a reference to the doc
                xTextDocument = (XTextDocument)xComponent;
                // The casts assume a text document; another component type makes them throw and
                // the shared references stay at their earlier values.
                xText = ((XTextDocument)xComponent).getText();
                xSimpleText = (XSimpleText)xText;
                // This body-text cursor is reused by InsertGraphicObjectIntoField to position
                // images at field anchors.
                xTextCursor = xSimpleText.createTextCursor();
                // these provide additional references
                xController = ((XModel)xTextDocument).getCurrentController();
                // The view cursor taken below is where AddInputFieldToDocument inserts new fields.
                xFrame = xController.getFrame();
                xTextViewCursor = ((XTextViewCursorSupplier)xController).getViewCursor();
                xFrame.activate();

                return true;
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Table names captured by AddFieldsToWrkTables; FieldIsInThisTable and both hashtable
        /// helpers index into it, so it must be filled first.
        /// </summary>
        private string[] textTables;
        /// <summary>
        /// Index into textTables of the item row table; -1 means no ARTRAD or TEXT field has been
        /// found in a table yet.
        /// </summary>
        private int ItemRowTableIdx = -1;

        /// <summary>
        /// Looks up the table by name on each call and compares the given cell against every cell
        /// in it, returning the table's own cell object on a match or null.
        /// </summary>
        private XCell FieldIsInThisTable(int table, XCell fldCell)
        {
            // Throws if table is outside textTables; callers loop only over its valid indexes.
            uno.Any any = ((XTextTablesSupplier)xComponent).getTextTables().getByName(textTables[table]);
            XTextTable xTextWrkTable = (XTextTable)any.Value;
            foreach (string cellName in xTextWrkTable.getCellNames())
            {
                XCell tableCell = xTextWrkTable.getCellByName(cellName);
                // Matching rests on the Equals of the bridged cell objects.
                if (fldCell.Equals(tableCell))
                    return tableCell;
            }
            return null;
        }

        /// <summary>
        /// Records a field that sits in a table cell, keyed by that table's cell with the parsed
        /// field arguments as value, and returns true; fields outside any cell return false.
        /// </summary>
        private bool SetDocHashTableValues(XTextField xTextFld, ref Hashtable table, string[] fieldArgs)
        {
            try
            {
                // The anchor's Cell property is empty for text outside tables, which leaves the
                // method at false.
                XTextRange range = xTextFld.getAnchor();
                // A range that lacks the Cell property makes this throw, which the catch turns
                // into false.
                uno.Any anyCell = (uno.Any)((XPropertySet)range).getPropertyValue("Cell");
                if (anyCell.Value != null)
                {
                    XCell cell = (XCell)anyCell.Value;
                    // The first table holding the cell wins.
                    for (int i = 0; i < textTables.Length; i++)
                    {
                        XCell xTextWrkCell = FieldIsInThisTable(i, cell);
                        if (xTextWrkCell != null)
                        {
                            // Hashtable.Add throws on a duplicate key, so a second field in the
                            // same cell yields false and the caller treats it as a non-table
                            // field.
                            table.Add(xTextWrkCell, fieldArgs);
                            return true;
                        }
                    }
                }
            }
            catch
            {
            }
            // A false result sends HUVUD and FOT hints to the head or foot field lists instead.
            return false;
        }

        /// <summary>
        /// Maps a column number to a dnr for fields placed in one template row of a table;
        /// headArtRows uses row 2 and footTextRows row 3.
        /// </summary>
        private void SetHashTableValues(XTextField xTextFld, ref Hashtable table, string[] fieldArgs, int row)
        {
            try
            {
                XTextRange range = xTextFld.getAnchor();
                uno.Any anyCell = (uno.Any)((XPropertySet)range).getPropertyValue("Cell");

                if (anyCell.Value != null)
                {
                    XCell cell = (XCell)anyCell.Value;
                    // Cell names have the form column letters then row number, as in "B2", which
                    // the parsing below relies on.
                    string cellName = (string)((XPropertySet)cell).getPropertyValue("CellName").Value;
                    XCell xTextWrkCell = null;
                    // Finding the cell in any table both confirms it is tabular and, the first
                    // time, fixes which table is the item row table.
                    for (int i = 0; i < textTables.Length; i++)
                    {
                        xTextWrkCell = FieldIsInThisTable(i, cell);
                        if (xTextWrkCell != null)
                        {
                            // Only the first match is kept, so later fields in other tables never
                            // change it.
                            if (ItemRowTableIdx == -1)
                                ItemRowTableIdx = i;
                            break;
                        }
                    }
                    // Fields not inside any table are ignored.
                    if (xTextWrkCell == null)
                        return;
                    // Only the second character is read as the row, so names such as "B12" are
                    // read as row 1 and "AA2" fails to parse.
                    byte cellRow = 0;
                    if (byte.TryParse(cellName.Substring(1, 1), out cellRow))
                    {
                        if (cellRow == row)
                        {
                            // The first character's code gives the column: "C2" yields 67, which
                            // passes the A to Z check and is stored under column 3.
                            int ascii = Convert.ToChar(cellName.Substring(0, 1));
                            if (ascii >= 65 && ascii <= 90)
                            {
                                // The third field argument is stored as an int dnr; a duplicate
                                // column key or a non-numeric argument throws and is silently
                                // dropped.
                                table.Add(Convert.ToInt32(ascii - 64), Convert.ToInt32(fieldArgs[2]));
                            }
                        }
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// This method fills the input fields and tables of the document with the head, foot, article row and text row values.
        /// </summary>
        /// <param name="headDnrs">The dnr-values of the head.</param>
        /// <param name="footDnrs">The dnr-values of the foot.</param>
        /// <param name="artRowCount">The number of rows to insert into the item row table.</param>
        /// <param name="myRows">The article rows and text rows.</param>
        public void AddFieldsToWrkTables(Hashtable headDnrs, Hashtable footDnrs,
                 int artRowCount, Form1.artRowsType myRows)
        {
            // Every call rereads fields and tables from the loaded document, so LoadDocument must
            // have run; any exception outside the inner catches is rethrown.
            try
            {
                ArrayList headMemoFormFieldnames = new ArrayList();
                ArrayList footMemoFormFieldnames = new ArrayList();

                Hashtable headArtRows = new Hashtable();
                Hashtable footTextRows = new Hashtable();
                Hashtable docFields = new Hashtable();

                // Names are captured once here and used by index for the rest of this call.
                textTables = ((XTextTablesSupplier)xComponent).getTextTables().getElementNames();

                // Kept in fields because AddFieldsToHeadAndFoot re-enumerates through
                // xEnumTxtFieldsAccess.
                xTextFields = (XTextFieldsSupplier)xComponent;
                xNamedTxtFieldMasters = xTextFields.getTextFieldMasters();
                xEnumTxtFieldsAccess = xTextFields.getTextFields();
                xEnumTxtFields = xEnumTxtFieldsAccess.createEnumeration();

                // First pass sorts each Input field by the table name in its parsed hint; nothing
                // is written to the document in this loop.
                while (xEnumTxtFields.hasMoreElements())
                {
                    uno.Any any = (uno.Any)xEnumTxtFields.nextElement();
                    XTextField xTextFld = (XTextField)any.Value;

                    // Other field types are skipped, since only Input fields carry the Hint used
                    // as the field's name.
                    bool isOfCorrectType = ((XServiceInfo)xTextFld).supportsService("com.sun.star.text.textfield.Input");
                    if (isOfCorrectType)
                    {
                        string hint;
                        try
                        {
                            hint = (string)((XPropertySet)xTextFld).getPropertyValue("Hint").Value;
                        }
                        catch
                        {
                            continue;
                        }
                        string[] fieldArgs = null;

                        // Fills fieldArgs from the hint; the code below uses index 1 as the table
                        // name and index 2 as the dnr number.
                        bool isOfCorrectFormat = Form1.DocumentFieldIsValidPyramidField(ref fieldArgs, hint);
                        
                        if (!isOfCorrectFormat)
                            continue;

                        // The comparisons here are case-sensitive, while the later table pass
                        // compares upper-cased names.
                        string table = fieldArgs[1];
                        if (table == "HUVUD")
                        {
                            // HUVUD fields inside a table cell are written through the cell later;
                            // others are filled in place by AddFieldsToHeadAndFoot.
                            bool isDocTable = SetDocHashTableValues(xTextFld, ref docFields, fieldArgs);
                            if (!isDocTable)
                                headMemoFormFieldnames.Add(hint);
                        }
                        else
                            if (table == "ARTRAD")
                            {
                                // ARTRAD fields define which dnr goes in each column of the
                                // article rows.
                                SetHashTableValues(xTextFld, ref headArtRows, fieldArgs, 2);
                            }
                            else
                                if (table == "TEXT")
                                {
                                    // TEXT fields do the same for the text rows, read from the
                                    // third template row.
                                    SetHashTableValues(xTextFld, ref footTextRows, fieldArgs, 3);
                                }
                                else
                                    if (table == "FOT")
                                    {
                                        bool isDocTable = SetDocHashTableValues(xTextFld, ref docFields, fieldArgs);

                                        if (!isDocTable)
                                            footMemoFormFieldnames.Add(hint);
                                    }
                    }
                }

                // Head and foot fields are written before any table work, and a table-less
                // document stops right after this.
                AddFieldsToHeadAndFoot(headMemoFormFieldnames, headDnrs);
                AddFieldsToHeadAndFoot(footMemoFormFieldnames, footDnrs);
                
                if (textTables.Length == 0)
                    return;
                
                // Fills the cells recorded as head or foot fields in every table except the item
                // row table.
                for (int i = 0; i < textTables.Length; i++)
                {
                    // When no item row table was found the index is -1, so no table is skipped.
                    if (i == ItemRowTableIdx)
                        continue;
                    uno.Any any = ((XTextTablesSupplier)xComponent).getTextTables().getByName(textTables[i]);
                    XTextTable xTextWrkTable = (XTextTable)any.Value;
                    foreach (string cellName in xTextWrkTable.getCellNames())
                    {
                        XCell cell = xTextWrkTable.getCellByName(cellName);
                        // The cell objects returned here must compare equal to the keys stored by
                        // SetDocHashTableValues for the lookup to hit.
                        if (docFields.ContainsKey(cell))
                        {
                            string[] fieldArgs = (string[])docFields[cell];
                            string table = fieldArgs[1];
                            // The dnr text must be numeric, otherwise int.Parse throws and the
                            // outer catch rethrows, ending the whole fill.
                            int dnr = int.Parse(fieldArgs[2]);
                            Form1.dnrType dnrValue2 = null;
                            string value = "";
                            if (table.ToUpper() == "HUVUD")
                            {
                                dnrValue2 = (Form1.dnrType)headDnrs[dnr];
                                if (dnrValue2 != null)
                                    value = dnrValue2.value;
                            }
                            else if (table.ToUpper() == "FOT")
                            {
                                dnrValue2 = (Form1.dnrType)footDnrs[dnr];
                                if (dnrValue2 != null)
                                    value = dnrValue2.value;
                            }
                            // A missing dnr or an empty value leaves the template cell untouched.
                            if (value != "")
                                InsertIntoCell(value, cell);
                        }
                    }
                }

                // Without ARTRAD or TEXT fields in a table there are no item rows to build.
                if (ItemRowTableIdx == -1)
                    return;

                uno.Any destAny = ((XTextTablesSupplier)xComponent).getTextTables().getByName(textTables[ItemRowTableIdx]);
                XTextTable xTextDestTable = (XTextTable)destAny.Value;

                string[] cellNames = xTextDestTable.getCellNames();
                // Column count bounds both fill loops; cells without a column mapping are skipped
                // through the inner catches.
                int columnCount = ((XIndexAccess)xTextDestTable.getColumns()).getCount();

                // Inserts artRowCount empty rows directly under the header row, pushing the
                // template rows to the end.
                xTextDestTable.getRows().insertByIndex(1, artRowCount);

                // Removes the last two rows; for a table holding a header and the two template
                // rows, inserting 4 rows gives 7 and these removals leave the header plus 4 rows.
                xTextDestTable.getRows().removeByIndex(((XIndexAccess)xTextDestTable.getRows()).getCount() - 1, 1);
                xTextDestTable.getRows().removeByIndex(((XIndexAccess)xTextDestTable.getRows()).getCount() - 1, 1);

                // Row 1 is the first inserted row, since getCellByPosition counts the header as
                // row 0.
                for (int irow = 1; irow <= artRowCount; irow++)
                {
                    try
                    {
                        // Rows are looked up in myRows by the same 1-based number; a missing row
                        // makes the outer catch skip the whole row.
                        Form1.artRowType artRow = (Form1.artRowType)myRows.artRows[irow];
                        for (int icol = 1; icol <= columnCount; icol++)
                        {
                            try
                            {
                                // A column without an ARTRAD mapping gives null, the unboxing
                                // throws, and that column is skipped.
                                int dnr = (int)headArtRows[icol];
                                Form1.dnrType dnrValue2 = (Form1.dnrType)artRow.dnrs[dnr];
                                // Column is converted to zero-based because the mapping keys start
                                // at 1.
                                XCell destCell = ((XCellRange)xTextDestTable).getCellByPosition(icol - 1, irow);
                                InsertIntoCell(dnrValue2.value, destCell);
                            }
                            catch
                            {
                            }
                        }
                    }
                    catch { }
                }

                // Writes into the same row positions as the article loop, so for columns mapped in
                // both a text value with data replaces the article value.
                for (int irow = 1; irow <= artRowCount; irow++)
                {
                    try
                    {
                        // Text rows use the same count and numbering as article rows; missing
                        // entries are skipped by the catches.
                        Form1.textRowType textRow = (Form1.textRowType)myRows.textRows[irow];
                        for (int icol = 1; icol <= columnCount; icol++)
                        {
                            try
                            {
                                // Values here are always set as plain strings, with no image
                                // handling.
                                int dnr = (int)footTextRows[icol];
                                Form1.dnrType dnrValue2 = (Form1.dnrType)textRow.dnrs[dnr];
                                XCell destCell = ((XCellRange)xTextDestTable).getCellByPosition(icol - 1, irow);
                                ((XTextRange)destCell).setString(dnrValue2.value);
                            }
                            catch
                            {
                            }
                        }
                    }
                    catch { }
                }
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// This method sets the values of fields in the heading and footing of the document. Two passes are needed since the entire
        /// collection of fields needs to be enumerated for each searched field. As we're collecting out of bounds errors, the 
        /// whole enumeration will fail, thus aborting.
        /// </summary>
        /// <param name="formFieldNames">An array of formfield names - used to determine if a field in the document is present or not.</param>
        /// <param name="dnrs">A table holding the dnr-values, keyed by dnr-number.</param>
        private void AddFieldsToHeadAndFoot(ArrayList formFieldNames, Hashtable dnrs)
        {
            // Each name is handled in its own try, so a missing dnr or malformed name only skips
            // that field.
            for (int i = 0; i < formFieldNames.Count; i++)
            {
                try
                {
                    // Get the value to insert
                    string nameOfField = (string)formFieldNames[i];
                    // The hint is split on underscores and its third part is taken as the dnr,
                    // matching the fieldArgs layout used above.
                    char[] defDimChar = { '_' };
                    string[] fieldArgs = nameOfField.Split(defDimChar);

                    // A non-numeric part throws in Convert.ToInt32 and the field is skipped.
                    int dnr = Convert.ToInt32(fieldArgs[2]);
                    // A dnr not in the table gives null, and reading its value throws into the
                    // catch below.
                    Form1.dnrType dnrValue = (Form1.dnrType)dnrs[dnr];
                    string value = dnrValue.value;

                    // A fresh enumeration is created per name and replaces the shared
                    // xEnumTxtFields.
                    xEnumTxtFields = xEnumTxtFieldsAccess.createEnumeration();
                    while (xEnumTxtFields.hasMoreElements())
                    {
                        uno.Any any = (uno.Any)xEnumTxtFields.nextElement();
                        XTextField xTextFld = (XTextField)any.Value;

                        string hint;
                        try
                        {
                            hint = (string)((XPropertySet)xTextFld).getPropertyValue("Hint").Value;
                        }
                        catch
                        {
                            continue;
                        }
                        
                        // Only the first field whose hint equals the name is filled; the break
                        // stops the scan.
                        if (hint == nameOfField)
                        {
                            XTextRange textRange = xTextFld.getAnchor();
                            // Image values are placed at the anchor and the field text cleared, so
                            // the field shows the picture instead of a file name.
                            if (Form1.isImage(dnrValue.value))
                            {
                                InsertGraphicObjectIntoField(textRange, dnrValue.value);
                                // This clearing also runs when the image file is missing, leaving
                                // an empty field.
                                textRange.setString("");
                                break;
                            }
                            textRange.setString(value);
                            break;
                        }
                    }
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Creates an as-character graphic object whose picture is registered in the document's
        /// bitmap table and whose size comes from the image's pixel dimensions.
        /// </summary>
        private XTextContent GetGraphicObject( string imagePath)
        {
            // The graphic is created by the document, so xComponent must be loaded.
            object graphicObject = ((XMultiServiceFactory)xComponent).createInstance("com.sun.star.text.GraphicObject");
            XTextContent xTextContent = (XTextContent)graphicObject;
            XPropertySet xPropertySet = (XPropertySet)xTextContent;

            // AS_CHARACTER makes the image flow with the text like a character at the insert
            // point.
            xPropertySet.setPropertyValue("AnchorType",
                new uno.Any(typeof(unoidl.com.sun.star.text.TextContentAnchorType),
                unoidl.com.sun.star.text.TextContentAnchorType.AS_CHARACTER));

            // The bitmap table turns the external file URL into a URL stored with the document.
            string imageURL = LoadGraphicIntoDocument("file:///" + imagePath, (new FileInfo(imagePath)).Name);

            xPropertySet.setPropertyValue("GraphicURL", new uno.Any(imageURL));

            // The file is opened only to read its pixel dimensions and disposed right after.
            Image image = Image.FromFile(imagePath);

            // Pixels become hundredths of a millimetre through the Program factors times 100; a
            // factor of 0.25 mm per pixel gives 25 per pixel, so 200 pixels become 5000, rounded
            // away from zero.
            int width = Convert.ToInt32(
                Math.Round(image.Height * mmPerPixelXt100,
                    MidpointRounding.AwayFromZero));

            int height = Convert.ToInt32(
                Math.Round(image.Width * mmPerPixelYt100,
                    MidpointRounding.AwayFromZero));
            image.Dispose();
            
            // The Size constructor takes width first, then height.
            unoidl.com.sun.star.awt.Size size = new unoidl.com.sun.star.awt.Size(height, width);

            xPropertySet.setPropertyValue("Size", new uno.Any(typeof (unoidl.com.sun.star.awt.Size), size));
                
            return xTextContent;
        }

        /// <summary>
        /// Puts an image into a table cell at the start of the cell's text, doing nothing when the
        /// file does not exist.
        /// </summary>
        private void InsertGraphicObjectIntoCell(XCell cell, string fileName)
        {
            // The folder and file name are joined directly, so gsBmpPath needs its trailing
            // separator.
            string imagePath = _paths.gsBmpPath + fileName;
            if (File.Exists(imagePath))
            {
                XText xCellText = (XText)cell;
                XTextCursor xCursor = xCellText.createTextCursor();

                XTextContent xTextContent = GetGraphicObject( imagePath);
                xCellText.insertTextContent(xCursor, xTextContent, false);
            }
        }

        /// <summary>
        /// Writes a value into a cell as text, or as an image when Form1.isImage accepts it.
        /// </summary>
        private void InsertIntoCell(string value, XCell cell)
        {
            if (Form1.isImage(value))
            {
                ((XTextRange)cell).setString("");
                // The cell is emptied first, so a missing image file leaves the cell blank rather
                // than showing the name.
                InsertGraphicObjectIntoCell(cell, value);
            }
            else
            {
                // Now insert the value
                ((XTextRange)cell).setString(value);
            }
        }

        /// <summary>
        /// Inserts an image at a field's anchor in the body text, doing nothing when the file does
        /// not exist.
        /// </summary>
        private void InsertGraphicObjectIntoField(XTextRange textRange, string fileName)
        {
            string imagePath = _paths.gsBmpPath + fileName;
            if (File.Exists(imagePath))
            {
                // Moves the shared cursor from LoadDocument to the anchor, so its earlier position
                // is lost.
                xTextCursor.gotoRange(textRange, false);

                XTextContent xTextContent = GetGraphicObject( imagePath);
                // Inserts through the main body text xText with no absorbing, keeping the anchor's
                // own text for the caller to clear.
                xText.insertTextContent(xTextCursor, xTextContent, false);
            }
        }

        /// <summary>
        /// Registers an external image in the document's bitmap table under a free name and returns
        /// the URL the table stores for it.
        /// </summary>
        private string LoadGraphicIntoDocument(string externalUrl, string fileName)
        {
            int i = -1;
            // The bitmap table is created once per instance and reused for later images.
            if (xNameContainer == null)
                xNameContainer = (XNameContainer)((XMultiServiceFactory)xComponent).createInstance("com.sun.star.drawing.BitmapTable");
            // Counts up from 0 until a free name appears: inserting logo.png twice uses
            // logo.png__0 and then logo.png__1.
            while (true)
            {
                i++;
                string name = fileName + "__" + i.ToString();
                if (!xNameContainer.hasByName(name))
                {
                    xNameContainer.insertByName(name, new Any(externalUrl));
                    // Returns the value the table holds for the new entry, which GetGraphicObject
                    // uses as GraphicURL.
                    return xNameContainer.getByName(name).Value.ToString();
                }
            }
        }

        /// <summary>
        /// This method checks is a field exists in a document.
        /// </summary>
        /// <param name="name">The name of the element to search for.</param>
        /// <returns>True if the named element is found.</returns>
        public bool FormNameExists(string name)
        {
            // Scans every text field of the loaded document and compares hints exactly; fields
            // without a Hint property are skipped.
            XEnumeration enumerate = ((XTextFieldsSupplier)xComponent).getTextFields().createEnumeration();
            while (enumerate.hasMoreElements())
            {
                uno.Any any = (uno.Any)enumerate.nextElement();
                XTextField xTextFld = (XTextField)any.Value;

                string hint;
                try
                {
                    hint = (string)((XPropertySet)xTextFld).getPropertyValue("Hint").Value;
                }
                catch
                {
                    continue;
                }

                // Matching is case-sensitive and stops at the first hit.
                if (hint == name)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Adds an input field to the currently active document.
        /// </summary>
        /// <param name="name">The name of the new input field.</param>
        public void AddInputFieldToDocument(string name)
        {
            // Errors from creating or inserting the field are rethrown to the caller.
            try
            {
                // Created by the document's factory, so the field belongs to the loaded document.
                object inputField = ((XMultiServiceFactory)xComponent).createInstance("com.sun.star.text.textfield.Input");
                XTextField xInputField = (XTextField)inputField;
                XPropertySet xInputProp = (XPropertySet)xInputField;

                // A single space is set as content so the field starts with visible text rather
                // than empty.
                xInputProp.setPropertyValue("Content", new uno.Any(" "));
                xInputProp.setPropertyValue("Hint", new uno.Any(name));

                // The field goes at the start of the view cursor, the user's current position or
                // selection.
                XTextRange textrange = xTextViewCursor.getStart();

                // The view cursor's Cell property shows whether the position is in a table cell,
                // which decides which text object receives the field.
                uno.Any anyCell = (uno.Any)((XPropertySet)xTextViewCursor).getPropertyValue("Cell");
                if (anyCell.Value != null)
                {
                    XCell cell = (XCell)anyCell.Value;
                    string cellName = (string)((XPropertySet)cell).getPropertyValue("CellName").Value;


                    // Inside a table the field is inserted through the cell's text rather than the
                    // body text.
                    XText xCellText = (XText)cell;
                    xCellText.insertTextContent(textrange, (XTextContent)xInputField, false);
                }
                else
                {
                    // Outside tables it goes into the document's main body text.
                    xTextDocument.getText().insertTextContent(textrange, (XTextContent)xInputField, false);
                }
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Saves the current document - using the new filename. This method also converts the filename to a URL, that OO can handle.
        /// </summary>
        /// <param name="docFileName">The full path to the document to save.</param>
        public void SaveDocument(string docFileName)
        {
            // Exceptions from conversion or storing are rethrown; non-text components are skipped
            // without saving.
            try
            {
                string newPath = docFileName;
                FileInfo fi = new FileInfo(newPath);
                // True for any extension containing ".doc", which includes .docx, so those also
                // get the Word filter.
                bool isDoc = fi.Extension.ToLower().Contains(".doc");
                // A .docx name is rewritten to .doc, so such a request produces a .doc file;
                // Replace changes every ".docx" in the whole path.
                if ( fi.Extension.ToLower() == ".docx" )
                    newPath = newPath.Replace(".docx", ".doc");
                // Only a text document is stored; any other component returns without writing a
                // file.
                if (((XServiceInfo)xComponent).supportsService("com.sun.star.text.TextDocument"))
                {
                    // Two properties when the Word filter is needed, otherwise Overwrite alone and
                    // the default format.
                    int nbrOfProps = isDoc ? 2 : 1;
                    PropertyValue[] docProps = new PropertyValue[nbrOfProps];

                    // The boolean property true.
                    bool OverWrite = true;

                    docProps[0] = new PropertyValue();
                    docProps[0].Name = "Overwrite";
                    docProps[0].Value = new uno.Any(OverWrite);

                    if (isDoc)
                    {
                        string DocType = "MS Word 97";
                        docProps[1] = new PropertyValue();
                        docProps[1].Name = "FilterName";
                        docProps[1].Value = new uno.Any(DocType);
                    }
                    // fetch the url of the file to save.
                    string docFileUrl = ConvertToURL(newPath);
                    // save the document.
                    XStorable xStore = (XStorable)xComponent;

                    // storeAsURL writes to the new location with Overwrite set, replacing any
                    // existing file there.
                    xStore.storeAsURL(docFileUrl, docProps);
                }
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Writes each property's name, type and attributes of a UNO object to the debug output,
        /// one line per property.
        /// </summary>
        private void DumpProperties(object obj)
        {
            XPropertySetInfo propertySetInfo = ((XPropertySet)obj).getPropertySetInfo();
            Property[] prop = propertySetInfo.getProperties();
            string debug;
            for (int i = 0; i < prop.Length; i++)
            {
                debug = prop[i].Name + " Type: " + prop[i].Type + " Attr: " + prop[i].Attributes;
                Debug.WriteLine(debug);
            }
        }

        #endregion

        /// <summary>
        /// Static initializers read the Program factors once, when the class is first used; times
        /// 100 gives hundredths of a millimetre per pixel for GetGraphicObject.
        /// </summary>
        private static double mmPerPixelXt100 = Program.mmPerPixelX * 100;
        private static double mmPerPixelYt100 = Program.mmPerPixelY * 100;
    }
}

namespace CliCppuHelper
{
    using System;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Declares a COM interface reached through IDispatch, with a Bootstrap method returning a
    /// CliUreTypes component context.
    /// </summary>
    [ComImport]
    [Guid("81c5fe01-027c-3e1c-98d5-da9c9862aa21")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    internal interface bootstrap
    {
        CliUreTypes.XComponentContext Bootstrap();
    }
}

namespace CliOooTypes
{
    using System;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Declares a COM interface reached through IDispatch that exposes only an Activate method.
    /// </summary>
    [ComImport]
    [Guid("81c5fe01-027c-3e1c-98d5-da9c9862aa21")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    internal interface XFrame
    {
        void Activate();
    }
}

namespace Word99
{
    using System;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Declares part of an application COM interface reached through IDispatch; each member is
    /// bound by the dispatch ID in its DispId attribute, not by name.
    /// </summary>
    [ComImport]
    [Guid("00020970-0000-0000-C000-000000000046")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    internal interface Application
    {
        /// <summary>
        /// Members are listed with explicit DispIds, so their order here does not affect binding.
        /// </summary>
        [DispId(129)]
        void Activate();

        [DispId(3)]
        Document ActiveDocument { get; }

        [DispId(6)]
        Documents Documents { get; }

        [DispId(19)]
        Dialogs Dialogs { get; }

        [DispId(5)]
        Selection Selection { get; }

        [DispId(23)]
        bool Visible { get; set; }
    }
}
