// Stand-in for the vendor's contact and remote-assistance web service, which cannot be had here: only what the
// contact core asks. It answers from the data file named by the environment variable IXVEVO_CONTACT_SERVICE
// (format: contact-service.xml beside this file, which is used when the variable is not set): the contact options
// and quick-session offer, registration (a new session with the next session id, or the refusal message), whether
// a session is still open, and the session page (a local HTML page) for a session.
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;

namespace ContactService
{
    public static class ContactServiceClient
    {
        static string DataFile
        {
            get { return Environment.GetEnvironmentVariable("IXVEVO_CONTACT_SERVICE") ?? Path.Combine(Path.GetDirectoryName(typeof(ContactServiceClient).Assembly.Location), "contact-service.xml"); }
        }

        static XmlDocument Load()
        {
            XmlDocument data = new XmlDocument();
            data.Load(DataFile);
            return data;
        }

        static XmlElement Session(XmlDocument data, string sessionId)
        {
            return (XmlElement)data.DocumentElement.SelectSingleNode("Session[@Id='" + sessionId + "']");
        }

        /// <summary>The options offered, each as { type, name, agent phone }.</summary>
        public static List<string[]> GetContactOptions()
        {
            List<string[]> options = new List<string[]>();
            foreach (XmlElement option in Load().DocumentElement.SelectNodes("Option"))
                options.Add(new string[] { option.GetAttribute("Type"), option.GetAttribute("Name"), option.GetAttribute("Phone") });
            return options;
        }

        public static bool IsQuickSessionAvailable()
        {
            return Load().DocumentElement.GetAttribute("quickSession") == "true";
        }

        /// <summary>Opens a session for the user and returns its id; null with the reason in error when refused.</summary>
        public static string Register(string optionType, string lastName, string firstName, string email, string phone, string description, string serialNumber, out string error)
        {
            XmlDocument data = Load();
            XmlElement root = data.DocumentElement;
            error = root.GetAttribute("refuse");
            if (error != "")
                return null;

            string sessionId = root.GetAttribute("nextSession");
            root.SetAttribute("nextSession", (long.Parse(sessionId) + 1).ToString());
            XmlElement session = data.CreateElement("Session");
            string[] values = { "Id", sessionId, "Type", optionType, "LastName", lastName, "FirstName", firstName, "Email", email,
                                "Phone", phone, "Description", description, "SerialNumber", serialNumber, "Open", "true", "RemoteAssist", "true" };
            for (int i = 0; i < values.Length; i += 2)
                session.SetAttribute(values[i], values[i + 1]);
            root.AppendChild(session);
            data.Save(DataFile);
            return sessionId;
        }

        /// <summary>Ends the agent's remote access to the session; the session itself stays as it is.</summary>
        public static void Unregister(string sessionId)
        {
            XmlDocument data = Load();
            XmlElement session = Session(data, sessionId);
            if (session != null)
            {
                session.SetAttribute("RemoteAssist", "false");
                data.Save(DataFile);
            }
        }

        public static bool IsSessionOpen(string sessionId)
        {
            XmlElement session = Session(Load(), sessionId);
            return session != null && session.GetAttribute("Open") == "true";
        }

        public static string GetSessionUrl(string sessionId)
        {
            string page = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(DataFile)), Load().DocumentElement.GetAttribute("page"));
            return new Uri(page).AbsoluteUri + "?session=" + sessionId;
        }
    }
}
