/*
 * The tests start PyTCP.PyTCPServer on a loopback port chosen by FreePort and talk to it in one of
 * two ways, through PyTCP.SendPyMessage or through a raw TcpClient. They check four behaviours:
 * the ok answer, the PyTCPServerEvent with the whole message, refusal of connections after Stop,
 * and binding the same port again right after a previous server stops.
 */
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using pytcp;
using Xunit;

namespace pytcp.Tests
{
    public class PyTCPTests
    {
        /// <summary>
        /// Port 0 asks the system for an unused port; the listener is stopped at once, so the port
        /// is closed again and free for the test to use.
        /// </summary>
        static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        [Fact]
        public void SentMessageRaisesServerEventAndWaitingSenderGetsOk()
        {
            int port = FreePort();
            var server = new PyTCP.PyTCPServer(port);
            var received = new ManualResetEventSlim();
            string text = null;
            // Events with an empty message are ignored, so received is only set by one that
            // carries text.
            server.PyTCPServerEvent += (s, ev) => { if (ev.ReceivedMessage != "") { text = ev.ReceivedMessage; received.Set(); } };

            string answer;
            // With true the sender waits for the server's reply; it returns 1 on success and puts
            // the reply, "ok\r\n", in answer.
            Assert.Equal(1, PyTCP.SendPyMessage("127.0.0.1", port, "CTI_RECV:0701234567\r\n", true, out answer));
            Assert.Equal("ok\r\n", answer);
            Assert.True(received.Wait(5000));
            Assert.Equal("CTI_RECV:0701234567\r\n", text);
            server.Stop();
        }

        [Fact]
        public void MessageArrivingInTwoPartsRaisesOneEventWithAll()
        {
            int port = FreePort();
            var server = new PyTCP.PyTCPServer(port);
            var received = new ManualResetEventSlim();
            string text = null;
            server.PyTCPServerEvent += (s, ev) => { text = ev.ReceivedMessage; received.Set(); };

            using (var client = new TcpClient("127.0.0.1", port))
            {
                var stream = client.GetStream();
                // "CTI_" and then, 300 ms later, the other 14 bytes are sent, so the server sees
                // two reads but must raise a single event with all 18 characters.
                stream.Write(Encoding.ASCII.GetBytes("CTI_"), 0, 4);
                Thread.Sleep(300);
                stream.Write(Encoding.ASCII.GetBytes("CALL:0812345\r\n"), 0, 14);
                Assert.True(received.Wait(5000));
            }
            Assert.Equal("CTI_CALL:0812345\r\n", text);
            server.Stop();
        }

        [Fact]
        public void RefusedPortGivesZeroAndEmptyAnswer()
        {
            string answer;
            // Nothing listens on the fresh port, so the connection is refused, giving 0 and an
            // empty answer instead of an exception.
            Assert.Equal(0, PyTCP.SendPyMessage("127.0.0.1", FreePort(), "CTI_SHOW", true, out answer));
            Assert.Equal("", answer);
        }

        [Fact]
        public void StoppedServerNoLongerAccepts()
        {
            int port = FreePort();
            var server = new PyTCP.PyTCPServer(port);
            // The pause lets the listener close before the connect attempt, which must then be
            // refused.
            Assert.Equal(0, server.Stop());
            Thread.Sleep(200);
            Assert.Throws<SocketException>(() => new TcpClient("127.0.0.1", port));
        }

        [Fact]
        public void ServerStartedRightAfterAnothersStopTakesThePort()
        {
            int port = FreePort();
            new PyTCP.PyTCPServer(port).Stop();
            var server = new PyTCP.PyTCPServer(port);
            string answer;
            // bListenerError stays false only if the second server bound the port its predecessor
            // just released.
            Assert.False(server.bListenerError);
            Assert.Equal(1, PyTCP.SendPyMessage("127.0.0.1", port, "CTI_SHOW\r\n", true, out answer));
            server.Stop();
        }
    }
}
