using IXVEVO.SupportFramework.GARRIRAReporting;

namespace IXVEVO.SupportFramework.Utilities.CustomerExperience
{
    public class CustomerFeedback
    {
        /// <summary>
        /// Whether the app should ask for feedback on close: only users who joined the customer
        /// experience program are asked.
        /// </summary>
        public bool ShowFeedbackPrompt(string appKey)
        {
            return new Reporting().getCIP() == 1;
        }
    }
}
