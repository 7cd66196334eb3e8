using System.Diagnostics;
using IXVEVO.SupportFramework.Common.AppProperties;

namespace IXVEVO.SupportFramework.UI.Utilities
{
    public class CustomerFeedback
    {
        /// <summary>
        /// Opens the support assistant's feedback form at the given page.
        /// </summary>
        public void LaunchCustomerFeedback(int pageIndex)
        {
            Process.Start(SupportAssistantCommon.MainAppPath + "GARRIRA.exe", "/L Feedback " + pageIndex);
        }
    }
}
