// Stand-in for Outlook's object model, which cannot be had: the members the add-in calls, under the
// names it calls them by, doing the work plainly. Items live in folders of one session; a sent mail
// closes its window and reaches Sent Items, whose Items raise ItemAdd, when the host delivers it after
// the user's action.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace OfficeStandIn
{
    [AddInType("Microsoft.Office.Interop.Outlook.Application")]
    public class OutlookApplication
    {
        public string Version { get; }
        /// <summary>
        /// Always true in this stub, while Outlook reports true only to a caller it trusts, such as
        /// an add-in running in its own process.
        /// </summary>
        public bool IsTrusted { get { return true; } }
        public Namespace Session { get; } = new Namespace();
        public Explorer Explorer { get; }
        public Inspector Inspector { get; private set; }
        public bool HasQuit { get; private set; }

        Delegate quit;

        /// <summary>Outlook's Quit event (beside its Quit method).</summary>
        public void add_Quit(Delegate handler) { quit = Delegate.Combine(quit, handler); }
        public void remove_Quit(Delegate handler) { quit = Delegate.Remove(quit, handler); }

        public OutlookApplication(string version)
        {
            Version = version;
            Explorer = Com.New<Explorer>();
        }

        public Explorer ActiveExplorer() { return Explorer; }

        /// <summary>Outlook quits: its Quit event is raised.</summary>
        public void Quit()
        {
            HasQuit = true;
            Console.WriteLine("outlook: quit");
            if (quit != null) quit.DynamicInvoke();
        }

        public Inspector Open(object item)
        {
            Inspector = Com.New<Inspector>(item);
            return Inspector;
        }

        public void CloseInspector() { Inspector = null; }

        /// <summary>Sends what the user sent: each mail closes where it was written and reaches Sent Items, unless it is deleted after submit.</summary>
        public void DeliverSentMail()
        {
            foreach (MailItem mail in Session.Outbox.ToList())
            {
                Session.Outbox.Remove(mail);
                if (Inspector != null && Inspector.CurrentItem == mail) CloseInspector();
                if (Explorer.ActiveInlineResponse == mail) Explorer.ActiveInlineResponse = null;
                Console.WriteLine("outlook: sent \"{0}\" to {1}", mail.Subject, string.Join(";", mail.Recipients.All.Select(r => r.Address)));
                if (!mail.DeleteAfterSubmit) Session.SentMail.Items.Add(mail);
            }
        }
    }

    public class Namespace
    {
        public Categories Categories { get; } = Com.New<Categories>();
        public Store Store { get; }
        public Folder Inbox { get; }
        public Folder Drafts { get; }
        public Folder SentMail { get; }
        public Folder Tasks { get; }
        public Folder Calendar { get; }
        public Folder Notes { get; }
        internal readonly List<MailItem> Outbox = new List<MailItem>();

        public Namespace()
        {
            Store = new Store(this);
            Inbox = new Folder(this, "Inbox");
            Drafts = new Folder(this, "Drafts");
            SentMail = new Folder(this, "Sent Items");
            Tasks = new Folder(this, "Tasks");
            Calendar = new Folder(this, "Calendar");
            Notes = new Folder(this, "Notes");
        }

        /// <summary>The default folder by Outlook's number: the add-in asks for 5, Sent Items.</summary>
        public Folder GetDefaultFolder(int folderType)
        {
            // Only 5 (olFolderSentMail) is served here, and other numbers throw; Outlook also
            // gives Inbox 6, Calendar 9, Notes 12, Tasks 13, Drafts 16 and more.
            if (folderType != 5) throw new COMException("No default folder " + folderType);
            return SentMail;
        }
    }

    public class Store
    {
        readonly Namespace session;
        public Store(Namespace session) { this.session = session; PropertyAccessor = new PropertyAccessor(Property); }
        public PropertyAccessor PropertyAccessor { get; }
        public Folder GetDefaultFolder(int folderType) { return session.GetDefaultFolder(folderType); }

        object Property(string name)
        {
            // Only the Sent Items entry id is known here, as the ASCII bytes of a text id rather
            // than a binary MAPI entry id; Outlook answers any property the store holds.
            if (name.EndsWith("0x35E40102")) return System.Text.Encoding.ASCII.GetBytes(session.SentMail.EntryID); // the Sent Items folder's entry id
            throw new COMException("No property " + name);
        }
    }

    /// <summary>MAPI properties by their schema name.</summary>
    public class PropertyAccessor
    {
        readonly Func<string, object> get;
        public PropertyAccessor(Func<string, object> get) { this.get = get; }
        public object GetProperty(string schemaName) { return get(schemaName); }
    }

    public class Folder
    {
        readonly Namespace session;

        public Folder(Namespace session, string name)
        {
            this.session = session;
            Name = name;
            EntryID = "FOLDER-" + name.ToUpperInvariant().Replace(' ', '-');
            Items = Com.New<Items>(this);
        }

        public string Name { get; }
        public string EntryID { get; }
        public Store Store { get { return session.Store; } }
        public Items Items { get; }
    }

    [AddInType("Microsoft.Office.Interop.Outlook.Items")]
    public class Items
    {
        readonly Folder folder;
        readonly List<object> items = new List<object>();
        Delegate itemAdd;

        public Items(Folder folder) { this.folder = folder; }

        /// <summary>The ItemAdd event.</summary>
        public void add_ItemAdd(Delegate handler) { itemAdd = Delegate.Combine(itemAdd, handler); }
        public void remove_ItemAdd(Delegate handler) { itemAdd = Delegate.Remove(itemAdd, handler); }

        public int Count { get { return items.Count; } }

        /// <summary>
        /// Takes an existing item and files it in this folder, whereas Outlook's Items.Add creates
        /// a new item of a given type.
        /// </summary>
        public void Add(OutlookItem item)
        {
            item.Parent = folder;
            items.Add(item);
            if (itemAdd != null) itemAdd.DynamicInvoke(item);
        }

        internal void Remove(OutlookItem item) { items.Remove(item); }
    }

    [AddInType("Microsoft.Office.Interop.Outlook.Categories")]
    public class Categories : IEnumerable
    {
        readonly List<Category> categories = new List<Category>();

        public object this[object Index]
        {
            get { return Index is int ? categories[(int)Index - 1] : categories.FirstOrDefault(c => c.Name == (string)Index); }
        }

        /// <summary>
        /// Color and ShortcutKey are ignored here, while Outlook stores them on the new category.
        /// </summary>
        public object Add(string Name, object Color, object ShortcutKey)
        {
            if (categories.Any(c => c.Name == Name)) throw new ArgumentException("The category exists: " + Name);
            var category = Com.New<Category>();
            category.Name = Name;
            categories.Add(category);
            Console.WriteLine("outlook: category \"{0}\" added", Name);
            return category;
        }

        public IEnumerator GetEnumerator() { return categories.GetEnumerator(); }
    }

    [AddInType("Microsoft.Office.Interop.Outlook.Category")]
    public class Category
    {
        public string Name { get; set; }
    }

    /// <summary>What every item has: its class number, entry id, session and folder.</summary>
    public abstract class OutlookItem
    {
        static int lastId;

        protected OutlookItem(Namespace session, int itemClass)
        {
            Session = session;
            Class = itemClass;
            EntryId = "ITEM-" + (++lastId);
        }

        public int Class { get; }
        public string EntryId { get; }
        public Namespace Session { get; }
        public Folder Parent { get; internal set; }
        public string Subject { get; set; } = "";
        public string Body { get; set; } = "";
        public string Categories { get; set; } = "";
        public int Importance { get; set; } = 1;

        public void Save() { Console.WriteLine("outlook: \"{0}\" saved, categories \"{1}\"", Subject, Categories); }

        /// <summary>
        /// Only removes the item from its folder, whereas Outlook moves it to Deleted Items.
        /// </summary>
        public void Delete()
        {
            if (Parent != null) Parent.Items.Remove(this);
            Console.WriteLine("outlook: \"{0}\" deleted", Subject);
        }
    }

    /// <summary>A mail (class 43) or a post (class 45).</summary>
    [AddInType("Microsoft.Office.Interop.Outlook.MailItem")]
    public class MailItem : OutlookItem
    {
        public MailItem(Namespace session, bool post = false) : base(session, post ? 45 : 43) { }

        public string SenderEmailAddress { get; set; } = "";
        /// <summary>
        /// Fixed to SMTP here, while Outlook gives EX for an Exchange sender.
        /// </summary>
        public string SenderEmailType { get { return "SMTP"; } }
        public AddressEntry Sender { get { return new AddressEntry(); } }
        public Recipients Recipients { get; } = new Recipients();
        public string HTMLBody { get; set; } = "";
        public Attachments Attachments { get; } = new Attachments();
        public bool DeleteAfterSubmit { get; set; }
        public bool Sent { get; private set; }

        public void SaveAs(string path)
        {
            // Outlook writes the format its optional second argument names, a .msg by default;
            // this stub writes three header lines and the HTML body as plain text.
            File.WriteAllText(path, "From: " + SenderEmailAddress + "\r\nTo: " + string.Join(";", Recipients.All.Select(r => r.Address)) + "\r\nSubject: " + Subject + "\r\n\r\n" + HTMLBody);
            Console.WriteLine("outlook: \"{0}\" saved as {1}", Subject, path);
        }

        public void Send()
        {
            if (Sent) throw new COMException("The item has been sent.");
            Sent = true;
            if (Parent != null) Parent.Items.Remove(this);
            Session.Outbox.Add(this);
        }
    }

    public class TaskItem : OutlookItem
    {
        public TaskItem(Namespace session) : base(session, 48) { }
        /// <summary>Outlook's "no date" is 4501-01-01.</summary>
        public DateTime StartDate { get; set; } = new DateTime(4501, 1, 1);
    }

    public class AppointmentItem : OutlookItem
    {
        public AppointmentItem(Namespace session) : base(session, 26) { }
        public string Location { get; set; } = "";
        public bool AllDayEvent { get; set; }
        public DateTime Start { get; set; }
        public DateTime End { get; set; }
    }

    public class NoteItem : OutlookItem
    {
        public NoteItem(Namespace session) : base(session, 44) { }
    }

    public class AddressEntry
    {
        /// <summary>Plain internet addresses: no Exchange user or distribution list behind them.</summary>
        public object GetExchangeUser() { return null; }
        public object GetExchangeDistributionList() { return null; }
    }

    public class Recipient
    {
        public Recipient(string address) { Address = address; }
        public string Address { get; }
        /// <summary>1 To, 2 Cc, 3 Bcc (the add-in sets it as its OlMailRecipientType).</summary>
        public object Type { get; set; } = 1;
        public bool Resolved { get; private set; }
        public AddressEntry AddressEntry { get { return new AddressEntry(); } }

        public bool Resolve()
        {
            // Counts as resolved just by containing an @, where Outlook checks the name against
            // its address books.
            Resolved = Address.Contains("@");
            Console.WriteLine("outlook: recipient {0} ({1}) {2}", Address, new[] { "", "To", "Cc", "Bcc" }[Convert.ToInt32(Type)], Resolved ? "resolved" : "not resolved");
            return Resolved;
        }
    }

    public class Recipients
    {
        internal readonly List<Recipient> All = new List<Recipient>();
        public int Count { get { return All.Count; } }
        public Recipient this[int index] { get { return All[index - 1]; } }

        public Recipient Add(string name)
        {
            var recipient = new Recipient(name);
            All.Add(recipient);
            return recipient;
        }
    }

    public class Attachment
    {
        public Attachment(string contentId, byte[] data)
        {
            PropertyAccessor = new PropertyAccessor(name =>
                name.EndsWith("0x3712001E") && contentId != null ? contentId : name.EndsWith("0x37010102") ? (object)data : throw new COMException("No property " + name));
        }

        public PropertyAccessor PropertyAccessor { get; }
    }

    public class Attachments
    {
        internal readonly List<Attachment> All = new List<Attachment>();
        public int Count { get { return All.Count; } }
        public Attachment this[int index] { get { return All[index - 1]; } }
        public void Add(Attachment attachment) { All.Add(attachment); }
    }

    /// <summary>The ribbon's commands run on a window (ExecuteMso): here only sending.</summary>
    public class CommandBars
    {
        readonly Func<MailItem> mailBeingWritten;
        public CommandBars(Func<MailItem> mailBeingWritten) { this.mailBeingWritten = mailBeingWritten; }

        public void ExecuteMso(string idMso)
        {
            // Only SendDefault runs here; Outlook runs any built-in command whose control is
            // enabled.
            if (idMso != "SendDefault" || mailBeingWritten() == null) throw new COMException("The command " + idMso + " is not available.");
            mailBeingWritten().Send();
        }
    }

    public class Selection
    {
        readonly List<object> items;
        public Selection(IEnumerable<object> items) { this.items = items.ToList(); }
        public int Count { get { return items.Count; } }
        public object this[int index] { get { return items[index - 1]; } }
    }

    /// <summary>The main window (class 34): the selected items and a mail written inline.</summary>
    [AddInType("PyramidCRMConnect2.IOleWindow")]
    public class Explorer
    {
        public Explorer()
        {
            CommandBars = new CommandBars(() => ActiveInlineResponse);
        }

        public int Class { get { return 34; } }
        public List<object> Selected { get; } = new List<object>();
        public Selection Selection { get { return new Selection(Selected); } }
        public MailItem ActiveInlineResponse { get; set; }
        public CommandBars CommandBars { get; }
        /// <summary>
        /// Gives a fixed number rather than a window handle, as IOleWindow.GetWindow gives in
        /// Outlook.
        /// </summary>
        public IntPtr GetWindow() { return new IntPtr(34); }
    }

    /// <summary>An item's own window (class 35).</summary>
    [AddInType("PyramidCRMConnect2.IOleWindow")]
    public class Inspector
    {
        public Inspector(object item)
        {
            CurrentItem = item;
            CommandBars = new CommandBars(() => CurrentItem as MailItem);
        }

        public int Class { get { return 35; } }
        public object CurrentItem { get; }
        public CommandBars CommandBars { get; }
        public IntPtr GetWindow() { return new IntPtr(35); }
    }
}
