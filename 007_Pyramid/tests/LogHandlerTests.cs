/*
 * The LogSite fixture creates a temporary SQLite database from the site's App_Data/Log.sql script
 * and inserts one log row: content type application/json, charset iso-8859-1, and known request
 * and response bytes. It then starts a copy of the site whose connection string names that
 * database file. Tests fetch RequestLog.axd and ResponseLog.axd by id, compare the content type
 * and the raw body bytes, and expect the single row to have id 1.
 */
using System;
using System.IO;
using System.Net;
using Mono.Data.Sqlite;
using TestSupport;
using Xunit;

namespace Pyramid.Tests
{
    public class LogSite : IDisposable
    {
        public readonly SiteServer Server;
        public static readonly byte[] Request = { 0x3C, 0x72, 0x3E, 0xE5, 0x3C, 0x2F, 0x72, 0x3E }; // "<r>å</r>" in iso-8859-1
        public static readonly byte[] Response = { 0x7B, 0x22, 0x6F, 0x6B, 0x22, 0x7D };             // {"ok"}

        public LogSite()
        {
            string site = Path.Combine(SiteServer.RepoRoot, "007_Pyramid", "src");
            string database = Path.Combine(Path.GetTempPath(), "log-" + Guid.NewGuid().ToString("N") + ".sdf");
            // The database file name is unique per run, so each fixture starts from an empty log
            // table.
            using (var connection = new SqliteConnection("Data Source=" + database))
            {
                connection.Open();
                using (var create = new SqliteCommand(File.ReadAllText(Path.Combine(site, "App_Data", "Log.sql")), connection))
                    create.ExecuteNonQuery();
                // The bytes go in as parameters, so they are stored unchanged rather than
                // re-encoded as text.
                using (var insert = new SqliteCommand("insert into log (contenttype, charset, request, response) values ('application/json', 'iso-8859-1', @request, @response)", connection))
                {
                    insert.Parameters.AddWithValue("@request", Request);
                    insert.Parameters.AddWithValue("@response", Response);
                    insert.ExecuteNonQuery();
                }
            }
            // The site's configured data file is replaced by this database, so the handlers read
            // the row just inserted.
            Server = new SiteServer(SiteServer.CopySite(site, config => config.Replace(@"|DataDirectory|\Log.sdf", database)));
        }

        public void Dispose() { Server.Dispose(); }
    }

    public class LogHandlerTests : IClassFixture<LogSite>
    {
        readonly SiteServer server;
        public LogHandlerTests(LogSite site) { server = site.Server; }

        /// <summary>
        /// The whole body is copied out as bytes, and the response is disposed; comparing bytes
        /// checks that no charset conversion happened on the way.
        /// </summary>
        static byte[] Bytes(HttpWebResponse response)
        {
            using (response)
            using (var memory = new MemoryStream())
            {
                response.GetResponseStream().CopyTo(memory);
                return memory.ToArray();
            }
        }

        [Fact]
        public void RequestLogReturnsStoredRequestAsXmlWithItsCharset()
        {
            var response = server.Get("RequestLog.axd?id=1");
            // The request is always served as text/xml, only with the row's charset, while the
            // response below keeps the row's own content type.
            Assert.Equal("text/xml; charset=iso-8859-1", response.ContentType);
            Assert.Equal(LogSite.Request, Bytes(response));
        }

        [Fact]
        public void ResponseLogReturnsStoredResponseWithItsContentTypeAndCharset()
        {
            var response = server.Get("ResponseLog.axd?id=1");
            Assert.Equal("application/json; charset=iso-8859-1", response.ContentType);
            Assert.Equal(LogSite.Response, Bytes(response));
        }

        [Fact]
        public void IdWithNoRowAnswersNotFound()
        {
            // Only one row exists, so id 8 has no row and must give 404 rather than an empty body.
            var response = server.Get("RequestLog.axd?id=8");
            Assert.Equal(HttpStatusCode.NotFound, response.StatusCode);
            response.Close();
        }
    }
}
