/*
 * Declares an unassigned socket field and an empty startListening method.
 */
using System.Net.Sockets;

namespace evraTor
{
    class clsTcpSocket
    {
        Socket listenSocket;

        public void startListening()
        {

        }
    }
}
