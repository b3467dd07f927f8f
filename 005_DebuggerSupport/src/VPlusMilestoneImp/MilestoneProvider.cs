/*
 * Connects to a video management server through the VideoOS Platform SDK, indexes its cameras, and
 * sends recording commands to them. Calls depend on order: Initialize sets up the SDK environment,
 * RegisterServer stores the server URI and adds credentials for it, Login uses that URI, and
 * FetchCamerasFromServer fills the dictionaries keyed by the camera ObjectId string. The lookup
 * methods and StartRecording/StopRecording only read those dictionaries, so they know only cameras
 * found by a fetch. Presets are kept per camera as preset id mapped to a name and FQID pair.
 */
using System;
using System.Collections.Generic;
using VideoOS.Platform;
using VideoPlusInterface;
using VideoOS.Platform.SDK;
using VideoOS.Platform.Login;
using System.Net;
using VideoOS.Platform.Messaging;
using log4net;

namespace VPlusMilestoneImp
{
    public class MilestoneProvider : INVRProvider
    {
        String hostManagementService;
        /// <summary>
        /// Camera ObjectId string to the camera Item, filled only by FindAllCameras.
        /// </summary>
        Dictionary<string, Item> allCameras = new Dictionary<string, Item>();
        private static readonly ILog log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// Camera ObjectId string to a microphone Item related to that camera; when a camera has
        /// several related microphones, the last one seen is kept.
        /// </summary>
        public Dictionary<string, Item> microphoneID = new Dictionary<string, Item>();
        Dictionary<string, String> cameraNames = new Dictionary<string, String>();
        Uri myURI;
        /// <summary>
        /// Camera ObjectId string to a map of preset ObjectIdString to the preset's name and FQID;
        /// only cameras that had child items get an entry.
        /// </summary>
        Dictionary<string, Dictionary<string, KeyValuePair<string, FQID>>> CameraPresets = new Dictionary<string, Dictionary<string, KeyValuePair<string, FQID>>>();
        /// <summary>
        /// Reassigned for each camera with children in FindAllCameras; every instance built here
        /// ends up stored in CameraPresets.
        /// </summary>
        Dictionary<string, KeyValuePair<string, FQID>> myCameraPresets;
        /// <summary>
        /// Overwritten for each recording server processed, so after a fetch it holds the name of
        /// the last one.
        /// </summary>
        String ServerName;

        public void Initialize()
        {
            log.Info("MilestoneProvider Initialze called");
            VideoOS.Platform.SDK.Environment.Initialize();
            log.Info("MilestoneProvider Initialzed");
        }

        private object PlaybackTimeChangedHandler(Message message, FQID dest, FQID sender)
        {
            DateTime timestamp = (DateTime)message.Data;
            if (sender.Kind == Kind.PlaybackController)
            {
            }
            return null;
        }

        public void RegisterServer(String IPAddress, String User, String Password, String Domain, String Authentication)
        {
            hostManagementService = IPAddress;
            if (!hostManagementService.StartsWith("http://"))
            {
                hostManagementService = "http://" + hostManagementService;
            }
            myURI = new Uri(hostManagementService);
            if (Authentication.ToLower() == "basic")
            {
                CredentialCache cc = Util.BuildCredentialCache(myURI, User, Password, "Basic");
                VideoOS.Platform.SDK.Environment.AddServer(myURI, cc, false);
            }
            else
            {
                NetworkCredential nc = new NetworkCredential(User, Password, Domain);
                VideoOS.Platform.SDK.Environment.AddServer(myURI, nc, false);
            }
        }
        /// <summary>
        /// Before RegisterServer the URI is null, so the login call throws and this returns false.
        /// Any exception during login or settings lookup gives false; otherwise the result is the
        /// SDK's logged-in state for this URI.
        /// </summary>
        public bool Login()
        {
            try
            {

                VideoOS.Platform.SDK.Environment.Login(myURI, false);
                LoginSettingsCache.GetLoginSettings(hostManagementService);
                return VideoOS.Platform.SDK.Environment.IsLoggedIn(myURI);
            }
            catch (Exception)
            {
                return false;
            }
        }
        /// <summary>
        /// Returns true when the SDK logout returns without throwing.
        /// </summary>
        public bool Logout()
        {
            try
            {
                VideoOS.Platform.SDK.Environment.Logout(myURI);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        public IVideoPanel GenerateVideoPanel()
        {
            return new MilestoneVideoPanel(this);
        }

        /// <summary>
        /// Indexing [0] throws when no system-defined camera root exists. Only child servers whose
        /// ServerType is "XPE" or "XPCORS" are walked. The dictionaries are not cleared, so a
        /// repeated fetch keeps earlier entries.
        /// </summary>
        public void FetchCamerasFromServer()
        {

            Item parentCameraItem = VideoOS.Platform.Configuration.Instance.GetItemsByKind(Kind.Camera, ItemHierarchy.SystemDefined)[0];
            List<Item> cameraItems = parentCameraItem.GetChildren();

            List<Item> recordingServers = new List<Item>();
            foreach (Item childitem in cameraItems)
            {
                if (childitem.FQID.Kind == Kind.Server)
                {
                    if (childitem.FQID.ServerId.ServerType == "XPE" || childitem.FQID.ServerId.ServerType == "XPCORS")
                    {
                        recordingServers.Add(childitem);
                    }
                }
            }
            foreach (Item recordingServer in recordingServers)
            {
                Console.WriteLine("");
                Console.WriteLine("Processing recording server {0}", recordingServer.Name);
                Console.WriteLine("");
                List<Item> itemsOnRecorder = recordingServer.GetChildren();
                // The recorder's server id restricts FindAllCameras to cameras whose ParentId is
                // this recorder.
                FindAllCameras(itemsOnRecorder, recordingServer.FQID.ServerId.Id);
                ServerName = recordingServer.Name;
            }

        }

        public Dictionary<string, String> CameraNames
        {
            get
            {
                return cameraNames;
            }
        }
        /// <summary>
        /// Returns the stored Item, not an FQID; an unknown id throws KeyNotFoundException.
        /// </summary>
        public Item GetFQID(String cameraID)
        {
            return allCameras[cameraID];
        }



        /// <summary>
        /// Walks items recursively: a non-folder camera belonging to this recorder is indexed, any
        /// other item that is a folder is descended into, and everything else is ignored.
        /// </summary>
        private void FindAllCameras(List<Item> items, Guid recorderGuid)
        {
            foreach (Item item in items)
            {
                if (item.FQID.Kind == Kind.Camera && item.FQID.ParentId == recorderGuid && item.FQID.FolderType == FolderType.No)
                {
                    // A camera reached through more than one folder is indexed once; without this
                    // check the CameraPresets.Add below would throw ArgumentException on the
                    // second visit.
                    if (!allCameras.ContainsKey(item.FQID.ObjectId.ToString()))
                    {
                        allCameras[item.FQID.ObjectId.ToString()] = item;
                        cameraNames[item.FQID.ObjectId.ToString()] = item.Name;
                        if (item.HasRelated == HasRelated.Yes)
                        {
                            List<Item> relations = item.GetRelated();
                            foreach (Item subItems in relations)
                            {
                                if (subItems.FQID.Kind == Kind.Microphone)
                                {
                                    microphoneID[item.FQID.ObjectId.ToString()] = subItems;
                                }
                            }
                        }
                        if (item.HasChildren == HasChildren.Yes)
                        {
                            // The camera's child items are taken as its presets; two children with
                            // the same ObjectIdString would make Add throw.
                            myCameraPresets = new Dictionary<string, KeyValuePair<string, FQID>>();
                            List<Item> cameraChildren = item.GetChildren();
                            foreach (Item childItem in cameraChildren)
                            {
                                String presetID = childItem.FQID.ObjectIdString;
                                KeyValuePair<string,FQID> presetInfo = new KeyValuePair<string,FQID>(childItem.Name,childItem.FQID);
                                myCameraPresets.Add(presetID, presetInfo);
                            }
                            CameraPresets.Add(item.FQID.ObjectId.ToString(), myCameraPresets);
                        }
                        Console.WriteLine("    -> having Camera {0} ", item.FQID.ObjectId);
                        Console.WriteLine("                     {0}", item.Name);
                    }
                }
                else
                {
                    // Folders are searched with the same recorder id, so cameras nested at any
                    // depth are found.
                    if (item.FQID.FolderType != FolderType.No)
                    {
                        FindAllCameras(item.GetChildren(),recorderGuid);
                    }
                }
            }
        }

        /// <summary>
        /// Returns null for an unknown camera or preset.
        /// </summary>
        public FQID GetPresetFQID(String cameraID, String presetID)
        {
            Dictionary<string, KeyValuePair<string, FQID>> cameraPresets = null;
            if (CameraPresets.ContainsKey(cameraID))
            {
                cameraPresets = CameraPresets[cameraID];
                if (cameraPresets.ContainsKey(presetID))
                {
                    return cameraPresets[presetID].Value;
                }
                else
                {
                    // eigentlich illegaler Fall!!!
                    return null;
                }
            }
            else
            {
                // eigentlich illegaler Fall!!!
                return null;
            }
        }
        /// <summary>
        /// The camera must have a presets entry, which HasPresets reports; otherwise the indexer
        /// throws KeyNotFoundException. A new dictionary is built, so changes to it do not touch
        /// the stored presets.
        /// </summary>
        public Dictionary<string, string> GetCameraPresets(String cameraID)
        {
            Dictionary<string, string> presetInfo = new Dictionary<string, string>();
            Dictionary<string, KeyValuePair<string, FQID>> cameraPresets = CameraPresets[cameraID];
            foreach (KeyValuePair<string, KeyValuePair<string, FQID>> p in cameraPresets)
            {
                String presetID = p.Key;
                KeyValuePair<string, FQID> myKVP = p.Value;
                String presetName = myKVP.Key;
                // The result maps preset ObjectIdString to preset name.
                presetInfo.Add(presetID, presetName);
            }
            return presetInfo;
        }
        public Boolean HasPresets(String CameraID)
        {
            return CameraPresets.ContainsKey(CameraID);
        }
        /// <summary>
        /// True only when a related microphone was found for this camera during a fetch.
        /// </summary>
        public Boolean HasMicrophone(String cameraID)
        {
            return microphoneID.ContainsKey(cameraID);
        }

        /// <summary>
        /// The start command goes to the camera's FQID through EnvironmentManager; an id not found
        /// by a fetch throws from GetFQID.
        /// </summary>
        public void StartRecording(String CameraID)
        {
            Item item = GetFQID(CameraID);

            EnvironmentManager.Instance.SendMessage(new Message(MessageId.Control.StartRecordingCommand), item.FQID);
        }

        /// <summary>
        /// Mirrors StartRecording with the stop command, with the same lookup rule.
        /// </summary>
        public void StopRecording(String CameraID)
        {
            Item item = GetFQID(CameraID);

            EnvironmentManager.Instance.SendMessage(new Message(MessageId.Control.StopRecordingCommand), item.FQID);
        }
    }
    
}
