using System;
using System.Linq;
using System.Text;

using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.ComponentModel;
using System.IO;


namespace pytcp
{
    /// <summary>
    /// Static helpers for sending and reading ASCII messages over TCP, plus the nested listener
    /// class.
    /// </summary>
    public static class PyTCP
    {
        private const int PACKETSIZE = 8;


        /// <summary>
        /// Opens, appends to and closes the file on every call, so each line is flushed at once.
        /// The path is relative to the process's current directory.
        /// </summary>
        private static void log( string text )
        {

            // Write the string to a file.
            StreamWriter file = File.AppendText( "tcplib.txt" );
            file.WriteLine( ( DateTime.Now ) + " " + text );

            file.Close();
        }



        /// <summary>
        /// Reads until no more bytes are waiting and the message ends with its line break, so a
        /// message split across late packets comes back whole. A closed stream makes Read return 0
        /// and ends the loop.
        /// </summary>
        private static string ReadAllFromStream( NetworkStream myNetworkStream )
        {
            if ( myNetworkStream.CanRead )
            {
                Byte[] readBuffer = new Byte[1024];

                StringBuilder myCompleteMessage = new StringBuilder();


                int numberOfBytesRead = 0;

                do
                {
                    numberOfBytesRead = myNetworkStream.Read( readBuffer, 0, readBuffer.Length );

                    // Non-ASCII bytes decode as '?'.
                    myCompleteMessage.AppendFormat( "{0}", Encoding.ASCII.GetString( readBuffer, 0, numberOfBytesRead ) );

                }
                while ( myNetworkStream.DataAvailable || ( numberOfBytesRead > 0 && readBuffer[numberOfBytesRead - 1] != '\n' ) );

                return myCompleteMessage.ToString();
            }
            else {
                return "";
            }
        }

        /// <summary>
        /// Returns 0 on success and -1 on any failure, with sMessage set to "" on failure.
        /// </summary>
        public static int GetPyMessage( TcpClient tcpCl, out string sMessage )
        {

            try
            {
                NetworkStream myNetworkStream = tcpCl.GetStream();

                sMessage = ReadAllFromStream( myNetworkStream );
                return 0;

            }
            catch
            {
                sMessage = "";
                return -1;
            }

        }


        /// <summary>
        /// ASCII gives one byte per char, so smess.Length equals the byte count written. Returns 0
        /// or -1.
        /// </summary>
        public static int SendMessageToStream( NetworkStream ns, string smess )
        {

            try
            {
                Byte[] sendBytes = Encoding.ASCII.GetBytes( smess );

                ns.Write( sendBytes, 0, smess.Length );

                return 0;
            }
            catch
            {
                return -1;
            }

        }


        /// <summary>
        /// Unlike the other helpers, this one returns 1 on success and 0 on failure. Any exception,
        /// including a refused connection, gives sAnswer "".
        /// </summary>
        public static int SendPyMessage( string addr, int port, string sMessage, bool wait4Answer, out string sAnswer )
        {
            TcpClient client = null;
            try
            {
                // Create a TcpClient.
                // Note, for this client to work you need to have a TcpServer
                // connected to the same address as specified by the server, port
                // combination.
                client = new TcpClient( addr, port );

                NetworkStream stream = client.GetStream();


                // A failed write ends in the catch below and returns 0.
                if ( SendMessageToStream( stream, sMessage ) != 0 )
                    throw new IOException( "The message could not be sent" );

                if ( wait4Answer )
                {
                    // Blocks until the peer sends at least one byte or closes the connection.
                    sAnswer = ReadAllFromStream( stream );

                }
                else 
                {
                    sAnswer = "";
                }




                // Close everything.
                stream.Close();
                client.Close();

                stream = null;
                client = null;
                return 1;


            }
            catch
            {
                if ( client != null ) client.Close();
                sAnswer = "";
                return 0;
            }

        }

        public class PyTCPServer
        {
            private Thread lthread;  //listener Thread


            public class PyTCPEventArgs : CancelEventArgs
            {

                public readonly string ReceivedMessage;


                public PyTCPEventArgs( string message )
                {
                    ReceivedMessage = message;
                }
            }



            public delegate void PyTCPEventHandler( object sender, PyTCPEventArgs ev );
            /// <summary>
            /// Raised on the per-client worker thread, not on the thread that created the server.
            /// </summary>
            public event PyTCPEventHandler PyTCPServerEvent;


            protected void OnPyTCPEvent( object sender, PyTCPEventArgs ev )
            {


                if ( PyTCPServerEvent != null )
                {
                    PyTCPServerEvent( sender, ev );
                }
            }


            /// <summary>
            /// Set by the constructor if binding the port fails.
            /// </summary>
            public bool bListenerError = false;
            private TcpListener myListener;
            private bool mustListen = false;
            public PyTCPServer( int listenPort )
            {
                try
                {
                    mustListen = true;
                    // The port is bound before the thread starts, so a Stop right after the
                    // constructor releases it and a new server can take it at once.
                    myListener = new TcpListener( IPAddress.Any, listenPort );
                    myListener.Start();
                    lthread = new Thread( this.Listen );
                    lthread.IsBackground = true;
                    lthread.Start();


                }

                catch
                {
                    this.bListenerError = true;
                }


            }

            private void HandleAClient( Object o )
            {
                try
                {
                    TcpClient tcpCl = (TcpClient)o;

                    NetworkStream ns = tcpCl.GetStream();


                    String inBuf;

                    if ( PyTCP.GetPyMessage( tcpCl, out inBuf ) != 0 )
                        throw new IOException( "The message could not be read" );


                    // The reply is sent before the event is raised, so the sender gets "ok"
                    // whatever the handlers do.
                    PyTCP.SendMessageToStream( ns, "ok\r\n" );

                    //Generate the PyTCPServerEvent event
                    PyTCPEventArgs ev = new PyTCPEventArgs( inBuf );
                    // Every handler has already run by the time the connection is closed.
                    OnPyTCPEvent( this, ev );


                    // Close everything.
                    ns.Close();
                    tcpCl.Close();

                    ns = null;
                    tcpCl = null;

                }


                catch ( Exception e )
                {
                    try
                    {
                        ( (TcpClient)o ).Close();
                        log( "HandleClient ERROR " + e.Message );
                    }
                    catch
                    {
                    }
                }
            }

            //Listen for connections
            public void Listen()
            {
                // Stop clears mustListen and then stops the listener. That makes the blocking
                // accept throw, and the empty catch lets the loop re-check the flag and exit.
                while ( mustListen )
                {
                    try
                    {
                        TcpClient tcpClient = myListener.AcceptTcpClient();

                        // Create a thread to handle communication
                        // with connected client
                        try
                        {
                            // Each accepted client gets its own thread, and the thread count has
                            // no limit.
                            Thread wClntThread = new Thread( new ParameterizedThreadStart( HandleAClient ) );
                            wClntThread.Start( tcpClient );
                        }
                        catch
                        {
                            log( "error handling" );
                        }
                    }
                    catch
                    {
                    }
                }

                try
                {
                    myListener.Stop();
                }
                catch
                {
                }

            }

            /// <summary>
            /// Returns 0, or -1 if the listener was never created.
            /// </summary>
            public int Stop()
            {
                try
                {
                    this.mustListen = false;
                    this.myListener.Stop();

                    return 0;
                }
                catch
                {
                    return -1;
                }
            }
        }
    }
}
