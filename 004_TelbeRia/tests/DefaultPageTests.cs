/*
 * A class fixture builds a temporary ticker folder holding two companies under the signature
 * folder SIGN, and starts one SiteServer on a copy of the site whose configured ticker path is
 * replaced by that folder. NEWCO stores a key and a password in company.xml, while OLDCO stores
 * only a passwd entry. All DefaultPageTests share that server. Each test requests Default.aspx
 * with item and pass query values and checks one of three outcomes: the served content type and
 * body, the redirect for a missing picture, or the TelbeRiaError XML that answers a failed check.
 */
using System;
using System.IO;
using System.Net;
using System.Xml;
using TestSupport;
using Xunit;

namespace TelbeRia.Tests
{
    /// <summary>The page's own password encodings, as the password files are written with them.</summary>
    class Passwords : _Default
    {
        /// <summary>
        /// New takes the company's key, so NEWCO's stored password is made with K42 and matches
        /// only when the request sends pass=secret; Old takes no key and always passes the fixed
        /// arguments 205 and 0.
        /// </summary>
        public string New(string pass, string key) { return CryptStringEx(pass, key, 0); }
        public string Old(string pass) { return CryptString(pass, 205, 0); }
    }

    public class TickerSite : IDisposable
    {
        public readonly string Ticker = Path.Combine(Path.GetTempPath(), "ticker-" + Guid.NewGuid().ToString("N"));
        public readonly SiteServer Server;

        /// <summary>
        /// The elements array must alternate name and value: "key", "K42", "password", x becomes
        /// &lt;company&gt;&lt;key&gt;K42&lt;/key&gt;&lt;password&gt;x&lt;/password&gt;&lt;/company&gt;,
        /// and an odd count makes elements[i + 1] throw.
        /// </summary>
        static void WriteXml(string file, string root, params string[] elements)
        {
            using (var writer = XmlWriter.Create(file))
            {
                writer.WriteStartElement(root);
                for (int i = 0; i < elements.Length; i += 2) writer.WriteElementString(elements[i], elements[i + 1]);
                writer.WriteEndElement();
            }
        }

        public TickerSite()
        {
            var passwords = new Passwords();
            // The tests reach the missing cases through names that are not created here, NOSIGN
            // and NOCO.
            Directory.CreateDirectory(Path.Combine(Ticker, "SIGN", "NEWCO"));
            Directory.CreateDirectory(Path.Combine(Ticker, "SIGN", "OLDCO"));
            WriteXml(Path.Combine(Ticker, "SIGN", "NEWCO", "company.xml"), "company", "key", "K42", "password", passwords.New("secret", "K42"));
            WriteXml(Path.Combine(Ticker, "SIGN", "OLDCO", "company.xml"), "company", "passwd", passwords.Old("oldpass"));
            File.WriteAllText(Path.Combine(Ticker, "SIGN", "NEWCO", "prices.xml"), "<prices><coin>42</coin></prices>");
            File.WriteAllText(Path.Combine(Ticker, "SIGN", "OLDCO", "prices.xml"), "<prices><coin>7</coin></prices>");
            // Only the length of these four bytes is checked, as the served picture's body.
            File.WriteAllBytes(Path.Combine(Ticker, "SIGN", "NEWCO", "coin.jpg"), new byte[] { 0xFF, 0xD8, 0xFF, 0xD9 });

            // The site is copied so that its configuration can be rewritten to point at this
            // fixture's folder without touching the source tree.
            string site = SiteServer.CopySite(Path.Combine(SiteServer.RepoRoot, "004_TelbeRia", "src"),
                config => config.Replace("/srv/telberia/ticker", Ticker));
            Server = new SiteServer(site);
        }

        /// <summary>
        /// xUnit disposes a class fixture once, after every test of the class has run, so the
        /// server lives for all of them.
        /// </summary>
        public void Dispose() { Server.Dispose(); }
    }

    public class DefaultPageTests : IClassFixture<TickerSite>
    {
        readonly SiteServer server;
        public DefaultPageTests(TickerSite site) { server = site.Server; }

        [Fact]
        public void XmlItemIsServedWithPasswordOfKeyAndPasswordFile()
        {
            var response = server.Get("Default.aspx?item=SIGN/NEWCO/prices.xml&pass=secret");
            // The content type may carry a charset after a semicolon, so only the media type is
            // compared.
            Assert.Equal("text/xml", response.ContentType.Split(';')[0]);
            Assert.Equal("<prices><coin>42</coin></prices>", SiteServer.Body(response));
        }

        [Fact]
        public void XmlItemIsServedWithPasswordOfOlderPasswdFile()
        {
            var response = server.Get("Default.aspx?item=SIGN/OLDCO/prices.xml&pass=oldpass");
            Assert.Equal("<prices><coin>7</coin></prices>", SiteServer.Body(response));
        }

        [Fact]
        public void JpgItemIsServedAsImage()
        {
            var response = server.Get("Default.aspx?item=SIGN/NEWCO/coin.jpg&pass=secret");
            Assert.Equal("image/jpeg", response.ContentType);
            // The picture is served inline under its own file name, not as a download.
            Assert.Equal("inline;filename=coin.jpg", response.Headers["Content-disposition"]);
            Assert.Equal(4, SiteServer.Body(response).Length);
        }

        [Fact]
        public void MissingJpgRedirectsToMissingImagePicture()
        {
            var response = server.Get("Default.aspx?item=SIGN/NEWCO/gone.jpg&pass=secret");
            // Found is status 302; the body is never read, so the response is closed by hand.
            Assert.Equal(HttpStatusCode.Found, response.StatusCode);
            Assert.EndsWith("/Image_missing_coin.jpg", response.Headers["Location"]);
            response.Close();
        }

        /// <summary>
        /// Each row breaks one check: no pass, a ".." in item, an unknown signature, an unknown
        /// company, a wrong password, or a missing file; every row expects the error type Query.
        /// </summary>
        [Theory]
        [InlineData("item=SIGN/NEWCO/prices.xml", "Query", "No password specified")]
        [InlineData("item=SIGN/NEWCO/../prices.xml&pass=secret", "Query", "Item cannot contain '..'")]
        [InlineData("item=NOSIGN/NEWCO/prices.xml&pass=secret", "Query", "Signature does not have a ticker folder configured")]
        [InlineData("item=SIGN/NOCO/prices.xml&pass=secret", "Query", "Specified company does not exist")]
        [InlineData("item=SIGN/NEWCO/prices.xml&pass=wrong", "Query", "Incorrect password")]
        [InlineData("item=SIGN/NEWCO/none.xml&pass=secret", "Query", "Item does not exist")]
        public void FailedCheckAnswersTelbeRiaError(string query, string type, string error)
        {
            var xml = new XmlDocument();
            // A failed check still answers with a body, which must parse as XML with a
            // TelbeRiaError root.
            xml.LoadXml(SiteServer.Body(server.Get("Default.aspx?" + query)));
            Assert.Equal(type, xml.SelectSingleNode("/TelbeRiaError/Type").InnerText);
            Assert.Equal(error, xml.SelectSingleNode("/TelbeRiaError/Error").InnerText);
        }
    }
}
