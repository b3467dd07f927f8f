/*
 * Turns the process command line into a table of named options: ParseCommandLine strips the
 * program path, then reads seven fixed names through GetParam into the shared param table that
 * Program checks and reads.
 */
using System;
using System.Collections;

namespace MilestoneService
{
    class Global
    {        
        public static Hashtable param = new Hashtable();
        public static string commandline = "";

        public static void ParseCommandLine(string type)
        {
            if (type == "console")
            {
                // mono
                int ix = Environment.CommandLine.IndexOf("exe");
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
            string[] segments = commandline.Split("/".ToCharArray());
            foreach (string segment in segments)
            {
                if (segment.StartsWith(strParam))
                {
                    int i = segment.IndexOf(' ');
                    string value = "";
                    if (i >= 0)
                    {
                        value = segment.Length > i + 1 ? segment.Substring(i + 1) : "";
                        value = value.Trim();
                    }

                    // A name with no value counts as a flag and yields "true", except password,
                    // which yields an empty string; a name not found at all yields null.
                    return (string.IsNullOrEmpty(value.Trim()) ? strParam == "password" ? "" : "true" : value.Trim());
                }
            }

            return null;
        }
    }
}
