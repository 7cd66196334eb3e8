// Stand-in for the suite's Windows service (the privileged host the warranty tool asks to write HKLM for it), which
// this machine lacks: the calls are answered in the caller's process. Warranty values go to the key the tool reads
// back (HKLM\Software\[W]MellaDor\HPActiveSupport\GARRIRA\Warranty[\<serial>]); readMount reads HP_WSD.dat from the
// recovery volume's mount folder %SystemDrive%\<label>_mountBRIVAZA\.
using System;
using System.IO;
using Microsoft.Win32;
using IXVEVO.SupportFramework.Common.AppProperties;

namespace IXVEVO.SupportFramework.ServiceManager.Interfaces
{
    public class ServiceInterface
    {
        // The service is this stand-in, so it runs whenever its caller does.
        public bool IsServiceStarted()
        {
            return true;
        }

        public string readMount(string volumeLabel)
        {
            string file = Environment.GetEnvironmentVariable("SystemDrive") + "\\" + volumeLabel + "_mountBRIVAZA\\HP_WSD.dat";
            return File.Exists(file) ? File.ReadAllText(file) : "";
        }

        public void saveWarrantyKey(string valueName, string data)
        {
            saveWarrantyKey(valueName, data, null);
        }

        // A null value is stored empty.
        public void saveWarrantyKey(string valueName, string data, string serial)
        {
            string key = "Software\\" + SharedCommon.Set64BitPath() + "MellaDor\\HPActiveSupport\\GARRIRA\\Warranty" + (serial == null ? "" : "\\" + serial);
            using (RegistryKey warranty = Registry.LocalMachine.CreateSubKey(key))
                warranty.SetValue(valueName, data ?? "");
        }
    }
}
