namespace DrariRix.Models
{
    /// <summary>
    /// What follows the user's answer to the update prompt.
    /// </summary>
    internal static class PromptUpdateResultActions
    {
        /// <summary>
        /// The user postponed: each detected object is recorded as postponed in the status file and the report (result
        /// "Postpone"), and the status file's pending count is brought up to date.
        /// </summary>
        internal static void UserSaidNo()
        {
            System.Windows.Application.Current.Properties["IssueResult"] = "Postpone";
            CommonFunctions cf = new CommonFunctions();
            cf.PatchesPostponed(GlobalDataClass.strArrayGARRIRADetectObjectList);
            cf.UpdateGARRIRAUpdateFilePendingStatus();
        }
    }
}
