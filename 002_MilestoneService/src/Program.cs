/*
 * Console tool that connects to a video recorder through a provider plug-in and writes its camera
 * list to an XML file. Main reads the options parsed by Global and loads the provider DLL named by
 * the provider option through CreateProviderInstance. It then calls Initialize, RegisterServer,
 * Login and FetchCamerasFromServer in that order before reading CameraNames and per-camera
 * presets. The result is saved as a data element holding Camera elements, each with ID and Name
 * attributes and optional Preset children, after which Main logs out.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using System.Reflection;

using VideoPlusInterface;
using System.Windows.Forms;

namespace MilestoneService
{
    class Program
    {
        static void Main(string[] args)
        {
            Global.ParseCommandLine("console");

            string[] sParams = new string[] { "ip", "user", "password", "ListCameras", "domain", "provider", "authentication" };

            foreach (string s in sParams)
            {
                // Every option must appear on the command line, even password, which may be given
                // without a value; the first absent one stops the program after a key press.
                if (Global.param[s] == null)
                {
                    Console.WriteLine("Missing parameter:" + s);
                    Console.ReadKey();
                    return;
                }
            }

            string ip = Global.param["ip"].ToString();
            string userName = Global.param["user"].ToString();
            string password = Global.param["password"].ToString();
            string listCameras = Global.param["ListCameras"].ToString();
            string domain = Global.param["domain"].ToString();
            string provider = Global.param["provider"].ToString();
            string authentication = Global.param["authentication"].ToString();

            INVRProvider videoControl = null;
            // The DLL name is built from the upper-cased value, so /provider milestone looks for
            // VPlusMILESTONEImp.dll.
            provider = provider.ToUpper();
            if (provider != "")
            {
                videoControl = CreateProviderInstance(provider);
            }
            // A null result covers every load failure in CreateProviderInstance, so the message
            // cannot tell a missing file from a DLL without a matching type.
            if (videoControl == null)
            {
                MessageBox.Show("Cannot find the dll file \"VPlus" + provider + "Imp.dll\" corresponding to the DVR. Please make sure that the DVR name is correct.");
                Application.Exit();
                return;
            }
            videoControl.Initialize();
            videoControl.RegisterServer(ip, userName, password, domain, authentication);

            StringBuilder sbuilder = new StringBuilder();

            // On a failed login nothing is fetched or written and Logout is not called.
            if (!videoControl.Login())
            {
                sbuilder.AppendFormat("Failed to connected to {0}", ip);
                Console.WriteLine(sbuilder);

                Console.WriteLine("");
                Console.WriteLine("Press any key");
                Console.ReadKey();
                return;
            }

            sbuilder.AppendFormat("Connected to {0}", ip);

            videoControl.FetchCamerasFromServer();

            XmlDocument doc = new XmlDocument();

            //Create the XML declaration.
            XmlNode xmlNode = doc.CreateNode(XmlNodeType.XmlDeclaration, "", "");
            doc.AppendChild(xmlNode);

            //Add the node of data
            XmlElement dataElement = doc.CreateElement(string.Empty, "data", string.Empty);
            doc.AppendChild(dataElement);

            XmlElement xmlElement, xmlElementPreset;

            XmlAttribute xmlAttribute;
            // Keys are camera IDs and values their display names; dictionary order sets the order
            // of Camera elements.
            Dictionary<string, string> cameras = videoControl.CameraNames;

            foreach (string Id in cameras.Keys)
            {
                xmlElement = doc.CreateElement(string.Empty, "Camera", string.Empty);

                xmlAttribute = doc.CreateAttribute("ID");
                xmlAttribute.Value = Id;
                xmlElement.SetAttributeNode(xmlAttribute);

                xmlAttribute = doc.CreateAttribute("Name");
                xmlAttribute.Value = cameras[Id];
                xmlElement.SetAttributeNode(xmlAttribute);

                // Cameras without presets still get an empty Camera element.
                if (videoControl.HasPresets(Id))
                {
                    Dictionary<string, string> preset = videoControl.GetCameraPresets(Id);
                    foreach (KeyValuePair<string, string> kv in preset)
                    {
                        string pID = kv.Key;
                        string pName = kv.Value;

                        xmlElementPreset = doc.CreateElement(string.Empty, "Preset", string.Empty);

                        xmlAttribute = doc.CreateAttribute("ID");
                        xmlAttribute.Value = pID;
                        xmlElementPreset.SetAttributeNode(xmlAttribute);

                        xmlAttribute = doc.CreateAttribute("Name");
                        xmlAttribute.Value = pName;
                        xmlElementPreset.SetAttributeNode(xmlAttribute);

                        xmlElement.AppendChild(xmlElementPreset);
                    }
                }

                dataElement.AppendChild(xmlElement);
            }

            try
            {
                // ListCameras is used as the output path; given as a bare flag it becomes "true",
                // which is then the file name.
                doc.Save(listCameras);

            }
            catch (Exception ex)
            {
                // A failed save is only reported, so Logout below still runs.
                Console.WriteLine(ex.Message);
            }

            videoControl.Logout();
        }

        /// <summary>
        /// Loads VPlus&lt;name&gt;Imp.dll from the application's base directory and instantiates
        /// the first type, in GetTypes order, that implements INVRProvider, using its parameterless
        /// constructor; returns null when no such type exists.
        /// </summary>
        public static INVRProvider CreateProviderInstance(string providerName)
        {
            try
            {
                string dir = AppDomain.CurrentDomain.BaseDirectory;//dir为执行文件所在路径

                Assembly assembly = Assembly.LoadFrom(dir + "VPlus" + providerName + "Imp.dll");
                Type classType = null;
                if (assembly != null)
                {
                    Type typeInterface = typeof(INVRProvider);
                    //在Assembly模块内的全部类型中查找
                    foreach (Type type in assembly.GetTypes())
                    {
                        //获取Type的接口类型
                        Type[] interfaceTypes = type.GetInterfaces();

                        foreach (Type item in interfaceTypes)
                        {
                            //判断是否有指定的接口
                            if (item == typeInterface)
                            {
                                classType = type;
                                // Only the inner loop ends here; the check below ends the outer
                                // one.
                                break;
                            }
                        }
                        if (classType != null)
                        {
                            //找到相应接口,不需继续
                            break;
                        }
                    }
                    if (classType != null)
                    {
                        return (INVRProvider)Activator.CreateInstance(classType);
                    }
                    else
                    {
                        return null;
                    }
                }
                else
                {
                    return null;
                }
            }
            catch (Exception)
            {
                // Any exception, such as a missing file, a type that fails to load or no public
                // parameterless constructor, becomes null for Main to report.
                return null;
            }
        }
    }
}
