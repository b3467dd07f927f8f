// Stand-in for the DVR SDK wrapper class PreviewDemo.CHCNetSDK (over the DVR maker's native SDK) and
// for the DVR itself: only the members CompanyProvider calls, compiled into VPlusStubImp. The DVR is a
// description file whose path is in the environment variable HCNETSDK_DVR:
//
//   address 127.0.0.1 8000      where the DVR listens (host and port)
//   user admin 12345            the user and password that may log in
//   analog 2                    number of analog channels (channels 1..n)
//   ip 1 10.1.1.21 enabled      IP channel slot 1..32 (channel 32 + slot), its address, enabled/disabled
//   recording 33                a channel that records; Start/StopDVRRecord add or drop these lines
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;

namespace PreviewDemo
{
    public class CHCNetSDK
    {
        public const uint NET_DVR_GET_IPPARACFG = 1;
        public const uint NET_DVR_GET_DECODERCFG_V30 = 2;
        public const int MAX_IP_DEVICE = 32;

        const uint NET_DVR_NOERROR = 0, NET_DVR_PASSWORD_ERROR = 1, NET_DVR_NOINIT = 3, NET_DVR_CHANNEL_ERROR = 4,
            NET_DVR_NETWORK_FAIL_CONNECT = 7, NET_DVR_PARAMETER_ERROR = 17, NET_DVR_USER_NOT_LOGGED_IN = 47;

        static readonly object sync = new object();
        static int initCount;
        static uint lastError;
        static int nextUserId;
        static Dictionary<int, string> sessions = new Dictionary<int, string>();

        /// <summary>
        /// Holds only the two channel counts. The SDK's structure of this name has many more
        /// fields, so its size and field offsets differ from the stub's.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct NET_DVR_DEVICEINFO_V30
        {
            public byte byChanNum;
            public byte byIPChanNum;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct NET_DVR_IPADDR
        {
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 16)]
            public string sIpV4;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct NET_DVR_IPDEVINFO
        {
            public uint dwEnable;
            public NET_DVR_IPADDR struIP;
        }

        /// <summary>
        /// Holds only the IP device table. The SDK's structure also carries other members, so
        /// Marshal.SizeOf gives a different size here than for the real one.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct NET_DVR_IPPARACFG
        {
            public uint dwSize;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = MAX_IP_DEVICE)]
            public NET_DVR_IPDEVINFO[] struIPDevInfo;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct NET_DVR_DECODERCFG_V30
        {
            public uint dwSize;
        }

        /// <summary>
        /// Empty in this stub, unlike the SDK's structure of this name, which has fields.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct NET_DVR_PTZ_POSITION
        {
        }

        public static bool NET_DVR_Init()
        {
            lock (sync) initCount++;
            return true;
        }

        /// <summary>
        /// Both arguments are ignored, and the stub only reports whether Init has been called. The
        /// SDK uses them to set its connection timeout and retry count.
        /// </summary>
        public static bool NET_DVR_SetConnectTime(uint dwWaitTime, uint dwTryTimes)
        {
            return initCount > 0 || Fail(NET_DVR_NOINIT);
        }

        /// <summary>Undoes one NET_DVR_Init; the last one drops every login. Safe from a finalizer.</summary>
        public static bool NET_DVR_Cleanup()
        {
            lock (sync)
            {
                if (initCount > 0 && --initCount == 0)
                    sessions.Clear();
            }
            return true;
        }

        public static int NET_DVR_Login_V30(string sDVRIP, int wDVRPort, string sUserName, string sPassword, ref NET_DVR_DEVICEINFO_V30 lpDeviceInfo)
        {
            if (initCount == 0)
                return FailLogin(NET_DVR_NOINIT);
            string path = Environment.GetEnvironmentVariable("HCNETSDK_DVR");
            List<string[]> dvr = path != null && File.Exists(path) ? Read(path) : new List<string[]>();
            if (Value(dvr, "address", 1) != sDVRIP || Value(dvr, "address", 2) != wDVRPort.ToString())
                return FailLogin(NET_DVR_NETWORK_FAIL_CONNECT);
            if (Value(dvr, "user", 1) != sUserName || Value(dvr, "user", 2) != sPassword)
                return FailLogin(NET_DVR_PASSWORD_ERROR);
            lpDeviceInfo.byChanNum = byte.Parse(Value(dvr, "analog", 1) ?? "0");
            lpDeviceInfo.byIPChanNum = (byte)dvr.FindAll(t => t[0] == "ip").Count;
            lock (sync)
            {
                sessions[nextUserId] = path;
                lastError = NET_DVR_NOERROR;
                return nextUserId++;
            }
        }

        public static uint NET_DVR_GetLastError()
        {
            return lastError;
        }

        public static bool NET_DVR_Logout_V30(int iUserID)
        {
            lock (sync)
                return sessions.Remove(iUserID) || Fail(NET_DVR_USER_NOT_LOGGED_IN);
        }

        /// <summary>Fills the whole buffer: the IP channel table, or a decoder block for an enabled IP
        /// channel (zeros and false for any other channel).</summary>
        public static bool NET_DVR_GetDVRConfig(int lUserID, uint dwCommand, int lChannel, IntPtr lpOutBuffer, uint dwOutBufferSize, ref uint lpBytesReturned)
        {
            Marshal.Copy(new byte[dwOutBufferSize], 0, lpOutBuffer, (int)dwOutBufferSize);
            string path;
            if (!sessions.TryGetValue(lUserID, out path))
                return Fail(NET_DVR_USER_NOT_LOGGED_IN);
            List<string[]> dvr = Read(path);
            object config;
            if (dwCommand == NET_DVR_GET_IPPARACFG)
            {
                NET_DVR_IPPARACFG cfg = new NET_DVR_IPPARACFG { struIPDevInfo = new NET_DVR_IPDEVINFO[MAX_IP_DEVICE] };
                foreach (string[] t in dvr.FindAll(t => t[0] == "ip" && t.Length > 2))
                {
                    int slot = int.Parse(t[1]) - 1;
                    cfg.struIPDevInfo[slot].struIP.sIpV4 = t[2];
                    cfg.struIPDevInfo[slot].dwEnable = t.Length > 3 && t[3] == "enabled" ? 1u : 0u;
                }
                config = cfg;
            }
            else if (dwCommand == NET_DVR_GET_DECODERCFG_V30)
            {
                if (!IpChannelEnabled(dvr, lChannel))
                    return Fail(NET_DVR_CHANNEL_ERROR);
                config = new NET_DVR_DECODERCFG_V30();
            }
            else
                return Fail(NET_DVR_PARAMETER_ERROR);
            uint size = (uint)Marshal.SizeOf(config);
            if (size > dwOutBufferSize)
                return Fail(NET_DVR_PARAMETER_ERROR);
            Marshal.StructureToPtr(config, lpOutBuffer, false);
            lpBytesReturned = size;
            lastError = NET_DVR_NOERROR;
            return true;
        }

        /// <summary>
        /// lRecordType is ignored in this stub, while the SDK takes it as the kind of recording to
        /// start.
        /// </summary>
        public static bool NET_DVR_StartDVRRecord(int lUserID, int lChannel, int lRecordType)
        {
            return SetRecording(lUserID, lChannel, true);
        }

        public static bool NET_DVR_StopDVRRecord(int lUserID, int lChannel)
        {
            return SetRecording(lUserID, lChannel, false);
        }

        static bool SetRecording(int lUserID, int lChannel, bool recording)
        {
            string path;
            if (!sessions.TryGetValue(lUserID, out path))
                return Fail(NET_DVR_USER_NOT_LOGGED_IN);
            List<string[]> dvr = Read(path);
            int analog = int.Parse(Value(dvr, "analog", 1) ?? "0");
            if (!(lChannel >= 1 && lChannel <= analog) && !IpChannelEnabled(dvr, lChannel))
                return Fail(NET_DVR_CHANNEL_ERROR);
            List<string> lines = new List<string>(File.ReadAllLines(path));
            lines.RemoveAll(l => l.Trim() == "recording " + lChannel);
            if (recording)
                lines.Add("recording " + lChannel);
            File.WriteAllLines(path, lines);
            lastError = NET_DVR_NOERROR;
            return true;
        }

        static bool IpChannelEnabled(List<string[]> dvr, int lChannel)
        {
            return dvr.Exists(t => t[0] == "ip" && t.Length > 3 && t[1] == (lChannel - 32).ToString() && t[3] == "enabled");
        }

        static List<string[]> Read(string path)
        {
            List<string[]> dvr = new List<string[]>();
            foreach (string line in File.ReadAllLines(path))
            {
                string[] t = line.Split((char[])null, StringSplitOptions.RemoveEmptyEntries);
                if (t.Length > 0 && !t[0].StartsWith("#"))
                    dvr.Add(t);
            }
            return dvr;
        }

        static string Value(List<string[]> dvr, string key, int index)
        {
            string[] t = dvr.Find(x => x[0] == key);
            return t != null && t.Length > index ? t[index] : null;
        }

        static int FailLogin(uint error)
        {
            lastError = error;
            return -1;
        }

        static bool Fail(uint error)
        {
            lastError = error;
            return false;
        }
    }
}
