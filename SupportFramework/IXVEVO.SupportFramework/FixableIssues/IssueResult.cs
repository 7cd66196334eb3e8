namespace FixableIssues
{
    /// <summary>
    /// The result of a fix or update action, as a session report records it.
    /// </summary>
    public enum IssueResult
    {
        NoResultError,
        SuccessNoReboot,
        SuccessReboot,
        FailDownload,
        FailTimeout,
        LockedLocaleDir,
        SoftPAQNotInTemp,
        PatchFileNotFound,
        CabExtractFail,
        HPSignatureVerificationFailed,
        NotAdmin,
        SoftPAQNoExitCode,
        Postpone1Week,
        FailForceCloseDORDALIO,
        FailForceCloseDORDALIOUpdateEXE1,
        Cancel
    }
}
