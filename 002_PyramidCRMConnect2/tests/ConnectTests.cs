/*
 * Checks the Connect add-in class without an Office host: its resource strings in both languages,
 * the ribbon XML of each ribbon id, the dialogs that stop a login before the server object is
 * loaded, and a login followed by a logout. PyramidFolder and InProcServer32 come from the Scratch
 * base class, and each test reads the pbs calls and dialogs from the text that Output.Of returns
 * for an action.
 */
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Microsoft.Win32;
using Xunit;

namespace PyramidCRMConnect2.Tests
{
    /// <summary>Connect where no Office host is needed: its strings, ribbons and login.</summary>
    public class ConnectTests : Scratch
    {
        /// <summary>
        /// Ribbon ids handed to Resources.GetXml; a ribbon is checked by the ribbon test only once
        /// its id is in this list.
        /// </summary>
        static readonly string[] Ribbons = { "OutlookExplorer", "MailComposeRibbon", "MailReadRibbon", "AppointmentRibbon", "TaskRibbon", "WordOrExcel" };

        [Fact]
        public void GetStringAnswersSwedishAndEnglish()
        {
            // This first assertion runs under the culture the test starts with and expects the
            // Swedish label; setting Resources.Culture to "en" then switches the same key to
            // English.
            Assert.Equal("Logga in", Resources.GetString("LogIn"));
            Resources.Culture = new System.Globalization.CultureInfo("en");
            Assert.Equal("Log in", Resources.GetString("LogIn"));
        }

        [Theory]
        [InlineData("sv")]
        [InlineData("en")]
        public void EveryRibbonNamesOnlyControlsWithStringsImagesAndCallbacksOfConnect(string language)
        {
            Resources.Culture = new System.Globalization.CultureInfo(language);
            foreach (string ribbonId in Ribbons)
            {
                XElement customUI = XElement.Parse(Resources.GetXml(ribbonId));
                // Every attribute whose local name starts with "get" or "on", or is exactly
                // "loadImage", is taken as a callback and must name a public method of Connect;
                // for example onAction="CopyToPyramid" needs Connect.CopyToPyramid, or GetMethod
                // returns null and the assertion fails.
                foreach (XAttribute callback in customUI.DescendantsAndSelf().Attributes().Where(a => a.Name.LocalName.StartsWith("get") || a.Name.LocalName.StartsWith("on") || a.Name.LocalName == "loadImage"))
                    Assert.True(typeof(Connect).GetMethod(callback.Value) != null, ribbonId + ": Connect has no " + callback.Value);
                Assert.Equal("LoadImage", (string)customUI.Attribute("loadImage"));
                // Each image name is loaded through a new Connect and must give a
                // System.Drawing.Image.
                foreach (XAttribute image in customUI.Descendants().Attributes("image"))
                    Assert.True(new Connect().LoadImage(image.Value) is System.Drawing.Image, ribbonId + ": no image " + image.Value);
                // Every element other than item that has an id needs a label under the id and a
                // screen tip under "Tip" plus the id; the Login id is looked up as LogIn, so it
                // needs LogIn and TipLogIn.
                foreach (string id in customUI.Descendants().Where(e => e.Name.LocalName != "item").Select(e => (string)e.Attribute("id")).Where(id => id != null))
                {
                    string label = id == "Login" ? "LogIn" : id;
                    Assert.False(string.IsNullOrEmpty(Resources.GetString(label)), ribbonId + ": no label for " + id);
                    Assert.False(string.IsNullOrEmpty(Resources.GetString("Tip" + label)), ribbonId + ": no screen tip for " + id);
                }
            }
        }

        [Theory]
        [InlineData("not set", "Pyramid-mappen är inte angiven.")]
        [InlineData("missing", "Pyramid-mappen går inte att nå.")]
        [InlineData("locked", "Inloggningen är låst.")]
        public void LoginStopsAtItsDialog(string folder, string dialog)
        {
            // "not set" empties the registered PyramidFolder value, "missing" deletes the folder
            // and "locked" writes a lock file whose text the dialog must then show.
            if (folder == "not set") Registry.SetValue(InProcServer32, "PyramidFolder", "");
            if (folder == "missing") Directory.Delete(PyramidFolder);
            if (folder == "locked") File.WriteAllText(Path.Combine(PyramidFolder, "LoginLock.txt"), "Pyramid uppdateras.");
            var connect = new Connect();
            // Starting at true makes the assertion below prove that MakeSureIsLoggedIn returned
            // false.
            bool loggedIn = true;

            string output = Output.Of(() => loggedIn = connect.MakeSureIsLoggedIn());

            Assert.False(loggedIn);
            Assert.Contains(dialog, output);
            if (folder == "locked") Assert.Contains("Pyramid uppdateras.", output);
            // No LoadServer call shows that each case is stopped before the server object is
            // created.
            Assert.DoesNotContain("pbs: LoadServer(", output);
        }

        [Fact]
        public void LoginCallbackLogsInThenOutThroughTheCrm()
        {
            dynamic connect = new Connect();

            string output = Output.Of(() =>
            {
                // The first call logs in and the second, now logged in, logs out; the expected
                // text is one block, so LoadServer, Login, Logout and UnloadServer must come in
                // that order with nothing else between them.
                connect.LoginCallback(null);
                connect.LoginCallback(null);
            });

            Assert.Contains("pbs: LoadServer(\"" + PyramidFolder + "\")\npbs: Login(False, False, \"sv\")\npbs: Logout()\npbs: UnloadServer()", output);
        }
    }
}
