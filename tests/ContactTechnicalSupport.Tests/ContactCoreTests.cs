using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using IXVEVO.SupportFramework.Utilities.Contact;
using Xunit;

namespace SupportSuite.Tests
{
    /// <summary>
    /// The contact core as the contact app drives it (its WPF views do not load here), against the contact service's
    /// stand-in with a data file of its own and its own %LOCALAPPDATA%.
    /// </summary>
    public class ContactCoreTests : IDisposable
    {
        readonly string root = Path.Combine(Path.GetTempPath(), "contact-" + Guid.NewGuid().ToString("N"));
        readonly string service;

        public ContactCoreTests()
        {
            Directory.CreateDirectory(root);
            service = Path.Combine(root, "contact-service.xml");
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "contact-service.xml"), service);
            Environment.SetEnvironmentVariable("LOCALAPPDATA", root);
            Environment.SetEnvironmentVariable("IXVEVO_CONTACT_SERVICE", service);
        }

        public void Dispose()
        {
            Directory.Delete(root, true);
        }

        ContactTechnicalSupport Submit()
        {
            ContactTechnicalSupport core = new ContactTechnicalSupport();
            core.SaveContactOptionSelection(core.LoadContactOptions().First(o => o.Type == ContactTechnicalSupport.CONTACT_RAVOICE));
            core.UserInfo = new ContactTechnicalSupport.UserInformation { LastName = "Doe", FirstName = "Jane", Email = "jane@example.com", Phone = "555 0101", ProblemDescription = "No sound" };
            core.RegisterRemoteAssist();
            return core;
        }

        // 001-6, 001-11, 001-1, 001-14: a registered session is kept, re-opened by a later start (/Active), kept by
        // /ValidateSessions while the service has it open and dropped once the service closed it.
        [Fact]
        public void RegisteredSessionIsFoundAgainUntilTheServiceClosesIt()
        {
            ContactTechnicalSupport core = Submit();
            Assert.True(core.LoadRemoteAssistance());
            core.UnregisterRemoteAssist();

            ContactTechnicalSupport later = new ContactTechnicalSupport();
            Assert.Equal(core.SessionID, later.SessionID);
            Assert.Equal(ContactTechnicalSupport.CONTACT_RAVOICE, later.ContactOptionInfo.ContactOptionType);
            Assert.EndsWith("chatview.html?session=" + core.SessionID, later.GetSessionURL());

            later.LoadActiveSessions();
            Assert.Equal(core.SessionID, new ContactTechnicalSupport().SessionID);

            XDocument data = XDocument.Load(service);
            XElement session = data.Root.Element("Session");
            Assert.Equal("Doe", (string)session.Attribute("LastName"));
            Assert.Equal("false", (string)session.Attribute("RemoteAssist"));
            session.SetAttributeValue("Open", "false");
            data.Save(service);
            new ContactTechnicalSupport().LoadActiveSessions();
            Assert.Null(new ContactTechnicalSupport().SessionID);
        }

        // 001-8: a refused registration leads to the error page with the service's reason, and no session is kept.
        [Fact]
        public void RefusedRegistrationGivesTheErrorMessage()
        {
            XDocument data = XDocument.Load(service);
            data.Root.SetAttributeValue("refuse", "No agent is available now.");
            data.Save(service);

            ContactTechnicalSupport core = Submit();
            Assert.False(core.LoadRemoteAssistance());
            Assert.Equal("No agent is available now.", core.TransferErrorMessage);
            Assert.Null(new ContactTechnicalSupport().SessionID);
        }
    }
}
