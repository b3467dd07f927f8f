using System;
using System.Data;
using System.Timers;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace evraTor
{
    // State object for reading client data asynchronously
    public class StateObject
    {
        // Client  socket.
        public Socket workSocket;
        // Size of receive buffer.
        public const int BufferSize = 1024;
        // Receive buffer.
        public byte[] buffer = new byte[BufferSize];
        // Received data string.
        public StringBuilder sb = new StringBuilder();
    }

    public class clsUdpListener
    {
        private Socket serverSocket;

        private ManualResetEvent allDone = new ManualResetEvent(false);
        private System.Timers.Timer udpListener;
        // Set by stopUdpListen: the receive loop ends and the timer does not bind again.
        private bool stopListen;

        public void startUdpListen()
        {
            try
            {
                stopListen = false;
                udpListener = new System.Timers.Timer();
                udpListener.Elapsed += new System.Timers.ElapsedEventHandler(udpListenFunction);
                udpListener.Interval = 1000;
                udpListener.Enabled = true;
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR clsUdpListener startUdpListen", ex.Message);
            }
        }
        public void stopUdpListen()
        {
            try
            {
                stopListen = true;
                if (udpListener != null) udpListener.Enabled = false;
                // Closing the socket ends the pending receive, and with it the receive loop.
                if (serverSocket != null) serverSocket.Close();
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR clsUdpListener stopUdpListen", ex.Message);
            }
        }

        public void udpListenFunction(Object source, ElapsedEventArgs e)
        {
            // Establish the local endpoint for the socket.
            try
            {
                udpListener.Enabled = false;
                serverSocket = new Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp);
                IPEndPoint ipServerEp = new IPEndPoint(IPAddress.Any, clsGlobal.udpPortToListenOn);
                serverSocket.Bind(ipServerEp);

                Console.WriteLine("My local IpAddress is :" + ((IPEndPoint)serverSocket.LocalEndPoint).Address + " I am connected on port number " + ((IPEndPoint)serverSocket.LocalEndPoint).Port.ToString());

                IPEndPoint senderEp = new IPEndPoint(IPAddress.Any, 0);
                EndPoint senderRemote = senderEp;

                while (!stopListen)
                {
                    allDone.Reset();

                    StateObject state = new StateObject();
                    state.workSocket = serverSocket;

                    serverSocket.BeginReceiveFrom(state.buffer, 0, state.buffer.Length, SocketFlags.None, ref senderRemote, new AsyncCallback(ReadUdpCallback), state);

                    // Wait until data is received before continuing.
                    allDone.WaitOne();
                }
            }
            catch (Exception Ex)
            {
                clsGlobal.logErr("ERROR clsUdpListener startUdpListen", Ex.Message);
                // The socket is closed so that the next try can bind the port again.
                if (serverSocket != null) serverSocket.Close();
                if (!stopListen) udpListener.Enabled = true;
            }
        }

        public void ReadUdpCallback(IAsyncResult ar)
        {
            try
            {
                string content = string.Empty;

                // Retrieve the state object and the handler socket
                // from the asynchronous state object.
                StateObject state = (StateObject)ar.AsyncState;
                Socket listener = state.workSocket;

                IPEndPoint senderEp = new IPEndPoint(IPAddress.Any, 0);
                EndPoint senderRemote = senderEp;

                // Read data from the client socket. 
                int bytesRead = listener.EndReceiveFrom(ar, ref senderRemote);

                if (bytesRead > 0)
                {
                    state.sb.Append(Encoding.ASCII.GetString(
                       state.buffer, 0, bytesRead));

                    content = state.sb.ToString();
                    if (clsGlobal.DateDiff(clsGlobal.LastUdpCallDate, DateTime.Now) > 1)
                    {
                        clsGlobal.LastUdpCallDate = DateTime.Now;
                        if (content.IndexOf("%doSync%") > -1)
                        {
                            if (fromPc(senderRemote, 0))
                            {
                                clsGlobal.myNetGroup.doGetPendings(300, true);
                            }
                        }
                        else
                        {
                            if (content.IndexOf("%testUdp%") > -1)
                            {
                                string sID = clsGlobal.getToken(content, "PCID=");
                                int iPcID;
                                if (!int.TryParse(sID, out iPcID))
                                {
                                    clsGlobal.logErr("ERROR clsUdpListener ReadUdpCallback invalid PCID", sID);
                                }
                                else if (!fromPc(senderRemote, iPcID))
                                {
                                    clsGlobal.logErr("ERROR clsUdpListener ReadUdpCallback sender is not PC " + sID, senderRemote.ToString());
                                }
                                else
                                {
                                    string sSql = string.Format("Update [PC] set extInfo = '{0}' where ID = {1}", content.Replace("'", "''"), iPcID);
                                    bool bOk = clsGlobal.cDB.executeBySql(sSql);
                                    if (bOk == false)
                                    {
                                        clsGlobal.logErr("ERROR clsUdpListener ReadUdpCallback write udp test sql=" + sSql, string.Empty);
                                    }
                                }
                            }
                        }
                    }


                    // All the data has been read from the 
                    // client. Display it on the console.
                    Console.WriteLine("Read {0} bytes from socket. \n Data : {1}",
                        content.Length, content);
                }
            }
            catch (Exception errSockRec)
            {
                // A receive ended by stopUdpListen closing the socket is no error.
                if (!stopListen) clsGlobal.logErr("ERROR clsUdpListener ReadUdpCallback", errSockRec.Message);
            }
            finally
            {
                // Signal the main thread to continue, also after a failed receive.
                allDone.Set();
            }
        }

        /// <summary>
        /// A request counts only when it comes from one of the installation's PCs: an address
        /// of a PC.pc_name, or this machine over loopback. With oPcID above 0, only that PC counts.
        /// </summary>
        private bool fromPc(EndPoint oSender, int oPcID)
        {
            IPAddress senderIp = ((IPEndPoint)oSender).Address;
            DataSet ds = clsGlobal.cDB.getDataSetBySql("select ID, pc_name from PC");
            if (ds.Tables.Count == 0) return false;
            foreach (DataRow dr in ds.Tables[0].Rows)
            {
                if (oPcID > 0 && clsGlobal.oTi(dr["ID"]) != oPcID) continue;
                string pcName = clsGlobal.oTs(dr["pc_name"]).Trim();
                if (IPAddress.Loopback.Equals(senderIp) && string.Compare(pcName, clsGlobal.myPcName, true) == 0) return true;
                try
                {
                    if (Array.IndexOf(Dns.GetHostAddresses(pcName), senderIp) >= 0) return true;
                }
                catch (SocketException) { }
            }
            return false;
        }
    }
}
