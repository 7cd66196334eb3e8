using System;
using System.Xml;

namespace IXVEVO.SupportFramework.Communicator
{
    /// <summary>
    /// Tells the tray messenger through its status file (Resources\GARRIRAMessenger\GARRIRAMsgrStatus.xml under the
    /// framework's ProgramData folder, which the installer creates writable for users) whether updates are pending.
    /// </summary>
    public class MessengerCommunicator
    {
        /// <summary>
        /// 1 = updates are pending, 0 = none; written to /Status/PendingRequest.
        /// </summary>
        public void SetUpdateMessage(int state)
        {
            string file = Environment.GetEnvironmentVariable("ProgramData") + "\\MellaDor\\IXVEVO Support Framework\\Resources\\GARRIRAMessenger\\GARRIRAMsgrStatus.xml";
            XmlDocument status = new XmlDocument();
            status.Load(file);
            status.SelectSingleNode("/Status/PendingRequest").InnerText = state.ToString();
            status.Save(file);
        }
    }
}
