/*
 * Serves a site folder with serve.sh, run under bash as a child process, on a loopback port found
 * by briefly binding port 0. The constructor returns only once that port accepts connections, so a
 * test can send requests straight away. Get sends each request with one shared cookie container,
 * so a session carries across calls; it does not follow redirects and hands back error responses
 * instead of throwing. Output gathers the child's standard output and error, and Dispose sends
 * SIGTERM and waits for the child to end. CopySite makes a throwaway copy of a site with an edited
 * web.config, to serve instead of the original.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace TestSupport
{
    /// <summary>
    /// Serves a site folder with the project's serve.sh on a free loopback port for the length of a test.
    /// </summary>
    public sealed class SiteServer : IDisposable
    {
        readonly Process process;
        readonly StringBuilder output = new StringBuilder();
        public readonly string Url;
        public readonly CookieContainer Cookies = new CookieContainer();

        public static string RepoRoot
        {
            get
            {
                // Walks up from the test's base directory, one parent at a time, to the first
                // folder that holds serve.sh, and takes that folder as the repository root.
                var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
                while (!File.Exists(Path.Combine(dir.FullName, "serve.sh"))) dir = dir.Parent;
                return dir.FullName;
            }
        }

        /// <summary>Copies a site folder to a scratch folder, so a test can change its web.config.</summary>
        public static string CopySite(string site, Func<string, string> editWebConfig)
        {
            // A fresh GUID-named folder under the temp path for each call, so copies never share
            // files; nothing here deletes it afterwards.
            string target = Path.Combine(Path.GetTempPath(), "site-" + Guid.NewGuid().ToString("N"));
            foreach (string file in Directory.GetFiles(site, "*", SearchOption.AllDirectories))
            {
                // Cuts the site prefix and any leading slash to get the path inside the site, e.g.
                // site /a/web and file /a/web/obj/x.dll give obj/x.dll, which the next check
                // skips; this relies on '/' as the separator.
                string relative = file.Substring(site.Length).TrimStart('/');
                if (relative.StartsWith("obj/")) continue;
                Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(target, relative)));
                File.Copy(file, Path.Combine(target, relative));
            }
            string webConfig = Path.Combine(target, "web.config");
            // The copy must have a web.config at its root; editWebConfig gets its whole text and
            // returns the text to write back.
            File.WriteAllText(webConfig, editWebConfig(File.ReadAllText(webConfig)));
            return target;
        }

        public SiteServer(string site)
        {
            // Port 0 makes the system pick a free port; the listener is stopped straight after, so
            // serve.sh can bind that port itself.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            Url = "http://127.0.0.1:" + port + "/";
            // The script path and the site are each wrapped in double quotes, so paths with spaces
            // reach serve.sh as single arguments, followed by the port.
            var info = new ProcessStartInfo("bash", "\"" + Path.Combine(RepoRoot, "serve.sh") + "\" \"" + site + "\" " + port)
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                RedirectStandardError = true,
            };
            process = Process.Start(info);
            // These handlers run on other threads, hence the lock shared with Output; the null
            // Data sent at the end of a stream adds an empty line.
            process.OutputDataReceived += (s, e) => { lock (output) output.AppendLine(e.Data); };
            process.ErrorDataReceived += (s, e) => { lock (output) output.AppendLine(e.Data); };
            process.BeginOutputReadLine();
            process.BeginErrorReadLine();
            // Tries to connect every 100 ms, up to 600 times (about a minute); the first
            // connection that succeeds is closed at once, and the constructor returns.
            for (int i = 0; i < 600; i++)
            {
                try { using (new TcpClient("127.0.0.1", port)) return; }
                catch (SocketException) { Thread.Sleep(100); }
            }
            throw new Exception("serve.sh did not start: " + Output);
        }

        /// <summary>What the server and the site wrote to standard output and error.</summary>
        public string Output { get { lock (output) return output.ToString(); } }

        public HttpWebResponse Get(string path, string postData = null)
        {
            var request = (HttpWebRequest)WebRequest.Create(Url + path);
            // Redirects come back to the caller as 3xx responses, and cookies set by any response
            // are sent with every later request.
            request.AllowAutoRedirect = false;
            request.CookieContainer = Cookies;
            request.Timeout = 120000;
            if (postData != null)
            {
                request.Method = "POST";
                request.ContentType = "application/x-www-form-urlencoded";
                byte[] data = Encoding.UTF8.GetBytes(postData);
                using (var stream = request.GetRequestStream()) stream.Write(data, 0, data.Length);
            }
            // A response with an error status (4xx or 5xx) is returned like any other; a failure
            // with no response, such as a refused connection, still throws.
            try { return (HttpWebResponse)request.GetResponse(); }
            catch (WebException e) when (e.Response != null) { return (HttpWebResponse)e.Response; }
        }

        public static string Body(HttpWebResponse response)
        {
            // Decodes as ISO-8859-1 whatever charset the response names, so each byte becomes
            // exactly one char; the response is disposed afterwards.
            using (response)
            using (var reader = new StreamReader(response.GetResponseStream(), Encoding.GetEncoding("iso-8859-1")))
                return reader.ReadToEnd();
        }

        public void Dispose()
        {
            // Sends SIGTERM through the kill command, then waits up to 10 seconds for serve.sh to
            // exit; nothing kills it harder if it does not.
            using (var kill = Process.Start("kill", "-TERM " + process.Id)) kill.WaitForExit();
            process.WaitForExit(10000);
        }
    }
}
