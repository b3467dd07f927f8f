/*
 * Sends short text commands over UDP to a converter at a set IP address on port 65535, and reads
 * its text replies. init must run first: it stores the address, the network object used for debug
 * output and the link speed, turning bits per second into the converter's speed code. Each public
 * operation opens a fresh socket, sends its commands through sendData and closes the socket.
 * sendData waits for a reply through DataArrival for every command except END_CONNECTION. A send,
 * receive or timeout failure is logged and becomes an empty reply.
 */
using System;
using System.Text;
using System.Net;
using System.Net.Sockets;

namespace evraTor
{
    public class clsTibbo
    {
        private const int REMOTE_PORT = 65535;

        private const string END_CONNECTION = "E";
        private const string LOGIN = "L";
        private const string PARAMETER_BAUD_RATE = "PBR";
        private const string SET_BAUD_RATE = "SBR";

        /// <summary>
        /// These codes stand in for a speed in bits per second. init maps 9600 to 3, for example,
        /// and the code is appended as text, so the command becomes SBR3.
        /// </summary>
        public enum BaudRateNum
        {
            br4800 = 2,
            br9600 = 3,
            br19200 = 4,
            br38400 = 5,
            br57600 = 6,
            br115200 = 7,
        }

        UdpClient udpClient;
        private Socket udpSocket = null;
        IPEndPoint ipep;
        private string CmdLine;     // String representing the Command related to the Protocole
        private string Answer;      // Answer that we need to read
        private string ipAddress;
        public string IpAddress
        {
            get { return ipAddress; }
        }
        private int baudRate;
        public int BaudRate
        {
            get { return baudRate; }
        }

        /// <summary>
        /// Speed in bits per second as given to init; it is logged and saved to the app config,
        /// while baudRate holds the code sent to the device.
        /// </summary>
        private int baudRateReal;

        private clsNet currNet;

        public void init(string oIpAddress, int oBaudRate, clsNet oNet)
        {
            currNet = oNet;
            baudRateReal = oBaudRate;
            ipAddress = oIpAddress;

            // A speed not listed below matches no case and leaves baudRate as it was, which is 0
            // if no earlier init set it.
            switch (oBaudRate)
            {
                case 4800:
                    baudRate = (int)BaudRateNum.br4800;
                    break;
                case 9600:
                    baudRate = (int)BaudRateNum.br9600;
                    break;
                case 19200:
                    baudRate = (int)BaudRateNum.br19200;
                    break;
                case 38400:
                    baudRate = (int)BaudRateNum.br38400;
                    break;
                case 57600:
                    baudRate = (int)BaudRateNum.br57600;
                    break;
                case 115200:
                    baudRate = (int)BaudRateNum.br115200;
                    break;
            }

        }

        /// <summary>
        /// Each call makes a new socket and replaces the field; the methods below close it when
        /// they are done. Errors are logged and reported as false, and the callers then send
        /// nothing.
        /// </summary>
        public bool createUdpSocket()
        {
            try
            {
                // IPAddress.Parse throws on a malformed address, which lands in the catch and
                // returns false.
                ipep = new IPEndPoint(IPAddress.Parse(ipAddress), REMOTE_PORT);

                // create a UDP datagramm with the given remote port and ip address
                udpSocket = new Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp);
                // The receive timeout, in milliseconds, makes ReceiveFrom in DataArrival throw
                // when no reply comes, instead of blocking.
                udpSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, clsGlobal.tibboSettingReceiveAnswerTimeout);
                return true;
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR clsTibbo createUdpSocket ip=" + ipAddress, ex.Message);
                return false;
            }
        }

        /// <summary>
        /// The steps run in a fixed order: log in, set the speed, then apply it as the current
        /// parameter. Returns 0 when the last reply is exactly "A" and 1 otherwise. The configured
        /// speed is saved only when the converter accepted it.
        /// </summary>
        public int setPermanentBaudRate()
        {
            if (clsGlobal.sendCommandsToDebugMonitor)
            {
                clsGlobal.debugPrint("Set permanent BaudRate  ip=" + ipAddress + " To baudRate=" + baudRateReal.ToString(), currNet);
            }

            if (!createUdpSocket()) { return 1; }
            string answer = sendData(LOGIN);
            answer = sendData(SET_BAUD_RATE + baudRate.ToString());
            answer = sendData(PARAMETER_BAUD_RATE + baudRate.ToString());
            udpSocket.Close();
            // The setting is written only when it differs from the stored commBaudRate, so
            // re-applying 9600 when 9600 is already saved skips the file write.
            if (answer.CompareTo("A") == 0 && clsGlobal.commBaudRate != baudRateReal)
            {
                clsGlobal.commBaudRate = baudRateReal;
                clsGlobal.saveToAppConfig("commBaudRate", baudRateReal.ToString());
            }
            // Only the bytes received are decoded, so a converter's "A" matches exactly.
            if (answer.CompareTo("A") != 0)
            {
                return 1;
            }
            return 0;
        }

        public void setTempBaudRate()
        {
            // Sends only the PBR command, without LOGIN or SBR, and discards the reply, so nothing
            // reports whether the speed took effect.
            if (!createUdpSocket()) { return; }
            string answer = sendData(PARAMETER_BAUD_RATE + baudRate.ToString());
            udpSocket.Close();
        }


        public string resetTibbo()
        {
            // Every path here returns an empty string: sendData reads no reply after
            // END_CONNECTION, and the failure paths return empty too.
            string answer = string.Empty;
            try
            {
                if (clsGlobal.sendCommandsToDebugMonitor)
                {
                    clsGlobal.debugPrint("Reset Tibbo ip=" + ipAddress, currNet);
                }
                if (!createUdpSocket()) { return answer; }
                answer = sendData(LOGIN);
                answer = sendData(END_CONNECTION);
                udpSocket.Close();
                return answer;
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR clsTibbo resetTibbo ip=" + ipAddress, ex.Message);
                return string.Empty;
            }
        }

        private string sendData(string oTxt)
        {
            string result = string.Empty;
            try
            {
                // ASCII encoding turns a non-ASCII character into '?'; the commands here are
                // letters and digits only.
                byte[] buffer = Encoding.ASCII.GetBytes(oTxt);
                udpSocket.SendTo(buffer, buffer.Length, SocketFlags.None, ipep);
                result = string.Empty;

                // Skipping the read for END_CONNECTION means the call does not wait out the
                // receive timeout.
                if (oTxt != END_CONNECTION)
                {
                    result = DataArrival();
                }
            }
            catch (Exception ex)
            {
                // The empty result then reads as a non-"A" reply, so setPermanentBaudRate returns
                // 1.
                clsGlobal.logErr("ERROR clsTibbo sendData ip=" + ipAddress + " command =" + oTxt, ex.Message);
            }

            return result;
        }

        private string DataArrival()
        {
            try
            {
                IPEndPoint senderIpep = new IPEndPoint(IPAddress.Any, 0);
                byte[] recv = new byte[256];
                EndPoint senderEp = senderIpep;
                // ReceiveFrom fills senderEp with the source address, which is not used
                // afterwards.
                int count = udpSocket.ReceiveFrom(recv, ref senderEp);
                return Encoding.ASCII.GetString(recv, 0, count);
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR clsTibbo DataArrival ip=" + ipAddress, ex.Message);
                return string.Empty;
            }
        }
    }
}
