using System.Net.NetworkInformation;

namespace IXVEVO.SupportFramework.Utilities.Environment
{
    /// <summary>
    /// The machine's network state.
    /// </summary>
    public static class Network
    {
        /// <summary>
        /// True when a network connection is up.
        /// </summary>
        public static bool IsInternetConnected()
        {
            return NetworkInterface.GetIsNetworkAvailable();
        }
    }
}
