using System;
using System.Collections.Generic;

namespace VideoPlusInterface
{
    /// <summary>
    /// A recorder plug-in, loaded by MilestoneService from VPlus&lt;NAME&gt;Imp.dll. Camera and
    /// preset dictionaries map an id to a name.
    /// </summary>
    public interface INVRProvider
    {
        void Initialize();
        void RegisterServer(string IPAddress, string User, string Password, string Domain, string Authentication);
        bool Login();
        bool Logout();
        IVideoPanel GenerateVideoPanel();
        void FetchCamerasFromServer();
        Dictionary<string, string> CameraNames { get; }
        Dictionary<string, string> GetCameraPresets(string cameraID);
        bool HasPresets(string CameraID);
        bool HasMicrophone(string cameraID);
        void StartRecording(string CameraID);
        void StopRecording(string CameraID);
    }

    /// <summary>
    /// The video panel a provider hands to its host.
    /// </summary>
    public interface IVideoPanel
    {
    }
}
