// Stand-in for Pyramid's CRM server object (ProgId Pyramid.PBS), which cannot be had: the members the
// add-in's Pyramid class calls. It prints every event with the values pushed for it, so a run shows what
// the CRM received. In the Pyramid folder it is started on:
//   contacts.txt, customers.txt, staff.txt   the addresses that the e-mail pickers answer, one a line
//   Mail\                                    where mails are saved (made when asked for)
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace PyramidServer
{
    /// <summary>Values by (handle, slot), as the server's Param properties are indexed.</summary>
    public class Params<T>
    {
        readonly Dictionary<Tuple<int, int>, T> values = new Dictionary<Tuple<int, int>, T>();

        public T this[int handle, int slot]
        {
            get { T value; values.TryGetValue(Tuple.Create(handle, slot), out value); return value; }
            set { values[Tuple.Create(handle, slot)] = value; }
        }
    }

    [ProgId("Pyramid.PBS")]
    public class Server
    {
        static int lastHandle;
        string folder;
        readonly List<object> pushed = new List<object>();

        public Params<bool> ParamB { get; } = new Params<bool>();
        public Params<string> ParamW { get; } = new Params<string>();
        public Params<int> ParamI { get; } = new Params<int>();

        /// <summary>Starts the server on the Pyramid folder and answers the CRM module's handle.</summary>
        public int LoadServer(string pyramidFolder)
        {
            folder = pyramidFolder;
            Print("LoadServer(" + Quote(pyramidFolder) + ")");
            return ++lastHandle;
        }

        public void UnloadServer()
        {
            Print("UnloadServer()");
            folder = null;
        }

        public void SetParent(int handle, IntPtr parentWindow) { }

        public void PushInt(int handle, int value) { pushed.Add(value); }

        public void PushString(int handle, string value) { pushed.Add(value); }

        public void PushBool(int handle, bool value) { pushed.Add(value); }

        /// <summary>Runs an event with the values pushed for it: 1 for the events the CRM knows.</summary>
        public int ExecuteEvent(int handle, string eventName)
        {
            Print(eventName + "(" + string.Join(", ", pushed.Select(Quote)) + ")");
            var values = pushed.ToArray();
            pushed.Clear();
            switch (eventName)
            {
                case "Login":
                    ParamB[handle, 0] = true;
                    return 1;
                case "PickContactEmail": return Pick(handle, "contacts.txt");
                case "PickCustomerEmail": return Pick(handle, "customers.txt");
                case "PickStaffEmail": return Pick(handle, "staff.txt");
                case "GetEmailSavePath":
                    Directory.CreateDirectory(Path.Combine(folder, "Mail"));
                    ParamB[handle, 0] = true;
                    ParamW[handle, 0] = "Mail";
                    return 1;
                case "Logout":
                case "StartProgram":
                case "StartProgramWithReference":
                case "ActivityFromMail":
                case "ActivityFromTask":
                case "ActivityFromAppointment":
                case "ActivityFromWordOrExcel":
                    return 1;
                default:
                    return 0;
            }
        }

        int Pick(int handle, string addressFile)
        {
            string file = Path.Combine(folder, addressFile);
            string[] addresses = File.Exists(file) ? File.ReadAllLines(file).Where(a => a.Trim() != "").ToArray() : new string[0];
            ParamB[handle, 0] = addresses.Length > 0;
            ParamW[handle, 0] = string.Join(";", addresses);
            Print("  picked " + Quote(ParamW[handle, 0]));
            return 1;
        }

        public void ExecuteDlg(IntPtr parentWindow, string dialog, int mode, int flags)
        {
            Print("ExecuteDlg(" + Quote(dialog) + ", " + mode + ", " + flags + ")");
        }

        /// <summary>A value as printed: a string in quotes, with its \x0001 separators shown as |.</summary>
        static string Quote(object value)
        {
            return value is string ? "\"" + ((string)value).Replace('\x0001', '|') + "\"" : Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture);
        }

        static void Print(string line)
        {
            Console.WriteLine("pbs: " + line);
        }
    }
}
