// Stand-ins for Word's and Excel's object models, which cannot be had: one document or workbook in one
// window, with the members the add-in calls. A change marks it unsaved; Save As saves what it holds in
// the folder the program runs in.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace OfficeStandIn
{
    public class WordApplication
    {
        public WordApplication()
        {
            Window = new WordWindow(ActiveDocument);
            Dialogs = new WordDialogs(ActiveDocument);
        }

        public string Name { get { return "Microsoft Word"; } }
        public Document ActiveDocument { get; } = new Document();
        public WordWindow Window { get; }
        public WordDialogs Dialogs { get; }
    }

    /// <summary>Word's window: the ribbon's context. The add-in reaches the document both as Document and as document.</summary>
    public class WordWindow
    {
        public WordWindow(Document document) { Document = document; }
        public Document Document { get; }
        public Document document { get { return Document; } }
        public WordSelection Selection { get; } = new WordSelection();

        public class WordSelection
        {
            public object Range { get { return "selection"; } }
        }
    }

    public class Document
    {
        public Document() { FormFields = new FormFields(this); }

        public string Name { get; set; } = "Document1.docx";
        public string Path { get; set; } = "";
        public bool Saved { get; set; }
        public FormFields FormFields { get; }

        /// <summary>
        /// Takes a folder, not the file name that Word's SaveAs takes, and writes the form fields
        /// as name=result lines under the document's Name instead of a Word document.
        /// </summary>
        public void SaveAs(string folder)
        {
            Path = folder;
            File.WriteAllText(System.IO.Path.Combine(Path, Name), string.Join("\r\n", FormFields.All.Select(f => f.Name + "=" + f.Result)));
            Saved = true;
            Console.WriteLine("word: document saved as {0}", System.IO.Path.Combine(Path, Name));
        }
    }

    public class FormField
    {
        readonly Document document;
        string result = "";
        public FormField(Document document) { this.document = document; }
        public string Name { get; set; } = "";
        public string Result
        {
            get { return result; }
            set { result = value; document.Saved = false; Console.WriteLine("word: field {0} = \"{1}\"", Name, value); }
        }
    }

    public class FormFields
    {
        readonly Document document;
        internal readonly List<FormField> All = new List<FormField>();
        public FormFields(Document document) { this.document = document; }
        public int Count { get { return All.Count; } }
        public FormField Item(int index) { return All[index - 1]; }

        /// <summary>Adds a field at range; type 70 is a text input field.</summary>
        public FormField Add(object range, int type)
        {
            // The range and type are ignored: the field gets an empty name and goes into no text,
            // whereas Word inserts a field of the given type at the range.
            var field = new FormField(document);
            All.Add(field);
            document.Saved = false;
            Console.WriteLine("word: text field added at the {0}", range);
            return field;
        }
    }

    public class WordDialogs
    {
        readonly Document document;
        public WordDialogs(Document document) { this.document = document; }

        /// <summary>Dialog 84 is Save As; the user answers OK (-1) and the document is saved.</summary>
        public Dialog Item(int dialog)
        {
            // Whatever number is asked for, Show saves to the working folder without showing
            // anything and answers -1; Word shows the dialog that number names and returns the
            // button pressed.
            return new Dialog(() => { document.SaveAs(Directory.GetCurrentDirectory()); return -1; });
        }
    }

    public class Dialog
    {
        readonly Func<object> show;
        public Dialog(Func<object> show) { this.show = show; }
        public dynamic Show() { return show(); }
    }

    public class ExcelApplication
    {
        public ExcelApplication()
        {
            Dialogs = new ExcelDialogs(ActiveWorkbook);
        }

        public string Name { get { return "Microsoft Excel"; } }
        public Workbook ActiveWorkbook { get; } = new Workbook();
        public object Window { get; } = new object();
        public Names Names { get { return ActiveWorkbook.Names; } }
        public Range ActiveCell { get { return ActiveWorkbook.ActiveCell; } }
        public ExcelDialogs Dialogs { get; }
        public LanguageSettings LanguageSettings { get; } = new LanguageSettings();
    }

    /// <summary>A workbook of one sheet: its names and its active cell, A1.</summary>
    public class Workbook
    {
        public Workbook()
        {
            Names = new Names(this);
            ActiveCell = new Range(this);
        }

        public string Name { get; set; } = "Book1.xlsx";
        public string Path { get; set; } = "";
        public bool Saved { get; set; }
        public string FullName { get { return Path == "" ? Name : System.IO.Path.Combine(Path, Name); } }
        public Names Names { get; }
        public Range ActiveCell { get; }

        /// <summary>
        /// Like Document.SaveAs, this takes a folder and writes name=value lines plus A1, where
        /// Excel's SaveAs takes a file name and writes a workbook.
        /// </summary>
        public void SaveAs(string folder)
        {
            Path = folder;
            File.WriteAllText(FullName, string.Join("\r\n", Names.All.Select(n => n.Key + "=" + n.Value).Concat(new[] { "A1=" + ActiveCell.Value })));
            Saved = true;
            Console.WriteLine("excel: workbook saved as {0}", FullName);
        }
    }

    public class Names
    {
        readonly Workbook workbook;
        public readonly Dictionary<string, string> All = new Dictionary<string, string>();
        public Names(Workbook workbook) { this.workbook = workbook; }

        public void Add(string Name, object RefersTo)
        {
            All[Name] = (string)RefersTo;
            workbook.Saved = false;
            Console.WriteLine("excel: name {0} refers to {1}", Name, RefersTo);
        }
    }

    public class Range
    {
        readonly Workbook workbook;
        object value;
        public Range(Workbook workbook) { this.workbook = workbook; }
        public object Value
        {
            get { return value; }
            set { this.value = value; workbook.Saved = false; Console.WriteLine("excel: active cell = {0}", value); }
        }
    }

    public class ExcelDialogs
    {
        readonly Workbook workbook;
        public ExcelDialogs(Workbook workbook) { this.workbook = workbook; }

        /// <summary>Dialog 5 is Save As; the user answers OK (true) and the workbook is saved.</summary>
        public Dialog this[int dialog]
        {
            get { return new Dialog(() => { workbook.SaveAs(Directory.GetCurrentDirectory()); return true; }); }
        }
    }

    /// <summary>Office's languages: LanguageID[1] is the install language (1053, Swedish).</summary>
    public class LanguageSettings
    {
        public int[] LanguageID { get; } = { 0, 1053, 1053, 1053, 1053, 1053 };
    }
}
