using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Management;
using System.Xml;
using ContactService;
using IXVEVO.SupportFramework.Common.AppProperties;
using IXVEVO.SupportFramework.Utilities.DORDALIORuntime.Configuration;

namespace IXVEVO.SupportFramework.Utilities.Contact
{
    /// <summary>
    /// The contact-support core: the user's entries, the chosen contact option, and the sessions
    /// registered with the vendor's contact service. The choice and the open sessions are kept in
    /// %LOCALAPPDATA%\MellaDor\IXVEVO Support Framework\Contact\Contact.xml, so a later start finds
    /// the last session again (/Active) and /ValidateSessions drops those the service has closed.
    /// </summary>
    public class ContactTechnicalSupport
    {
        public const string CONTACT_RATEXT = "RAText";
        public const string CONTACT_RAVOICE = "RAVoice";

        /// <summary>
        /// The pages of the request; FORM, CONNECT and RESULT are the names the transfer uses for the
        /// form, the connected page and the error page.
        /// </summary>
        public enum ContactPage
        {
            Inform,
            Transfer,
            Connect,
            Exception,
            FEEDBACK,
            FORM = Inform,
            CONNECT = Connect,
            RESULT = Exception
        }

        public class UserInformation
        {
            public string FirstName { get; set; }
            public string LastName { get; set; }
            public string Email { get; set; }
            public string Phone { get; set; }
            public string ProblemDescription { get; set; }
        }

        private string storeFile = Path.Combine(System.Environment.GetEnvironmentVariable("LOCALAPPDATA") ?? "", "MellaDor", "IXVEVO Support Framework", "Contact", "Contact.xml");
        private XmlDocument store = new XmlDocument();
        private string registeredSession;

        public ContactTechnicalSupport()
        {
            try
            {
                store.Load(storeFile);
            }
            catch
            {
                store.LoadXml("<Contact/>");
            }

            // The saved choice, else the first option the service offers.
            XmlElement selection = store.DocumentElement["Selection"];
            if (selection != null)
                ContactOptionInfo = new ContactOptionInfo { ContactOptionType = selection.GetAttribute("Type"), ServiceName = selection.GetAttribute("Name"), AgentPhone = selection.GetAttribute("Phone") };
            else
                foreach (ServiceProperties option in LoadContactOptions())
                {
                    SelectOption(option);
                    break;
                }

            XmlNodeList sessions = store.DocumentElement.SelectNodes("Session");
            if (sessions.Count > 0)
                SessionID = ((XmlElement)sessions[sessions.Count - 1]).GetAttribute("Id");
        }

        public ContactOptionInfo ContactOptionInfo { get; private set; }
        public UserInformation UserInfo { get; set; }
        public string SessionID { get; private set; }
        public string TransferErrorMessage { get; private set; }

        public string AgentPhone
        {
            get { return ContactOptionInfo.AgentPhone; }
        }

        public bool BidirectionalLanguage
        {
            get { return new CultureInfo(SupportAssistantCommon.UILanguage).TextInfo.IsRightToLeft; }
        }

        public string ProductName { get { return Wmi("root\\cimv2", "Win32_ComputerSystem", "Model"); } }
        public string SerialNumber { get { return Wmi("root\\cimv2", "Win32_BIOS", "SerialNumber"); } }
        public string ProductNumber { get { return Wmi("root\\wmi", "MS_SystemInformation", "SystemSKU"); } }
        public string OS { get { return Wmi("root\\cimv2", "Win32_OperatingSystem", "Name").Split('|')[0]; } }

        private static string Wmi(string scope, string wmiClass, string property)
        {
            foreach (ManagementObject item in new ManagementObjectSearcher(scope, "SELECT " + property + " FROM " + wmiClass).Get())
                return Convert.ToString(item[property]);
            return "";
        }

        public List<ServiceProperties> LoadContactOptions()
        {
            List<ServiceProperties> options = new List<ServiceProperties>();
            foreach (string[] option in ContactServiceClient.GetContactOptions())
                options.Add(new ServiceProperties { Type = option[0], Name = option[1], Phone = option[2] });
            return options;
        }

        public void SaveContactOptionSelection(ServiceProperties option)
        {
            SelectOption(option);
            XmlElement selection = store.DocumentElement["Selection"] ?? (XmlElement)store.DocumentElement.AppendChild(store.CreateElement("Selection"));
            selection.SetAttribute("Type", option.Type);
            selection.SetAttribute("Name", option.Name);
            selection.SetAttribute("Phone", option.Phone);
            SaveStore();
        }

        private void SelectOption(ServiceProperties option)
        {
            ContactOptionInfo = new ContactOptionInfo { ContactOptionType = option.Type, ServiceName = option.Name, AgentPhone = option.Phone };
        }

        public bool IsQuickSessionAvailable()
        {
            return ContactServiceClient.IsQuickSessionAvailable();
        }

        /// <summary>
        /// Registers the user's request with the service; a refusal or an unreachable service is
        /// kept as TransferErrorMessage.
        /// </summary>
        public void RegisterRemoteAssist()
        {
            string error = null;
            try
            {
                registeredSession = ContactServiceClient.Register(ContactOptionInfo.ContactOptionType, UserInfo.LastName, UserInfo.FirstName, UserInfo.Email,
                                                                  UserInfo.Phone, UserInfo.ProblemDescription, SerialNumber, out error);
            }
            catch (Exception ex)
            {
                error = ex.Message;
            }
            TransferErrorMessage = error;
        }

        /// <summary>
        /// True when the registered session is open at the service; it is then the current session
        /// and is kept as an active session.
        /// </summary>
        public bool LoadRemoteAssistance()
        {
            if (registeredSession == null || !ContactServiceClient.IsSessionOpen(registeredSession))
                return false;

            SessionID = registeredSession;
            XmlElement session = store.CreateElement("Session");
            session.SetAttribute("Id", SessionID);
            store.DocumentElement.AppendChild(session);
            SaveStore();
            return true;
        }

        public void UnregisterRemoteAssist()
        {
            if (registeredSession != null)
                ContactServiceClient.Unregister(registeredSession);
        }

        /// <summary>
        /// Drops the kept sessions that the service no longer has open.
        /// </summary>
        public void LoadActiveSessions()
        {
            XmlNodeList sessions = store.DocumentElement.SelectNodes("Session");
            for (int i = sessions.Count - 1; i >= 0; i--)
                if (!ContactServiceClient.IsSessionOpen(((XmlElement)sessions[i]).GetAttribute("Id")))
                    store.DocumentElement.RemoveChild(sessions[i]);
            SaveStore();
        }

        public string GetSessionURL()
        {
            return ContactServiceClient.GetSessionUrl(SessionID);
        }

        /// <summary>
        /// The page number the feedback form is opened at.
        /// </summary>
        public int GetPageIndex(string contactOptionType, ContactPage page)
        {
            return (int)page;
        }

        /// <summary>
        /// Opens the contact disclaimer the disclaimer update unpacks into Resources\Disc\&lt;lang&gt;
        /// (the en-US one when the language has none).
        /// </summary>
        public void ShowDisclaimer()
        {
            string file = Path.Combine(SupportAssistantCommon.MainAppPath + "Resources", "Disc", SupportAssistantCommon.UILanguage, "Contact.html");
            if (!File.Exists(file))
                file = Path.Combine(SupportAssistantCommon.MainAppPath + "Resources", "Disc", "en-US", "Contact.html");
            Process.Start(file);
        }

        /// <summary>
        /// Writes what a request sends (the entries and the system facts) to a text file and opens it.
        /// </summary>
        public void ShowCollectedSystemData(string lastName, string firstName, string email, string phone, string problemDescription)
        {
            string file = Path.Combine(Path.GetTempPath(), "CollectedSystemData.txt");
            File.WriteAllLines(file, new string[] { lastName, firstName, email, phone, problemDescription, ProductName, SerialNumber, ProductNumber, OS });
            Process.Start(file);
        }

        private void SaveStore()
        {
            Directory.CreateDirectory(Path.GetDirectoryName(storeFile));
            store.Save(storeFile);
        }
    }
}
