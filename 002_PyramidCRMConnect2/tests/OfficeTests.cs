/*
 * Drives the add-in inside an Office Host as a user would, clicking, picking, typing and ticking
 * controls in Outlook, Word or Excel, and checks the pbs calls, saved files, recipients, fields
 * and settings that follow. Start creates the Host for a program with the add-in dll and an
 * Outlook version and returns what was written meanwhile; Do returns the output of one action.
 * host is set only by Start, so each test calls Start before any Do or host call.
 */
using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using OfficeStandIn;
using Xunit;

namespace PyramidCRMConnect2.Tests
{
    /// <summary>What the add-in does in the stand-in Office, as a user works there.</summary>
    public class OfficeTests : Scratch
    {
        /// <summary>
        /// Null until Start runs; each test gets its own.
        /// </summary>
        Host host;

        string Start(string program, string outlookVersion = "16.0.0.0")
        {
            return Output.Of(() => host = new Host(program, AddInDll, outlookVersion));
        }

        string Do(Action action)
        {
            return Output.Of(action);
        }

        [Fact]
        public void CopyToPyramidOfReceivedMailPushesItsFields()
        {
            Start("Outlook");
            // The body refers twice to cid:logo; both references must become a data URI holding
            // the base64 form of the bytes 1, 2, 3 of the attachment named logo, while the unnamed
            // attachment is not put into the body.
            MailItem mail = host.ReceiveMail("anna@kund.se", "me@firma.se", "Offert", "<p><img width=1 src=\"cid:logo\"><img src=\"cid:logo\"></p>");
            mail.Attachments.Add(new Attachment(null, new byte[] { 9 }));
            mail.Attachments.Add(new Attachment("logo", new byte[] { 1, 2, 3 }));

            string output = Do(() => host.Click("CopyToPyramid"));

            // Single requires exactly one .msg in the Mail folder under PyramidFolder; its path is
            // the fifth argument of the call below.
            string msg = Directory.GetFiles(Path.Combine(PyramidFolder, "Mail"), "*.msg").Single();
            // Arguments in push order: entry id, sender, subject, body with images inlined, saved
            // file, and False for a received mail.
            Assert.Contains("pbs: ActivityFromMail(\"" + mail.EntryId + "\", \"anna@kund.se\", \"Offert\", \"<p><img width=1 src=\"data:;base64,AQID\"><img src=\"data:;base64,AQID\"></p>\", \"" + msg + "\", False)", output);
            Assert.Contains("Subject: Offert", File.ReadAllText(msg));
        }

        [Fact]
        public void CopyToPyramidOfTaskAndAppointmentPushesTheirFields()
        {
            Start("Outlook");
            // The task's priority 2 arrives as "H" and the appointment's 0 as "L"; appointment
            // times are pushed as date then hour and minute, so 10:00 is "10.00" and 11:30 is
            // "11.30".
            TaskItem task = host.AddTask("Ring", "Ring kunden", 2, null);
            string output = Do(() => host.Click("CopyToPyramid"));
            AppointmentItem appointment = host.AddAppointment("Möte", "Agenda", 0, "Rum 1", true, new DateTime(2026, 12, 21, 10, 0, 0), new DateTime(2026, 12, 21, 11, 30, 0));
            output += Do(() => host.Click("CopyToPyramid"));

            Assert.Contains("pbs: ActivityFromTask(\"" + task.EntryId + "\", \"Ring\", \"Ring kunden\", \"H\", \"\")", output);
            Assert.Contains("\"Agenda\", \"L\", \"Rum 1\", True, \"261221\", \"10.00\", \"261221\", \"11.30\")", output);
        }

        [Fact]
        public void CopyToPyramidWithNothingSelectedShowsItsDialog()
        {
            Start("Outlook");
            string output = Do(() => host.Click("CopyToPyramid"));
            // With nothing selected only the dialog appears and no ActivityFrom event is sent.
            Assert.Contains("Inget är markerat.", output);
            Assert.DoesNotContain("ActivityFrom", output);
        }

        [Fact]
        public void CentralOpensWithTheSelectedMailsAddresses()
        {
            Start("Outlook");
            host.ReceiveMail("anna@kund.se", "me@firma.se", "Offert", "");
            string output = Do(() => host.Click("CustomerCentral"));
            // The sender's address of the selected mail is passed as the reference of the program
            // call.
            Assert.Contains("pbs: StartProgramWithReference(8010, 1, \"anna@kund.se\", \"C\")", output);
        }

        [Theory]
        [InlineData("ToContact", false, 1)]
        [InlineData("CcCustomer", false, 2)]
        [InlineData("BccStaff", true, 3)]
        public void PickerAddsResolvedRecipientsOfItsType(string picker, bool inline, int type)
        {
            // The picker name's ending chooses the list file in PyramidFolder holding the
            // addresses to pick: Contact gives contacts.txt, Customer customers.txt and any other
            // staff.txt.
            File.WriteAllLines(Path.Combine(PyramidFolder, picker.EndsWith("Contact") ? "contacts.txt" : picker.EndsWith("Customer") ? "customers.txt" : "staff.txt"), new[] { "a@kund.se", "b@kund.se" });
            Start("Outlook");
            MailItem mail = host.NewMail(inline);

            Do(() => host.Click(picker));

            // Recipients are indexed from 1, hence Range(1, Count).
            Assert.Equal(new[] { "a@kund.se", "b@kund.se" }, Enumerable.Range(1, mail.Recipients.Count).Select(i => mail.Recipients[i].Address));
            // Each picked recipient must be resolved and have the type of its picker: 1 for To, 2
            // for Cc and 3 for Bcc, as in Outlook's recipient types.
            Assert.All(Enumerable.Range(1, mail.Recipients.Count).Select(i => mail.Recipients[i]), r => Assert.True(r.Resolved && Convert.ToInt32(r.Type) == type));
        }

        [Theory]
        [InlineData(false)]
        [InlineData(true)]
        public void SendAndCopyCopiesTheMailWhenItReachesSentItems(bool deleteAfterSubmit)
        {
            Start("Outlook");
            MailItem mail = host.NewMail(false, "kund@kund.se", "Avtal");
            // With DeleteAfterSubmit true no copy reaches Sent Items, yet the mail must still be
            // copied to the CRM.
            mail.DeleteAfterSubmit = deleteAfterSubmit;

            string output = Do(() => host.Click("SendAndCopy"));

            // Matches is used because the saved file's path is generated; the last argument is
            // True for a sent mail.
            Assert.Matches("pbs: ActivityFromMail\\(\"" + mail.EntryId + "\", \"kund@kund.se\", \"Avtal\", \"\", \"[^\"]+\\.msg\", True\\)", output);
            // The marker text PyramidCRMConnect: must be gone from the mail's categories after the
            // copy.
            Assert.DoesNotContain("PyramidCRMConnect:", mail.Categories);
            Assert.Equal(deleteAfterSubmit ? 0 : 1, host.Outlook.Session.SentMail.Items.Count);
        }

        [Theory]
        [InlineData("Word")]
        [InlineData("Excel")]
        public void StandardAndOwnFieldsAreInserted(string program)
        {
            Start(program);
            string output = Do(() =>
            {
                // D101 is picked as a standard field, D123 is typed as an own field with a text,
                // and D12X must be rejected with a dialog and no field.
                host.Pick("CustomerFields", "D101");
                host.Type("FieldDataNbr", "D123");
                host.Type("FieldText", "Ordernummer");
                host.Click("InsertOwnField");
                host.Type("FieldDataNbr", "D12X");
                host.Click("InsertOwnField");
            });

            if (program == "Word")
                Assert.Equal(new[] { "D101=Kundnamn(Kund)", "D123=Ordernummer" }, Enumerable.Range(1, host.Word.ActiveDocument.FormFields.Count).Select(i => host.Word.ActiveDocument.FormFields.Item(i)).Select(f => f.Name + "=" + f.Result));
            else
            {
                // Excel gets each field as a name with an underscore after the D and a quoted text
                // formula; the double = comes from joining key and value, and the active cell
                // refers to the last name.
                Assert.Equal(new[] { "D_101==\"Kundnamn(Kund)\"", "D_123==\"Ordernummer\"" }, host.Excel.Names.All.Select(n => n.Key + "=" + n.Value));
                Assert.Equal("=D_123", host.Excel.ActiveCell.Value);
            }
            Assert.Contains("D12X är inte ett giltigt datanummer.", output);
        }

        [Theory]
        [InlineData("Word", "Document1.docx")]
        [InlineData("Excel", "Book1.xlsx")]
        public void CopyingADocumentSavesItAndCopiesIt(string program, string file)
        {
            Start(program);
            string output = Do(() => host.Click("CopyDocument"));
            // The new document is saved in PyramidFolder under its default name before its path is
            // sent.
            string path = Path.Combine(PyramidFolder, file);
            Assert.True(File.Exists(path));
            Assert.Contains("pbs: ActivityFromWordOrExcel(\"" + path + "\")", output);

            // Changed since, it is saved again before it is copied.
            host.Type("FieldDataNbr", "D123");
            host.Type("FieldText", "Ordernummer");
            // After the inserted field the document has changed, so the second copy must save it
            // again, and the file then holds the new text.
            output = Do(() => host.Click("InsertOwnField")) + Do(() => host.Click("CopyDocument"));
            Assert.Contains("saved as " + path, output);
            Assert.Contains("Ordernummer", File.ReadAllText(path));
        }

        [Fact]
        public void LanguageSwitchRelabelsTheRibbon()
        {
            Start("Outlook");
            // Item "1" of the language list chooses English; the ribbon is relabelled at once and
            // the setting stored as "en".
            string output = Do(() => host.Pick("Language", "1"));
            Assert.Contains("button CopyToPyramid \"Copy to Pyramid\" tip \"Copies the selected item to Pyramid\"", output);
            Assert.Equal("en", UserSettings.Language);
        }

        [Fact]
        public void CheckBoxesStoreTheirSettings()
        {
            Start("Outlook");
            host.Tick("AutoLoginCheckBox", true);
            host.Tick("RememberPasswordCheckBox", true);
            // ShowLoginCheckBox is inverted: unticking it sets HideLogin to true, ticking it sets
            // it to false.
            host.Tick("ShowLoginCheckBox", false);
            Assert.True(UserSettings.AutoLogin && UserSettings.RememberPassword && UserSettings.HideLogin);
            host.Tick("ShowLoginCheckBox", true);
            Assert.False(UserSettings.HideLogin);
        }

        [Fact]
        public void AutoLoginLogsInWhenTheExplorerRibbonLoads()
        {
            // Set before Start so that the setting is read while the explorer ribbon loads;
            // afterwards the Login button reads Logga ut.
            UserSettings.AutoLogin = true;
            string output = Start("Outlook");
            Assert.Contains("pbs: Login(", output);
            Assert.Contains("button Login \"Logga ut\"", output);
        }

        [Theory]
        [InlineData("14.0.0.0", false)]
        [InlineData("15.0.0.0", true)]
        public void OnlyOutlookAfter2010GetsTheContextualTabs(string version, bool contextual)
        {
            // Outlook 14.0 gets no SendAndCopy control on its main ribbon, while 15.0 does.
            Start("Outlook", version);
            Assert.Equal(contextual, host.MainRibbon.Controls.Any(c => (string)c.Attribute("id") == "SendAndCopy"));
        }

        [Fact]
        public void QuittingOutlookLogsOut()
        {
            Start("Outlook");
            // Logging in first gives the quit a session to log out of.
            Do(() => host.Click("Login"));
            string output = Do(() => host.Quit());
            Assert.Contains("pbs: Logout()", output);
        }
    }
}
