/*
 * Wraps a native NVR SDK behind INVRProvider. Initialize starts the SDK and RegisterServer stores
 * the address and credentials. Login then opens a session whose user ID and device info later
 * calls rely on. FetchCamerasFromServer builds the channel-number-to-name map that CameraNames
 * exposes, and Start/StopRecording act on a channel only while a session is open. Presets and
 * microphone answers are fixed, volume and mute do nothing, and the finalizer releases the SDK.
 */
using System;
using System.Collections.Generic;
using VideoPlusInterface;
using PreviewDemo;
using System.Reflection;
using log4net;
using System.Runtime.InteropServices;


namespace VideoPlusStubImp
{
	/// <summary>
	/// Holds one device session, so each instance serves a single server.
	/// </summary>
	public class CompanyProvider : INVRProvider
	{
		public CompanyProvider()
		{
		}

		public void Initialize()
		{
			CHCNetSDK.NET_DVR_Init();
			// Runs after NET_DVR_Init so the SDK is started before its connection wait and retry
			// settings are applied for later logins.
			CHCNetSDK.NET_DVR_SetConnectTime(75000, 5);
		}

		~CompanyProvider()
		{
			CHCNetSDK.NET_DVR_Cleanup();//释放SDK资源
		}

		private string m_IPAddress;
		private string m_User;
		private string m_Password;
		private string m_Domain;
		private string m_Authentication;
		private int m_port;

		public void RegisterServer(string IPAddress, string User, string Password, string Domain, string Authentication)
		{
			int iSplitPos = IPAddress.IndexOf(":");
			if (iSplitPos > 0)
			{
				m_IPAddress = IPAddress.Substring(0, iSplitPos);
				// A port after the colon is parsed as a number, so text that is not one throws
				// here; without a colon m_port keeps its previous value.
				m_port = Convert.ToInt32(IPAddress.Substring(iSplitPos + 1));
			}
			else
				m_IPAddress = IPAddress;

			m_User = User;
			m_Password = Password;
			m_Domain = Domain;
			m_Authentication = Authentication;
		}

		/// <summary>
		/// -1 marks no session; the recording methods only call the SDK when this is above -1.
		/// </summary>
		public int m_lUserID = -1;
		public CHCNetSDK.NET_DVR_DEVICEINFO_V30 m_struDeviceInfo;

        private CHCNetSDK.NET_DVR_IPPARACFG m_struIpParCfg;
        private CHCNetSDK.NET_DVR_DECODERCFG_V30 m_struDecoderCfg;
        private CHCNetSDK.NET_DVR_PTZ_POSITION lpPTZPosition; //待设置的PTZ坐标参数


		public bool Login()
		{
			bool ret;
			uint dwReturned = 0;

			try
			{
				//登录注册设备
				m_lUserID = CHCNetSDK.NET_DVR_Login_V30(m_IPAddress, m_port, m_User, m_Password, ref m_struDeviceInfo);
				// A negative ID means the login failed, and it stays stored, so later recording
				// calls are skipped.
				ret = m_lUserID >= 0;
				dwReturned = CHCNetSDK.NET_DVR_GetLastError();        
			}
			catch (Exception)
			{
				dwReturned = CHCNetSDK.NET_DVR_GetLastError();
				ret = false;
			}
			return ret;
		}

		private Dictionary<string, string> cameraNames = new Dictionary<string, string>();

		public bool Logout()
		{
			try
			{
				// Uses the stored ID; an exception from the native call is reported as false.
				return CHCNetSDK.NET_DVR_Logout_V30(m_lUserID);
			}
			catch (Exception)
			{
				return false;
			}
		}

		public IVideoPanel GenerateVideoPanel()
		{
			return new CompanyVideoPanel(this);
		}

		private static readonly log4net.ILog log = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
		public void FetchCamerasFromServer()
		{
			// The unmanaged buffer is sized to the struct and seeded with its current contents for
			// the SDK to fill.
			uint dwSize = (uint)Marshal.SizeOf(m_struIpParCfg);

			IntPtr ptrIpParaCfg = Marshal.AllocHGlobal((Int32)dwSize);
			Marshal.StructureToPtr(m_struIpParCfg, ptrIpParaCfg, false);

			uint dwReturn = 0;
			int iGroupNo = 0;

			// Clearing first lets repeated fetches rebuild the map instead of failing on keys
			// already present.
			cameraNames.Clear();

			if (m_struDeviceInfo.byChanNum > 0)
			{
				// Analog channels get keys 1 to byChanNum and generated names; with byChanNum 4
				// the keys are "1" to "4" and the names "Camera1" to "Camera4".
				for (int i = 0; i < m_struDeviceInfo.byChanNum; i++) 
				{
					string name = "Camera" + (i + 1).ToString();
					cameraNames.Add((i + 1).ToString(), name);
				}
			}
			
			if (m_struDeviceInfo.byIPChanNum >= 0
				&& CHCNetSDK.NET_DVR_GetDVRConfig(m_lUserID, CHCNetSDK.NET_DVR_GET_IPPARACFG, iGroupNo, ptrIpParaCfg, dwSize, ref dwReturn)) 
			{
				m_struIpParCfg = (CHCNetSDK.NET_DVR_IPPARACFG)Marshal.PtrToStructure(ptrIpParaCfg, typeof(CHCNetSDK.NET_DVR_IPPARACFG));
				// Walks 32 IP slots; only enabled ones are added, slot i under key i+33 with its
				// IPv4 text as the name, so slot 0 becomes "33".
				for (int i = 0; i < 32; i++) 
				{
					string IPAdr = m_struIpParCfg.struIPDevInfo[i].struIP.sIpV4;
					if (m_struIpParCfg.struIPDevInfo[i].dwEnable == 1) { //当通道启动时加载该通道
                        cameraNames.Add((i + 1 + 32).ToString(), IPAdr);
					}

                    // Each slot also reads the decoder config for group 33+i into a fresh buffer
                    // that is freed in the same pass, leaving only the last slot's result in
                    // m_struDecoderCfg.
                    dwSize = (uint)Marshal.SizeOf(m_struDecoderCfg);
                    IntPtr ptrDecoderCfg = Marshal.AllocHGlobal((Int32)dwSize);
                    Marshal.StructureToPtr(m_struDecoderCfg, ptrDecoderCfg, false);
                    dwReturn = 0;
                    int iDGroupNo = 33+i;
                    bool res = CHCNetSDK.NET_DVR_GetDVRConfig(m_lUserID, CHCNetSDK.NET_DVR_GET_DECODERCFG_V30, iDGroupNo, ptrDecoderCfg, dwSize, ref dwReturn);
                    uint iLastErr = CHCNetSDK.NET_DVR_GetLastError();
                    m_struDecoderCfg = (CHCNetSDK.NET_DVR_DECODERCFG_V30)Marshal.PtrToStructure(ptrDecoderCfg, typeof(CHCNetSDK.NET_DVR_DECODERCFG_V30));
                    Marshal.FreeHGlobal(ptrDecoderCfg);
				}
			}
			Marshal.FreeHGlobal(ptrIpParaCfg);
		}

		public Dictionary<string, string> CameraNames
		{
			get { return cameraNames; }
		}

        /// <summary>
        /// Returns presets 1 to 16, key equal to value, whatever camera is asked.
        /// </summary>
        public Dictionary<string, string> GetCameraPresets(string cameraID)
        {
            Dictionary<string, string> presets = new Dictionary<string, string>();
            for (int i = 1; i < 17; i++ ) 
            {
                presets.Add(i.ToString(), i.ToString());
            }
            return presets;
        }

        public bool HasPresets(string CameraID)
        {
            return true;
        }

        public void StopRecording(string camera)
        {
            // The camera ID, a key of CameraNames, is its channel number: 1 to byChanNum for
            // analog cameras, 33 upward for IP ones; recording only runs after a successful login.
            int iChannelNum = Convert.ToInt16(camera);
            bool bRet = false;
            if (m_lUserID > -1)
                bRet = CHCNetSDK.NET_DVR_StopDVRRecord(m_lUserID, iChannelNum);
        }

        public void StartRecording(string camera)
        {
            // Same mapping as StopRecording, the camera ID is the channel, so start and stop
            // target the same channel for a given ID.
            int iChannelNum = Convert.ToInt16(camera);
            int iStreamType = 0; //0 - main code stream 
            bool bRet = false;
            if (m_lUserID > -1)
              bRet = CHCNetSDK.NET_DVR_StartDVRRecord(m_lUserID, iChannelNum, iStreamType);
        }

        /// <summary>
        /// Every camera is reported as having a microphone.
        /// </summary>
        public bool HasMicrophone(string camera)
        {
            return true;
        }


        /// <summary>
        /// No effect on any device.
        /// </summary>
        public void SetVolume(float value)
        {
        }

        public void Mute(bool toMute)
        {
        }

	}


}
