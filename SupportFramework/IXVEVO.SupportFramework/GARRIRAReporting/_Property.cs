namespace IXVEVO.SupportFramework.GARRIRAReporting
{
    /// <summary>
    /// One report value with its position and type code ("a", "b", "d", "e", "p").
    /// </summary>
    public struct _Property
    {
        public string Value;
        public int Index;
        public string Type;
    }
}
