namespace IXVEVO.SupportFramework.Logging
{
    /// <summary>
    /// The outcome of a BasicDiags check for its window: the result and its text (a translation key on a pass, the
    /// failure ID on a fail).
    /// </summary>
    public class BasicDiagsResultsData
    {
        /// <summary>
        /// A check that has not given a result reads as Failed. The checks name a pass Successful or Passed.
        /// </summary>
        public enum ResultType { Failed, Successful, Passed }

        public ResultType DiagResultType { get; set; }

        public string DiagResultText1 { get; set; }
    }
}
