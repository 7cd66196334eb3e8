namespace IXVEVO.SupportFramework.Utilities.Contact
{
    /// <summary>
    /// The contact option the user chose (ContactTechnicalSupport.ContactOptionInfo).
    /// </summary>
    public class ContactOptionInfo
    {
        public string ContactOptionType { get; set; }
        public string ServiceName { get; set; }
        public string AgentPhone { get; set; }
    }
}
