using System;

namespace FenraNix
{
    internal static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main()
        {
            //run product configuration
            try
            {
                System.Diagnostics.Process p1 = new System.Diagnostics.Process();
                p1.StartInfo.FileName = IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.MainAppPath + "Resources\\ProductConfig.exe";
                p1.Start();
                p1.WaitForExit();
            }
            catch {}

            //learn update
            try
            {
                LearnDownloader learn = new LearnDownloader();
                if (learn.isLearnUpdateNeeded())
                {
                    learn.loadLearnXml();
                    learn.buildUpdateList();
                    learn.downloadResources();
                }
            }
            catch (Exception){}

            //application level disclaimer update
            try
            {
                DisclaimerDownloader discDown = new DisclaimerDownloader();
                if (discDown.isDisclaimerUpdateNeeded())
                {
                    discDown.loadDisclaimerXml();
                    discDown.buildUpdateList();
                    discDown.downloadDisclaimers();
                }
            }
            catch { }
            
            try
            {
                ResourceDownloader myDown = new ResourceDownloader();

                //check for resources updates
                bool resUpdate = myDown.isResourceUpdateNeeded();

                if (resUpdate)
                {
                    bool resOK = false;
                    if (resUpdate)
                    {
                        myDown.loadLocalXml();
                        myDown.buildUpdateList();

                        //resource download
                        resOK = myDown.downloadResources();

                        //starts executable to fix resource locking in modules that were updated
                        myDown.runResourceEXE();
                    }
                    //translation update is dependent on resource update check response
                    bool isOK = myDown.downloadTranslations();
                    if (isOK && resOK)  //the config sets the resource version: not before all resources are in
                    {
                        myDown.downloadConfig();
                    }
                }
            }
            catch {}

            try
            {
                //warranty update
                //checks for new warranty deliverable and downloads if neccessary

                WarrantyDownloader warDownload = new WarrantyDownloader();
                if (warDownload.isWarrantyUpdateNeeded())
                {
                    warDownload.downloadWarranty();
                }
            }
            catch {}
        }
    }
}
