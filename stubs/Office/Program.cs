// Example program doing Office's part for the add-in: started with Outlook, Word or Excel and the
// add-in's dll, it connects the add-in, prints its ribbon and takes typed commands for what a user does.
using System;
using System.IO;
using System.Linq;

namespace OfficeStandIn
{
    public static class Program
    {
        const string Help = @"Commands (fields separated by |):
  mail SENDER|RECIPIENTS;...|SUBJECT|HTML[|CID=IMAGEFILE]   a received mail, selected
  post SENDER|SUBJECT|HTML                                  a post, selected
  task SUBJECT|BODY|IMPORTANCE 0-2|START yyyy-mm-dd or empty
  appointment SUBJECT|BODY|IMPORTANCE|LOCATION|ALLDAY true/false|START|END   (yyyy-mm-dd HH:mm)
  note TEXT
  open                    opens the selected item in its own window
  new [inline] [RECIPIENTS;...|SUBJECT|HTML]   starts a new mail, in its own window or inline
  close                   closes the item's window
  send                    sends the mail being written
  click ID                clicks a ribbon control
  tick ID / untick ID     ticks or unticks a check box
  pick ID ITEM            picks a drop-down or gallery item (its id or index)
  type ID TEXT            types text into a combo box
  ribbon                  prints the ribbon again
  quit";

        public static int Main(string[] args)
        {
            if (args.Length < 2 || args.Length > 3)
            {
                Console.WriteLine("usage: Office.exe Outlook|Word|Excel PyramidCRMConnect2.dll [OUTLOOK-VERSION, e.g. 14.0.0.0]\n\n" + Help);
                return 2;
            }
            var host = args.Length == 3 ? new Host(args[0], args[1], args[2]) : new Host(args[0], args[1]);
            Console.WriteLine(host.Outlook != null ? Help : Help.Split('\n').First() + "\n  click ID, tick ID, untick ID, pick ID ITEM, type ID TEXT, ribbon, quit");
            string line;
            while ((line = Console.ReadLine()) != null)
            {
                string[] words = line.Trim().Split(new[] { ' ' }, 2);
                string rest = words.Length > 1 ? words[1] : "";
                string[] fields = rest.Split('|');
                try
                {
                    switch (words[0])
                    {
                        case "": break;
                        case "mail":
                        case "post":
                            MailItem mail = words[0] == "post" ? host.ReceiveMail(fields[0], "", fields[1], fields[2], true) : host.ReceiveMail(fields[0], fields[1], fields[2], fields[3]);
                            foreach (string attachment in fields.Skip(4))
                            {
                                string[] cidFile = attachment.Split(new[] { '=' }, 2);
                                mail.Attachments.Add(new Attachment(cidFile[0], File.ReadAllBytes(cidFile[1])));
                            }
                            break;
                        case "task": host.AddTask(fields[0], fields[1], int.Parse(fields[2]), fields[3] == "" ? (DateTime?)null : DateTime.Parse(fields[3])); break;
                        case "appointment": host.AddAppointment(fields[0], fields[1], int.Parse(fields[2]), fields[3], bool.Parse(fields[4]), DateTime.Parse(fields[5]), DateTime.Parse(fields[6])); break;
                        case "note": host.AddNote(rest); break;
                        case "open": host.Open(); break;
                        case "new":
                            bool inline = rest == "inline" || rest.StartsWith("inline ");
                            fields = (inline ? rest.Substring(6).Trim() : rest).Split('|');
                            host.NewMail(inline, fields[0], fields.ElementAtOrDefault(1) ?? "", fields.ElementAtOrDefault(2) ?? "");
                            break;
                        case "close": host.CloseInspector(); break;
                        case "send": host.Send(); break;
                        case "click": host.Click(rest); break;
                        case "tick": host.Tick(rest, true); break;
                        case "untick": host.Tick(rest, false); break;
                        case "pick": host.Pick(rest.Split(' ')[0], rest.Split(new[] { ' ' }, 2)[1]); break;
                        case "type": host.Type(rest.Split(' ')[0], rest.Split(new[] { ' ' }, 2).ElementAtOrDefault(1) ?? ""); break;
                        case "ribbon": host.Ribbon.Print(); break;
                        case "quit": host.Quit(); return 0;
                        default: Console.WriteLine(Help); break;
                    }
                }
                catch (Exception e)
                {
                    // An exception thrown by an add-in callback arrives wrapped by reflection, so
                    // its inner message is printed and the loop goes on. Office itself shows no
                    // such error unless the option to show add-in user interface errors is turned
                    // on.
                    Console.WriteLine("error: " + (e.InnerException ?? e).Message);
                }
                // The add-in may have quit Outlook (to restart it after an update).
                if (host.Outlook != null && host.Outlook.HasQuit) break;
            }
            host.Quit();
            return 0;
        }
    }
}
