// Stand-in for the Windows Network List Manager COM class (netprofm.dll): connectivity as this machine's network
// interfaces show it.
using System.Linq;
using System.Net.NetworkInformation;

namespace NETWORKLIST
{
    public class NetworkListManager
    {
        /// <summary>
        /// True while a network interface other than loopback or a tunnel is up.
        /// </summary>
        public bool IsConnectedToInternet
        {
            get
            {
                return NetworkInterface.GetAllNetworkInterfaces().Any(n => n.OperationalStatus == OperationalStatus.Up
                    && n.NetworkInterfaceType != NetworkInterfaceType.Loopback && n.NetworkInterfaceType != NetworkInterfaceType.Tunnel);
            }
        }
    }
}
