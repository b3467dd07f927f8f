// Stand-in for the MIP SDK's VideoOS.Platform.SDK, .Login and .Messaging members that
// VPlusMilestoneImp calls (see Platform.cs for the description file that plays the server).
using System;
using System.Collections.Generic;
using System.Net;

namespace VideoOS.Platform.SDK
{
    /// <summary>
    /// Initialize does nothing in this stub, while the SDK's Initialize sets up the platform
    /// environment before servers are added.
    /// </summary>
    public static class Environment
    {
        static Dictionary<Uri, NetworkCredential> servers = new Dictionary<Uri, NetworkCredential>();
        static HashSet<Uri> loggedIn = new HashSet<Uri>();

        public static void Initialize()
        {
        }

        /// <summary>
        /// Both AddServer overloads ignore masterOnly here, while the SDK uses it to log in to the
        /// master server only.
        /// </summary>
        public static void AddServer(Uri uri, NetworkCredential credential, bool masterOnly)
        {
            servers[uri] = credential;
        }

        public static void AddServer(Uri uri, CredentialCache credentials, bool masterOnly)
        {
            servers[uri] = credentials.GetCredential(uri, "Basic");
        }

        /// <summary>Reads the system from the file VIDEOOS_SYSTEM names; throws unless the server's
        /// credentials are one of its users.</summary>
        public static void Login(Uri uri, bool masterOnly)
        {
            string path = System.Environment.GetEnvironmentVariable("VIDEOOS_SYSTEM");
            if (string.IsNullOrEmpty(path) || !System.IO.File.Exists(path))
                throw new System.Net.WebException("Server not found: " + uri);
            SystemFile system = new SystemFile(path, uri.Host);
            NetworkCredential nc = servers[uri];
            string password;
            if (nc == null || !system.Users.TryGetValue(nc.UserName, out password) || password != nc.Password)
                throw new UnauthorizedAccessException("Invalid credentials for " + uri);
            SystemFile.Current = system;
            loggedIn.Add(uri);
        }

        public static bool IsLoggedIn(Uri uri)
        {
            return loggedIn.Contains(uri);
        }

        public static void Logout(Uri uri)
        {
            loggedIn.Remove(uri);
            if (loggedIn.Count == 0)
                SystemFile.Current = null;
        }

        internal static NetworkCredential Credential(Uri uri)
        {
            NetworkCredential nc;
            return servers.TryGetValue(uri, out nc) && loggedIn.Contains(uri) ? nc : null;
        }
    }
}

namespace VideoOS.Platform.Login
{
    public static class Util
    {
        public static CredentialCache BuildCredentialCache(Uri uri, string user, string password, string authenticationType)
        {
            CredentialCache cc = new CredentialCache();
            cc.Add(uri, authenticationType, new NetworkCredential(user, password));
            return cc;
        }
    }

    public class LoginSettings
    {
        public Uri Uri { get; internal set; }
        public NetworkCredential NetworkCredential { get; internal set; }
    }

    public static class LoginSettingsCache
    {
        /// <summary>The settings of a server logged in to, or null.</summary>
        public static LoginSettings GetLoginSettings(string serverUri)
        {
            Uri uri = new Uri(serverUri);
            NetworkCredential nc = SDK.Environment.Credential(uri);
            return nc == null ? null : new LoginSettings { Uri = uri, NetworkCredential = nc };
        }
    }
}

namespace VideoOS.Platform.Messaging
{
    public class Message
    {
        public Message(string messageId)
        {
            MessageId = messageId;
        }

        public string MessageId { get; private set; }
        public object Data { get; set; }
    }

    public static class MessageId
    {
        public static class Control
        {
            public const string StartRecordingCommand = "Control.StartRecordingCommand";
            public const string StopRecordingCommand = "Control.StopRecordingCommand";
        }
    }
}
