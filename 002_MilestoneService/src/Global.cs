using System;
using System.Collections;

namespace MilestoneService
{
    class Global
    {        
        public static Hashtable param = new Hashtable();
        public static string commandline = "";

        /// <summary>
        /// Only the "console" type reads Environment.CommandLine. For any other type, commandline
        /// keeps its current value.
        /// </summary>
        public static void ParseCommandLine(string type)
        {
            if (type == "console")
            {
                // mono
                int ix = Environment.CommandLine.IndexOf("exe");
                // Skips "exe" plus the next two characters. For `"tool.exe" /ip x`, that drops
                // `exe" ` and leaves "/ip x".
                commandline = ix + 5 <= Environment.CommandLine.Length ? Environment.CommandLine.Substring(ix + 5) : "";
            }

            param["ip"] = GetParam("ip");
            param["user"] = GetParam("user");
            param["password"] = GetParam("password");
            param["ListCameras"] = GetParam("ListCameras");
            param["domain"] = GetParam("domain");
            param["provider"] = GetParam("provider");
            param["authentication"] = GetParam("authentication");
        }

        public static string GetParam(string strParam)
        {
            // Splitting on '/' cuts any value that itself contains '/'.
            string[] s = commandline.Split("/".ToCharArray());
            foreach (string str in s)
            {
                // This is a prefix match, and the first segment starting with the name wins.
                if (str.StartsWith(strParam))
                {
                    int i = str.IndexOf(' ');
                    string s2 = "";
                    if (i >= 0)
                    {
                        s2 = str.Length > i + 1 ? str.Substring(i + 1) : "";
                        s2 = s2.Trim();
                    }

                    // A switch with no value returns "true", except password, which returns "".
                    return (string.IsNullOrEmpty(s2.Trim()) ? strParam == "password" ? "" : "true" : s2.Trim());
                }
            }

            return null;
        }
    }
}
