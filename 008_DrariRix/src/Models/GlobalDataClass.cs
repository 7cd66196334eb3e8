using System;

namespace DrariRix.Models
{
    /// <summary>
    /// The state of one updater run, shared by the loading steps, the pages and CommonFunctions.
    /// </summary>
    public static class GlobalDataClass
    {
        //Command line switches (/s, /a, /m, /p, /promptaccept, /hpsffixflag).
        public static bool OptionS, OptionA, OptionM, UserAlreadyAcceptedUpdatePrompt, GARRIRAFixFlag;
        public static string strLaunchPoint = "0";

        //Opt-in status.
        public static bool InstallOptIn, Visibility, boolReportingEnabled;

        //Server, detection results and outcome.
        public static string ServerLocation;
        public static string UpdaterServerDirectory = "Updater7";
        public static string[] strArrayGARRIRADetectObjectList = new string[0];
        public static string CompleteMessageToken;
        public static string NoInternetPromptCaller;

        //The status file that CommonFunctions creates in the updater folder.
        public static string XMLfilePath = Environment.ExpandEnvironmentVariables("%programdata%") + "\\MellaDor\\IXVEVO Support Framework\\Resources\\Updater7\\HPSFupdate.xml";
    }
}
