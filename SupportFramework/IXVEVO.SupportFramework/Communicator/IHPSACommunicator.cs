namespace IXVEVO.SupportFramework.Communicator
{
    /// <summary>
    /// A channel to the running main app (GARRIRA.exe).
    /// </summary>
    public interface IHPSACommunicator
    {
        void CloseSafely();
    }
}
