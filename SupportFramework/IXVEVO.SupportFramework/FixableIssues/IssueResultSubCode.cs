namespace FixableIssues
{
    /// <summary>
    /// The detail of an IssueResult.
    /// </summary>
    public enum IssueResultSubCode
    {
        NoSubCode,
        SuccessAlreadyUpToDate,
        CancelDrariRixAlreadyRunning,
        CancelDORDALIOAlreadyRunning,
        CancelNotAdmin,
        CancelNotConnected,
        CancelDISM
    }
}
