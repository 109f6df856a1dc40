// Part of the stand-in for the Redemption (Outlook MAPI) COM library: plays the user's Outlook.
//   create <path.pst> [display name]  makes a PST with the default folders and items of each type
//   change <path.pst>                 adds, changes, moves and deletes items and renames a folder
//   setup [version]                   writes into the registry what an installed Outlook leaves
using System;
using System.IO;
using System.Linq;
using Microsoft.Win32;
using Redemption;

namespace PstTool
{
    internal static class Program
    {
        private const string Appointment = "{00062002-0000-0000-C000-000000000046}";
        private const string Task = "{00062003-0000-0000-C000-000000000046}";
        private const string Address = "{00062004-0000-0000-C000-000000000046}";
        private const string Log = "{0006200A-0000-0000-C000-000000000046}";
        private const string NoteSet = "{0006200E-0000-0000-C000-000000000046}";

        private const int PR_IMPORTANCE = 0x00170003;
        private const int PR_SUBJECT = 0x0037001F;
        private const int PR_SENSITIVITY = 0x00360003;
        private const int PR_CLIENT_SUBMIT_TIME = 0x00390040;
        private const int PR_START_DATE = 0x00600040;
        private const int PR_END_DATE = 0x00610040;
        private const int PR_SENDER_NAME = 0x0C1A001F;
        private const int PR_SENDER_EMAIL_ADDRESS = 0x0C1F001F;
        private const int PR_DISPLAY_TO = 0x0E04001F;
        private const int PR_MESSAGE_DELIVERY_TIME = 0x0E060040;
        private const int PR_BODY = 0x1000001F;
        private const int PR_ATTR_HIDDEN = 0x10F4000B;
        private const int PR_RESOURCE_FLAGS = 0x30090003;
        private const int PR_DISPLAY_NAME = 0x3001001F;
        private const int PR_GIVEN_NAME = 0x3A06001F;
        private const int PR_BUSINESS_TELEPHONE_NUMBER = 0x3A08001F;
        private const int PR_HOME_TELEPHONE_NUMBER = 0x3A09001F;
        private const int PR_SURNAME = 0x3A11001F;
        private const int PR_COMPANY_NAME = 0x3A16001F;
        private const int PR_MOBILE_TELEPHONE_NUMBER = 0x3A1C001F;

        private static RDOStore _store;

        private static int Main(string[] args)
        {
            try {
                string command = args.Length > 0 ? args[0].ToLowerInvariant() : "";
                if (command == "create" && args.Length >= 2) return Create(args[1], args.Length > 2 ? args[2] : null);
                if (command == "change" && args.Length >= 2) return Change(args[1]);
                if (command == "setup") return Setup(args.Length > 1 ? args[1] : "16");
                Console.Error.WriteLine("usage: PstTool create <path.pst> [display name] | change <path.pst> | setup [outlook version, e.g. 16]");
                return 2;
            } catch (Exception ex) {
                Console.Error.WriteLine(ex.Message);
                return 1;
            }
        }

        private static int Setup(string version)
        {
            // Setup writes only these four values. An installed Outlook also registers its COM
            // class, with a CLSID under Outlook.Application and under the versioned ProgID that
            // CurVer names. So code that only reads these keys sees Outlook as installed and as
            // the default mail client, but starting Outlook through COM finds no class to create.
            using (RegistryKey key = Registry.ClassesRoot.CreateSubKey("Outlook.Application")) key.SetValue("", "Microsoft Outlook");
            using (RegistryKey key = Registry.ClassesRoot.CreateSubKey(@"Outlook.Application\CurVer")) key.SetValue("", "Outlook.Application." + version);
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(@"Software\Clients\Mail")) key.SetValue("", "Microsoft Outlook");
            // Bitness is always x64 here, whatever the version argument. Office records x86 or x64
            // under this key to match the build that was actually installed.
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(@"Software\Microsoft\Office\" + version + @".0\Outlook")) key.SetValue("Bitness", "x64");
            Console.WriteLine("Outlook " + version + " registered as the default mail client");
            return 0;
        }

        private static int Create(string path, string displayName)
        {
            if (File.Exists(path)) throw new IOException(path + " exists");
            _store = new RDOSession().LogonPstStore(path, null, displayName);
            RDOFolder root = _store.IPMRootFolder;
            DateTime today = DateTime.UtcNow.Date;

            RDOFolder inbox = Folder(root, "Inbox", rdoDefaultFolders.olFolderInbox);
            RDOFolder sent = Folder(root, "Sent Items", rdoDefaultFolders.olFolderSentMail);
            Folder(root, "Drafts", rdoDefaultFolders.olFolderDrafts);
            Folder(root, "Outbox", rdoDefaultFolders.olFolderOutbox);
            Folder(root, "Junk E-mail", rdoDefaultFolders.olFolderJunk);
            RDOFolder calendar = Folder(root, "Calendar", rdoDefaultFolders.olFolderCalendar);
            RDOFolder contacts = Folder(root, "Contacts", rdoDefaultFolders.olFolderContacts);
            RDOFolder tasks = Folder(root, "Tasks", rdoDefaultFolders.olFolderTasks);
            RDOFolder journal = Folder(root, "Journal", rdoDefaultFolders.olFolderJournal);
            RDOFolder notes = Folder(root, "Notes", rdoDefaultFolders.olFolderNotes);
            RDOFolder projects = inbox.Folders.Add("Projects");
            RDOFolder posts = root.Folders.Add("Team Posts", "IPF.Post");
            root.Folders.Add("Quick Step Settings")[PR_ATTR_HIDDEN] = true;

            Mail(inbox, "Welcome to the team", "Anna Berg", "anna.berg@example.com", today.AddDays(-2).AddHours(9), false, 0);
            Mail(inbox, "RE: Budget for the second quarter", "Carl Dahl", "carl.dahl@example.com", today.AddDays(-5).AddHours(14), true, 0);
            Mail(inbox, "Medical appointment", "Dr. Eva Frost", "eva.frost@example.org", today.AddDays(-9).AddHours(8), false, 2);
            Mail(inbox, "Meeting notes", "Gustav Holm", "gustav.holm@example.com", today.AddMonths(-3).AddHours(11), false, 0);
            Mail(inbox, "Old newsletter", "News", "news@example.net", today.AddMonths(-14).AddHours(7), false, 0);
            Mail(projects, "Project plan draft", "Ines Jung", "ines.jung@example.com", today.AddDays(-20).AddHours(10), false, 0);
            Mail(projects, "Milestones", "Ines Jung", "ines.jung@example.com", today.AddDays(-12).AddHours(16), true, 0);
            Mail(sent, "Budget figures", "Me", "me@example.com", today.AddDays(-4).AddHours(15), false, 0);
            Mail(sent, "Holiday plans", "Me", "me@example.com", today.AddDays(-30).AddHours(12), false, 0);

            Appointments(calendar, "Team meeting", "Room 1", today.AddDays(1).AddHours(9), 60);
            Appointments(calendar, "Dentist", "Main Street 4", today.AddDays(3).AddHours(13), 45);
            Appointments(calendar, "Quarterly review", "Room 2", today.AddMonths(-2).AddHours(10), 120);

            Contact(contacts, "Anna", "Berg", "Nordic Trade", "anna.berg@example.com", "anna@home.example", null, "+46 8 123 45", "+46 8 555 01", "+46 70 111 22");
            Contact(contacts, "Carl", "Dahl", "Dahl Consulting", "carl.dahl@example.com", null, null, "+46 8 222 33", null, "+46 70 333 44");
            Contact(contacts, "Eva", "Frost", "City Clinic", "eva.frost@example.org", "eva.frost@mail.example", "eva@frost.example", null, "+46 8 555 02", null);
            RDOMail form = contacts.HiddenItems.Add("IPM.Microsoft.FolderDesign.FormsDescription");
            form.Subject = "Contact form";
            form[PR_RESOURCE_FLAGS] = 1;
            form.Save();

            Tasks(tasks, "Send the report", today.AddDays(2), today.AddDays(-1), 1);
            Tasks(tasks, "Renew the licence", today.AddDays(20), today.AddDays(5), 0);
            Tasks(tasks, "Order supplies", today.AddDays(-3), today.AddDays(-10), 2);

            Journal(journal, "Call with Carl Dahl", "Phone call", today.AddDays(-5).AddHours(10), 25);
            Journal(journal, "Meeting with Anna Berg", "Meeting", today.AddDays(-2).AddHours(13), 60);

            Note(notes, "Parking: level 3, row F", 3);
            Note(notes, "Wi-Fi password is on the fridge", 1);

            Post(posts, "Lunch on Friday?", "Gustav Holm", today.AddDays(-1).AddHours(11));
            Post(posts, "New coffee machine", "Anna Berg", today.AddDays(-6).AddHours(9));

            Console.WriteLine("created " + Path.GetFullPath(path) + " (" + _store.Name + ")");
            return 0;
        }

        private static int Change(string path)
        {
            if (!File.Exists(path)) throw new FileNotFoundException(path + " does not exist");
            _store = new RDOSession().LogonPstStore(path);
            DateTime now = DateTime.UtcNow;

            RDOFolder inbox = _store.GetDefaultFolder(rdoDefaultFolders.olFolderInbox);
            // As in Create, the new inbox mail is written directly with its times set to the
            // current UTC time. It is not received through a mail transport.
            Mail(inbox, "New message " + now.ToString("yyyy-MM-dd HH:mm:ss"), "Olof Persson", "olof.persson@example.com", now, false, 0);
            Console.WriteLine("added a mail to " + inbox.Name);

            RDOMail first = inbox.Items.Cast<RDOMail>().First();
            first.Subject = first.Subject + " [edited]";
            first.UnRead = !first.UnRead;
            first.Save();
            Console.WriteLine("edited and marked " + (first.UnRead ? "unread" : "read") + ": " + first.Subject);

            RDOFolder calendar = _store.GetDefaultFolder(rdoDefaultFolders.olFolderCalendar);
            RDOMail meeting = calendar.Items.Cast<RDOMail>().FirstOrDefault();
            if (meeting != null) {
                int endTag = _store.GetIDsFromNames(Appointment, 0x820E) | 0x40;
                DateTime end = ((DateTime)meeting[endTag]).AddMinutes(30);
                meeting[endTag] = end;
                meeting[_store.GetIDsFromNames(Appointment, 0x8236) | 0x40] = end;
                meeting[PR_END_DATE] = end;
                meeting.Save();
                Console.WriteLine("made longer: " + meeting.Subject);
            }

            RDOFolder contacts = _store.GetDefaultFolder(rdoDefaultFolders.olFolderContacts);
            Contact(contacts, "Olof", "Persson", "Persson Bygg", "olof.persson@example.com", null, null, "+46 8 777 88", null, null);
            RDOMail contact = contacts.Items.Cast<RDOMail>().First();
            contact[PR_COMPANY_NAME] = contact[PR_COMPANY_NAME] + " AB";
            contact.Save();
            Console.WriteLine("added a contact and changed the company of " + contact.Subject);

            foreach (rdoDefaultFolders kind in new[] { rdoDefaultFolders.olFolderTasks, rdoDefaultFolders.olFolderNotes }) {
                RDOMail last = _store.GetDefaultFolder(kind).Items.Cast<RDOMail>().LastOrDefault();
                if (last == null) continue;
                Console.WriteLine("deleted: " + last.Subject);
                last.Delete();
            }

            RDOFolder sub = inbox.Folders.Count > 0 ? inbox.Folders[1] : null;
            if (sub != null) {
                RDOMail moved = inbox.Items.Cast<RDOMail>().Last();
                moved.Move(sub);
                Console.WriteLine("moved to " + sub.Name + ": " + moved.Subject);
                const string suffix = " (renamed)";
                string oldName = sub.Name;
                sub.Name = oldName.EndsWith(suffix) ? oldName.Substring(0, oldName.Length - suffix.Length) : oldName + suffix;
                Console.WriteLine("renamed folder " + oldName + " to " + sub.Name);
            }
            return 0;
        }

        private static RDOFolder Folder(RDOFolder parent, string name, rdoDefaultFolders kind)
        {
            RDOFolder folder = parent.Folders.Add(name, kind);
            folder.SetAsDefaultFolder((int)kind);
            return folder;
        }

        private static int Named(string set, int id, int type)
        {
            return _store.GetIDsFromNames(set, id) | type;
        }

        /// <summary>A new item with the properties Outlook gives every item.</summary>
        private static RDOMail Item(RDOFolder folder, string messageClass)
        {
            RDOMail item = folder.Items.Add(messageClass);
            item[PR_IMPORTANCE] = 1;
            item.Sensitivity = 0;
            return item;
        }

        private static void Mail(RDOFolder folder, string subject, string sender, string address, DateTime sentUtc, bool unread, int sensitivity)
        {
            RDOMail mail = Item(folder, "IPM.Note");
            mail.Subject = subject;
            mail[PR_BODY] = "Hello,\r\n\r\n" + subject + ".\r\n\r\nBest regards,\r\n" + sender;
            mail[PR_SENDER_NAME] = sender;
            mail[PR_SENDER_EMAIL_ADDRESS] = address;
            mail[PR_DISPLAY_TO] = sender == "Me" ? "Carl Dahl" : "Me";
            // The submit time, the delivery time (30 s after submit) and the Sent flag are written
            // straight onto the item. The mail therefore looks sent and delivered without passing
            // through any transport. When Outlook really sends or receives a mail, the delivery
            // time is stamped as the message arrives and is not fixed relative to the submit time.
            mail[PR_CLIENT_SUBMIT_TIME] = sentUtc;
            mail[PR_MESSAGE_DELIVERY_TIME] = sentUtc.AddSeconds(30);
                        mail.Sensitivity = sensitivity;
            mail.Sent = true;
            mail.UnRead = unread;
            mail.Save();
        }

        private static void Appointments(RDOFolder folder, string subject, string location, DateTime startUtc, int minutes)
        {
            RDOMail item = Item(folder, "IPM.Appointment");
            DateTime endUtc = startUtc.AddMinutes(minutes);
            item.Subject = subject;
            item[PR_BODY] = subject + " at " + location;
            item[Named(Appointment, 0x8208, 0x1F)] = location;
            item[Named(Appointment, 0x820D, 0x40)] = startUtc;
            item[Named(Appointment, 0x820E, 0x40)] = endUtc;
            item[Named(Appointment, 0x8213, 0x03)] = minutes;
            item[Named(Appointment, 0x8217, 0x03)] = 0;
            item[Named(Appointment, 0x8236, 0x40)] = endUtc;
            item[PR_START_DATE] = startUtc;
            item[PR_END_DATE] = endUtc;
            item.Save();
        }

        private static void Contact(RDOFolder folder, string given, string surname, string company, string email1, string email2, string email3, string business, string home, string mobile)
        {
            RDOMail item = Item(folder, "IPM.Contact");
            string fullName = given + " " + surname;
            item.Subject = fullName;
            item[PR_DISPLAY_NAME] = fullName;
            item[PR_GIVEN_NAME] = given;
            item[PR_SURNAME] = surname;
            item[PR_COMPANY_NAME] = company;
            item[Named(Address, 0x8005, 0x1F)] = surname + ", " + given;
            item[Named(Address, 0x8083, 0x1F)] = email1;
            item[Named(Address, 0x8093, 0x1F)] = email2;
            item[Named(Address, 0x80A3, 0x1F)] = email3;
            item[PR_BUSINESS_TELEPHONE_NUMBER] = business;
            item[PR_HOME_TELEPHONE_NUMBER] = home;
            item[PR_MOBILE_TELEPHONE_NUMBER] = mobile;
            item.Save();
        }

        private static void Tasks(RDOFolder folder, string subject, DateTime dueUtc, DateTime startUtc, int status)
        {
            RDOMail item = Item(folder, "IPM.Task");
            item.Subject = subject;
            item[PR_BODY] = subject;
            item[Named(Task, 0x8105, 0x40)] = dueUtc;
            item[Named(Task, 0x8104, 0x40)] = startUtc;
            item[Named(Task, 0x8101, 0x03)] = status;
            item[Named(Task, 0x8102, 0x05)] = status == 2 ? 1.0 : status == 1 ? 0.5 : 0.0;
            item[Named(Task, 0x811C, 0x0B)] = status == 2;
            item.Save();
        }

        private static void Journal(RDOFolder folder, string subject, string type, DateTime startUtc, int minutes)
        {
            RDOMail item = Item(folder, "IPM.Activity");
            item.Subject = subject;
            item[PR_BODY] = subject;
            item[Named(Log, 0x8700, 0x1F)] = type;
            item[Named(Log, 0x8706, 0x40)] = startUtc;
            item[Named(Log, 0x8707, 0x03)] = minutes;
            item[Named(Log, 0x8708, 0x40)] = startUtc.AddMinutes(minutes);
            item.Save();
        }

        private static void Note(RDOFolder folder, string text, int color)
        {
            RDOMail item = Item(folder, "IPM.StickyNote");
            item.Subject = text;
            item[PR_BODY] = text;
            item[Named(NoteSet, 0x8B00, 0x03)] = color;
            item.Save();
        }

        private static void Post(RDOFolder folder, string subject, string sender, DateTime postedUtc)
        {
            RDOMail item = Item(folder, "IPM.Post");
            item.Subject = subject;
            item[PR_BODY] = subject;
            item[PR_SENDER_NAME] = sender;
            item[PR_SENDER_EMAIL_ADDRESS] = sender.ToLowerInvariant().Replace(' ', '.') + "@example.com";
            item[PR_DISPLAY_TO] = "Team Posts";
            item[PR_CLIENT_SUBMIT_TIME] = postedUtc;
            item.Sent = true;
            item.Save();
        }
    }
}
