namespace IXVEVO.SupportFramework.Utilities.DORDALIORuntime.Configuration
{
    /// <summary>
    /// One contact option the contact service offers: its type (ContactTechnicalSupport.CONTACT_RATEXT or
    /// CONTACT_RAVOICE), its name and the agent's phone number.
    /// </summary>
    public class ServiceProperties
    {
        public string Type { get; set; }
        public string Name { get; set; }
        public string Phone { get; set; }
    }
}
