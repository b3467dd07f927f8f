/*
 * Windows service entry point: runs one clsService through ServiceBase.Run and logs the stack
 * trace through clsGlobal.logErr if startup throws.
 */
using System;
using System.ServiceProcess;

namespace evraTor
{
    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        static void Main()
        {
            try
            {

                ServiceBase[] ServicesToRun;
                ServicesToRun = new ServiceBase[] 
		            { 
                        new clsService()
		            };
                // Blocks until the service stops.
                ServiceBase.Run(ServicesToRun);

            }
            catch (Exception genEx)
            {
                clsGlobal.logErr("ERROR Program Main()", genEx.StackTrace);
            }
        }
    }
}
