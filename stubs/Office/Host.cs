// Stand-in for the Office program that loads the add-in: Outlook, Word or Excel. It loads the add-in's
// dll, creates Connect by its ProgId, connects it to the program's Application and shows the ribbons the
// program shows; its methods are what a user does in that program.
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;

namespace OfficeStandIn
{
    public class Host
    {
        public const string ProgId = "PyramidCRMConnect2.Connect";

        public object Connect { get; }
        public object Application { get; }
        public Ribbon MainRibbon { get; }
        public Ribbon InspectorRibbon { get; private set; }

        public OutlookApplication Outlook { get { return Application as OutlookApplication; } }
        public WordApplication Word { get { return Application as WordApplication; } }
        public ExcelApplication Excel { get { return Application as ExcelApplication; } }

        /// <summary>Starts program (Outlook, Word or Excel) with the add-in of that dll.</summary>
        public Host(string program, string addInDll, string outlookVersion = "16.0.0.0")
        {
            Assembly addIn = Assembly.LoadFrom(Path.GetFullPath(addInDll));
            AppDomain.CurrentDomain.AssemblyResolve += (s, e) => new AssemblyName(e.Name).Name == addIn.GetName().Name ? addIn : null;
            Com.AddIn = addIn;
            Type[] types;
            try { types = addIn.GetTypes(); }
            catch (ReflectionTypeLoadException e) { types = e.Types.Where(t => t != null).ToArray(); } // e.g. WPF types, which Mono lacks
            Type connect = types.Single(t => t.GetCustomAttributes<ProgIdAttribute>().Any(p => p.Value == ProgId));
            Connect = Activator.CreateInstance(connect);

            string ribbonId;
            switch (program.ToLowerInvariant())
            {
                case "outlook": Application = Com.New<OutlookApplication>(outlookVersion); ribbonId = "Microsoft.Outlook.Explorer"; break;
                case "word": Application = new WordApplication(); ribbonId = "Microsoft.Word.Document"; break;
                case "excel": Application = new ExcelApplication(); ribbonId = "Microsoft.Excel.Workbook"; break;
                default: throw new ArgumentException("Outlook, Word or Excel, not " + program);
            }

            Array custom = new object[0];
            ((dynamic)Connect).OnConnection(Application, (dynamic)Enum.ToObject(addIn.GetType("Extensibility.ext_ConnectMode"), 1), null, ref custom); // ext_cm_Startup
            ((dynamic)Connect).OnStartupComplete(ref custom);
            MainRibbon = LoadRibbon(ribbonId, () => Outlook != null ? Outlook.Explorer : Word != null ? (object)Word.Window : Excel.Window);
        }

        Ribbon LoadRibbon(string ribbonId, Func<object> context)
        {
            string xml = ((dynamic)Connect).GetCustomUI(ribbonId);
            return xml == "" ? null : Com.New<Ribbon>(Connect, ribbonId, xml, context);
        }

        /// <summary>The ribbon the user works on: the open item's, else the main window's.</summary>
        public Ribbon Ribbon { get { return Outlook != null && Outlook.Inspector != null ? InspectorRibbon : MainRibbon; } }

        public void Click(string id) { Act(id, () => Ribbon.Click(id)); }
        public void Tick(string id, bool pressed) { Act(id, () => Ribbon.Tick(id, pressed)); }
        public void Pick(string id, string item) { Act(id, () => Ribbon.Pick(id, item)); }
        public void Type(string id, string text) { Act(id, () => Ribbon.Type(id, text)); }

        /// <summary>The user acts on a control of the ribbon shown, if it holds one of that id.</summary>
        void Act(string id, Action action)
        {
            if (Ribbon != null && Ribbon.Holds(id)) Act(action);
            else Console.WriteLine("the ribbon shown has no control {0}", id);
        }

        /// <summary>After each user action Outlook goes on with what it was asked: sending.</summary>
        void Act(Action action)
        {
            action();
            if (Outlook != null) Outlook.DeliverSentMail();
        }

        // Outlook: items arrive in their folders and are selected in the main window.

        OutlookItem Select(Folder folder, OutlookItem item)
        {
            folder.Items.Add(item);
            Outlook.Explorer.Selected.Clear();
            Outlook.Explorer.Selected.Add(item);
            Console.WriteLine("outlook: \"{0}\" selected in {1}", item.Subject, folder.Name);
            return item;
        }

        MailItem Compose(string recipients, string subject, string html, bool post = false)
        {
            var mail = Com.New<MailItem>(Outlook.Session, post);
            mail.Subject = subject;
            mail.HTMLBody = html;
            foreach (string recipient in recipients.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries)) mail.Recipients.Add(recipient);
            return mail;
        }

        public MailItem ReceiveMail(string sender, string recipients, string subject, string html, bool post = false)
        {
            MailItem mail = Compose(recipients, subject, html, post);
            mail.SenderEmailAddress = sender;
            return (MailItem)Select(Outlook.Session.Inbox, mail);
        }

        public TaskItem AddTask(string subject, string body, int importance, DateTime? start)
        {
            var task = new TaskItem(Outlook.Session) { Subject = subject, Body = body, Importance = importance };
            if (start.HasValue) task.StartDate = start.Value;
            return (TaskItem)Select(Outlook.Session.Tasks, task);
        }

        public AppointmentItem AddAppointment(string subject, string body, int importance, string location, bool allDay, DateTime start, DateTime end)
        {
            var appointment = new AppointmentItem(Outlook.Session) { Subject = subject, Body = body, Importance = importance, Location = location, AllDayEvent = allDay, Start = start, End = end };
            return (AppointmentItem)Select(Outlook.Session.Calendar, appointment);
        }

        public NoteItem AddNote(string text)
        {
            return (NoteItem)Select(Outlook.Session.Notes, new NoteItem(Outlook.Session) { Subject = text, Body = text });
        }

        /// <summary>Opens the selected item in its own window, with the ribbon of its kind.</summary>
        public Inspector Open()
        {
            object item = Outlook.Explorer.Selected.Single();
            Inspector inspector = Outlook.Open(item);
            string ribbonId = item is AppointmentItem ? "Microsoft.Outlook.Appointment" : item is TaskItem ? "Microsoft.Outlook.Task" : item is NoteItem ? "Microsoft.Outlook.Note"
                : ((MailItem)item).Class == 45 ? "Microsoft.Outlook.Post.Read"
                : ((MailItem)item).Sent || ((MailItem)item).Parent == Outlook.Session.Drafts ? "Microsoft.Outlook.Mail.Compose" : "Microsoft.Outlook.Mail.Read";
            InspectorRibbon = LoadRibbon(ribbonId, () => inspector);
            return inspector;
        }

        /// <summary>Starts a new mail, as written so far: in its own window, or inline in the main window's reading pane.</summary>
        public MailItem NewMail(bool inline, string recipients = "", string subject = "", string html = "")
        {
            MailItem mail = Compose(recipients, subject, html);
            Outlook.Session.Drafts.Items.Add(mail);
            if (inline) Outlook.Explorer.ActiveInlineResponse = mail;
            else
            {
                Outlook.Explorer.Selected.Clear();
                Outlook.Explorer.Selected.Add(mail);
                Open();
            }
            return mail;
        }

        /// <summary>The mail being written: in the open window, else inline.</summary>
        public MailItem MailBeingWritten
        {
            get { return Outlook.Inspector != null ? Outlook.Inspector.CurrentItem as MailItem : Outlook.Explorer.ActiveInlineResponse; }
        }

        public void Send()
        {
            Act(() => MailBeingWritten.Send());
        }

        public void CloseInspector()
        {
            Outlook.CloseInspector();
            InspectorRibbon = null;
            Outlook.Explorer.ActiveInlineResponse = null;
        }

        /// <summary>The program ends: Outlook raises Quit, then the add-in is disconnected.</summary>
        public void Quit()
        {
            if (Outlook != null && !Outlook.HasQuit) Outlook.Quit();
            Array custom = new object[0];
            ((dynamic)Connect).OnBeginShutdown(ref custom);
            ((dynamic)Connect).OnDisconnection((dynamic)Enum.ToObject(Com.AddIn.GetType("Extensibility.ext_DisconnectMode"), 0), ref custom); // ext_dm_HostShutdown
        }
    }
}
