using System.Globalization;

namespace IXVEVO.SupportFramework.Utilities.DORDALIORuntime.Configuration
{
    /// <summary>
    /// Settings of the running suite.
    /// </summary>
    public static class Helper
    {
        /// <summary>
        /// The user's country as a two-letter code (e.g. "US"), from the current region.
        /// </summary>
        public static string GetCurrentLocation()
        {
            return RegionInfo.CurrentRegion.TwoLetterISORegionName;
        }
    }
}
