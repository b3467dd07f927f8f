// Stand-in for the Milestone MIP SDK assembly VideoOS.Platform and the management/recording servers
// behind it: only the members VPlusMilestoneImp calls. The system the server would serve is read at
// login from a description file whose path is in the environment variable VIDEOOS_SYSTEM:
//
//   user NAME PASSWORD          a user who may log in (any number of lines)
//   server NAME TYPE            a recording server (TYPE XPE or XPCORS are recording servers)
//     folder NAME               a camera folder; nesting is by indentation
//       camera NAME             a camera; "camera NAME recording" while it records
//         preset NAME           a preset of the camera above
//         microphone NAME       a microphone related to the camera above
//
// Ids are made from the item's path, so they stay the same between runs. Start/StopRecordingCommand
// sent to a camera add or drop the word "recording" on its line and write the file back.
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using VideoOS.Platform.Messaging;

namespace VideoOS.Platform
{
    public static class Kind
    {
        public static readonly Guid Camera = new Guid("00000000-0000-0000-0000-00000000000c");
        public static readonly Guid Server = new Guid("00000000-0000-0000-0000-000000000005");
        public static readonly Guid Microphone = new Guid("00000000-0000-0000-0000-00000000000a");
        public static readonly Guid PlaybackController = new Guid("00000000-0000-0000-0000-0000000000bc");
        internal static readonly Guid Preset = new Guid("00000000-0000-0000-0000-00000000000b");
    }

    public enum FolderType { No, SystemDefined, UserDefined }
    public enum ItemHierarchy { SystemDefined, UserDefined, Both }
    public enum HasRelated { No, Yes }
    public enum HasChildren { No, Yes }

    public class ServerId
    {
        public Guid Id { get; internal set; }
        public string ServerType { get; internal set; }
    }

    public class FQID
    {
        public ServerId ServerId { get; internal set; }
        public Guid ParentId { get; internal set; }
        public Guid ObjectId { get; internal set; }
        public Guid Kind { get; internal set; }
        public FolderType FolderType { get; internal set; }
        public string ObjectIdString { get { return ObjectId.ToString(); } }
    }

    public class Item
    {
        internal List<Item> children = new List<Item>();
        internal List<Item> related = new List<Item>();
        internal int line;

        public string Name { get; internal set; }
        public FQID FQID { get; internal set; }
        public HasChildren HasChildren { get { return children.Count > 0 ? HasChildren.Yes : HasChildren.No; } }
        public HasRelated HasRelated { get { return related.Count > 0 ? HasRelated.Yes : HasRelated.No; } }
        public List<Item> GetChildren() { return new List<Item>(children); }
        public List<Item> GetRelated() { return new List<Item>(related); }
    }

    public class Configuration
    {
        public static readonly Configuration Instance = new Configuration();

        /// <summary>The camera tree of the system logged in to: one top item holding the servers.</summary>
        public List<Item> GetItemsByKind(Guid kind, ItemHierarchy hierarchy)
        {
            SystemFile system = SystemFile.Current;
            return kind == Kind.Camera && system != null ? new List<Item> { system.Top } : new List<Item>();
        }
    }

    public class EnvironmentManager
    {
        public static readonly EnvironmentManager Instance = new EnvironmentManager();

        public void SendMessage(Message message, FQID destination)
        {
            SystemFile system = SystemFile.Current;
            if (system == null)
                throw new InvalidOperationException("Not logged in");
            if (message.MessageId == MessageId.Control.StartRecordingCommand)
                system.SetRecording(destination.ObjectId, true);
            else if (message.MessageId == MessageId.Control.StopRecordingCommand)
                system.SetRecording(destination.ObjectId, false);
        }
    }

    /// <summary>The description file read at login, and the items made from it.</summary>
    internal class SystemFile
    {
        internal static SystemFile Current;

        string path;
        string[] lines;
        internal Item Top;
        internal Dictionary<string, string> Users = new Dictionary<string, string>();
        Dictionary<Guid, Item> cameras = new Dictionary<Guid, Item>();

        internal SystemFile(string path, string host)
        {
            this.path = path;
            lines = File.ReadAllLines(path);
            Top = NewItem(host, host, Kind.Server, new ServerId { Id = Id(host), ServerType = "" }, Guid.Empty, FolderType.SystemDefined);
            var stack = new List<KeyValuePair<int, Item>>();
            for (int i = 0; i < lines.Length; i++)
            {
                string[] t = lines[i].Split((char[])null, StringSplitOptions.RemoveEmptyEntries);
                if (t.Length < 2 || t[0].StartsWith("#"))
                    continue;
                if (t[0] == "user")
                {
                    Users[t[1]] = t.Length > 2 ? t[2] : "";
                    continue;
                }
                int indent = lines[i].Length - lines[i].TrimStart().Length;
                while (stack.Count > 0 && stack[stack.Count - 1].Key >= indent)
                    stack.RemoveAt(stack.Count - 1);
                Item parent = stack.Count > 0 ? stack[stack.Count - 1].Value : Top;
                string itemPath = parent.FQID.ObjectId + "/" + t[1];
                Item item;
                switch (t[0])
                {
                    case "server":
                        item = NewItem(itemPath, t[1], Kind.Server, new ServerId { Id = Id(itemPath), ServerType = t.Length > 2 ? t[2] : "" }, Top.FQID.ObjectId, FolderType.No);
                        parent.children.Add(item);
                        break;
                    case "folder":
                        item = NewItem(itemPath, t[1], Kind.Camera, parent.FQID.ServerId, parent.FQID.ServerId.Id, FolderType.UserDefined);
                        parent.children.Add(item);
                        break;
                    case "camera":
                        item = NewItem(itemPath, t[1], Kind.Camera, parent.FQID.ServerId, parent.FQID.ServerId.Id, FolderType.No);
                        parent.children.Add(item);
                        cameras[item.FQID.ObjectId] = item;
                        break;
                    case "preset":
                        item = NewItem(itemPath, t[1], Kind.Preset, parent.FQID.ServerId, parent.FQID.ObjectId, FolderType.No);
                        parent.children.Add(item);
                        break;
                    case "microphone":
                        item = NewItem(itemPath, t[1], Kind.Microphone, parent.FQID.ServerId, parent.FQID.ServerId.Id, FolderType.No);
                        parent.related.Add(item);
                        break;
                    default:
                        throw new InvalidDataException(path + ":" + (i + 1) + ": unknown item " + t[0]);
                }
                item.line = i;
                stack.Add(new KeyValuePair<int, Item>(indent, item));
            }
        }

        internal void SetRecording(Guid camera, bool recording)
        {
            int i = cameras[camera].line;
            string indent = lines[i].Substring(0, lines[i].Length - lines[i].TrimStart().Length);
            string[] t = lines[i].Split((char[])null, StringSplitOptions.RemoveEmptyEntries);
            lines[i] = indent + "camera " + t[1] + (recording ? " recording" : "");
            File.WriteAllLines(path, lines);
        }

        static Item NewItem(string itemPath, string name, Guid kind, ServerId server, Guid parent, FolderType folder)
        {
            return new Item { Name = name, FQID = new FQID { Kind = kind, ServerId = server, ParentId = parent, ObjectId = Id(itemPath), FolderType = folder } };
        }

        static Guid Id(string text)
        {
            using (MD5 md5 = MD5.Create())
                return new Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(text)));
        }
    }
}
