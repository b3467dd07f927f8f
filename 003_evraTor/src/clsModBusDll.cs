/*
 * Declares P/Invoke bindings into modbusm.dll and the structures passed to it by reference.
 * ConnectWELDAVIK opens a link and returns an int. The polling, writing, response, event-mode,
 * timeout, serial-config, callback and close functions take an int IdConnect as their first
 * argument. Each entry point uses the stdcall decorated name, whose @N suffix is the byte count of
 * arguments the native side pops. A signature here must keep that count, or the stack is left
 * unbalanced after the call.
 */
using System;
using System.Runtime.InteropServices;

namespace evraTor
{
    public static class clsModBusDll
    {
        // declare the PortMonitor internal used struct
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public struct ModbusMsg
        {
            /// <summary>
            /// Pack = 1 leaves no padding, so the struct is 1+1+2+2+4 = 10 bytes with Address at
            /// offset 2, Length at 4 and BaudRate at 6; field order and sizes must match the native
            /// layout.
            /// </summary>
            public Byte SlaveId;
            public Byte CmdId;
            public Int16 Address;
            public Int16 Length;
            public Int32 BaudRate;
        };

        [StructLayout(LayoutKind.Sequential)]
        public struct PasswordParams
        {
            /// <summary>
            /// With default packing the four bytes fill offsets 0 to 3 and Activated sits at offset
            /// 4, for 8 bytes in all.
            /// </summary>
            public byte Byte1;
            public byte Byte2;
            public byte Byte3;
            public byte Byte4;
            public int Activated;
        };

        [StructLayout(LayoutKind.Sequential)]
        public struct SerialConfig
        {
            public int dwBaudRate;
            public byte bParity;
            public byte bStopBits;
            public byte bDataBits;
            /// <summary>
            /// Default packing adds a pad byte after bDataBits, so handshake_RTS starts at offset
            /// 8, handshake_DTR at 10 and RTS_Delay at 12, for 16 bytes.
            /// </summary>
            public short handshake_RTS;
            public short handshake_DTR;
            public int RTS_Delay;
        };

        [DllImport("modbusm.dll", EntryPoint = "_PollMODBUS@8")]
        public static extern int PollMODBUS(int IdConnect, ref ModbusMsg pMsg);

        [DllImport("modbusm.dll", EntryPoint = "_WriteMODBUS@12")]
        public static extern int WriteMODBUS(int IdConnect, ref ModbusMsg pMsg, ref Int16 DataArray);


        /// <summary>
        /// The stack size is 4+4+4+4+4+4 = 24, because the short WELDAVIKProtocol is pushed as 4 bytes.
        /// </summary>
        [DllImport("modbusm.dll", EntryPoint = "_ConnectWELDAVIK@24")]
        public static extern int ConnectWELDAVIK(
            [MarshalAs(UnmanagedType.I4)] int SvrIPaddr, int PortNo, int Timeout, ref SerialConfig pCfg, short WELDAVIKProtocol, ref PasswordParams Password);
        /// <summary>
        /// This uses the same native entry as the overload above, but passes pCfg as an int instead of
        /// by reference. Passing 0 gives the native side a null configuration pointer.
        /// </summary>
        [DllImport("modbusm.dll", EntryPoint = "_ConnectWELDAVIK@24")]
        public static extern int ConnectWELDAVIK(
            [MarshalAs(UnmanagedType.I4)] int SvrIPaddr, int PortNo, int Timeout, int pCfg, short WELDAVIKProtocol, ref PasswordParams Password);

        [DllImport("modbusm.dll", EntryPoint = "_CloseConnection@4")]
        public static extern Int16 CloseConnection(int IdConnect);

        [DllImport("modbusm.dll", EntryPoint = "_setTimeout@8")]
        public static extern int SetTimeout(int IdConnect, int Timeout);

        [DllImport("modbusm.dll", EntryPoint = "_setShortTimeout@4")]
        public static extern int SetShortTimeout(int Timeout);

        [DllImport("modbusm.dll", EntryPoint = "_setOpenConnectionTimeout@4")]
        public static extern int SetOpenConnectionTimeout(int Timeout);

        [DllImport("modbusm.dll", EntryPoint = "_setCleanBuffBeforeWriting@4")]
        public static extern int SetCleanBuffBeforeWriting(int Timeout);

        [DllImport("modbusm.dll", EntryPoint = "_setDoSaveTrnInverseCode@4")]
        public static extern int SetDoSaveTrnInverseCode(int Timeout);

        [DllImport("modbusm.dll", EntryPoint = "_setSerialCfg@8")]
        public static extern Int16 SetSerialCfg(int IdConnect, ref SerialConfig pCfg);

        /// <summary>
        /// The delegate is marshalled as a function pointer; if the native side stores it for later
        /// calls, the caller must keep the delegate referenced so the garbage collector does not
        /// reclaim it.
        /// </summary>
        public delegate void netDelegate();
        [DllImport("modbusm.dll", EntryPoint = "_SetCallback@8")]
        public static extern void SetCallback(int IdConnect, netDelegate p);

        /// <summary>
        /// Members are numbered 0 to 3 in order; setDebugLevel takes an int, so a level is passed
        /// as (int)DebugLevelType.Detailed and the like.
        /// </summary>
        public enum DebugLevelType { None, Functional, Special, Detailed };
        [DllImport("modbusm.dll", EntryPoint = "_setDebugLevel@4")]
        public static extern void setDebugLevel(int DebugLevel);


        [DllImport("modbusm.dll", EntryPoint = "_MODBUSResponse@16")]
        public static extern int MODBUSResponse(int IdConnect, ref ModbusMsg pMsg, ref UInt16 DataArray, ref short MaxArraySize);

        [DllImport("modbusm.dll", EntryPoint = "_StartEventMode@4")]
        public static extern int StartEventMode(int IdConnect);

        [DllImport("modbusm.dll", EntryPoint = "_StopEventMode@4")]
        public static extern int StopEventMode(int IdConnect);
    }


}
