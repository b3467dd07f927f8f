/*
 * Formats a message with String.Format and sends it to an attached debugger through the Windows
 * OutputDebugString call, discarding any exception from formatting or sending.
 */
using System;
using System.Runtime.InteropServices;
namespace DebuggerSupport
{
    public class Debugger
    {
        [DllImport("kernel32.dll")]
        static extern void OutputDebugString(string lpOutputString);
        public static void OutputDebugStringVarArg(string format, params object[] args)
        {
            try
            {
                OutputDebugString(String.Format(format, args));
            }
            catch (Exception)
            {
            }
        }
    }
}
