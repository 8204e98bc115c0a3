/*
 * Tests start the QUARARIX site from a copy of its source folder plus an added FrameTest.aspx
 * page, and share that one server across all tests through an xUnit class fixture. One test reads
 * the controls handle logged for its session, posts back two link buttons, and expects event 1127
 * logged first with parameter 1, then with 0. The other requests the frame page under a phone and
 * a desktop user agent and compares the strip classes drawn.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using System.Threading;
using System.Web;
using TestSupport;
using Xunit;

namespace QUARARIX.Tests
{
    public class QuararixSite : IDisposable
    {
        public readonly SiteServer Server;

        public QuararixSite()
        {
            string site = SiteServer.CopySite(Path.Combine(SiteServer.RepoRoot, "001_QUARARIX", "src"), config => config);
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FrameTest.aspx"), Path.Combine(site, "FrameTest.aspx"));
            Server = new SiteServer(site);
        }

        public void Dispose() { Server.Dispose(); }
    }

    public class SiteTests : IClassFixture<QuararixSite>
    {
        readonly SiteServer server;
        public SiteTests(QuararixSite site) { server = site.Server; }

        static string PostBackOf(string page, string target)
        {
            // The form imitates a WebForms postback from the named control, carrying the page's
            // hidden view state and event validation fields, URL-encoded, so the server accepts
            // it.
            string form = "__EVENTTARGET=" + target + "&__EVENTARGUMENT=";
            foreach (Match field in Regex.Matches(page, "name=\"(__VIEWSTATE|__EVENTVALIDATION)\" id=\"[^\"]*\" value=\"([^\"]*)\""))
                form += "&" + field.Groups[1].Value + "=" + HttpUtility.UrlEncode(field.Groups[2].Value);
            return form;
        }

        string WaitForOutput(string pattern)
        {
            // Polls up to 50 times at 100 ms, about five seconds, and returns the output even when
            // the pattern never appeared, leaving the failure to the caller's assertion.
            for (int i = 0; i < 50 && !Regex.IsMatch(server.Output, pattern); i++) Thread.Sleep(100);
            return server.Output;
        }

        [Fact]
        public void LinksSendAction1127OnThenOffToTheSessionsControls()
        {
            string page = SiteServer.Body(server.Get("SystemTools.aspx"));
            string session = server.Cookies.GetCookies(new Uri(server.Url))["ASP.NET_SessionId"].Value;
            string handle = Regex.Match(WaitForOutput("made for session " + session), @"controls (\d+) made for session " + session).Groups[1].Value;

            // The first postback's page supplies the hidden fields for the second, so the two
            // clicks run in order.
            page = SiteServer.Body(server.Get("SystemTools.aspx", PostBackOf(page, "LinkButton1")));
            SiteServer.Body(server.Get("SystemTools.aspx", PostBackOf(page, "LinkButton2")));

            string events = "event 1127 to controls " + handle + " of session " + session + ": ";
            // Waiting for the off event means both lines are present before their order is
            // checked.
            string output = WaitForOutput(Regex.Escape(events) + "0");
            int on = output.IndexOf(events + "1, 0, 0");
            int off = output.IndexOf(events + "0, 0, 0");
            Assert.True(on >= 0 && off > on, output);
        }

        [Theory]
        [InlineData("Nokia6230/2.0 (04.44) Profile/MIDP-2.0 Configuration/CLDC-1.1", new[] { "buttonhili" })]
        [InlineData("Mozilla/5.0 (X11; Linux x86_64; rv:120.0) Gecko/20100101 Firefox/120.0", new[] { "buttonhili", "buttonshad" })]
        public void FrameControlDrawsOneStripForPhonesAndTwoOpposedOtherwise(string userAgent, string[] strips)
        {
            var request = (HttpWebRequest)WebRequest.Create(server.Url + "FrameTest.aspx");
            request.UserAgent = userAgent;
            string html;
            using (var response = (HttpWebResponse)request.GetResponse()) html = SiteServer.Body(response);
            // Order matters: for the desktop agent the highlight strip must come before the shadow
            // strip.
            Assert.Equal(strips, Regex.Matches(html, "<td class=\"(\\w+)\" colspan=\"8\"").Cast<Match>().Select(m => m.Groups[1].Value).ToArray());
        }
    }
}
