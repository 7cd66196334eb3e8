namespace HardDriveCheck.Model
{
    /// <summary>
    /// The part's name for the framework's translations (the same key lookup).
    /// </summary>
    public class Translations : IXVEVO.SupportFramework.Localization.Translations
    {
    }
}
