// Stand-in for the Solid Edge installer (Solid Edge is a host that is not rebuilt): run as
// "SolidEdge.exe [version [culture]]" it records an installed Solid Edge in the registry the way an
// installation does, so that the licence utility finds it. Defaults: version 223.0.5.2, culture en-US.
using System;
using System.Globalization;
using Microsoft.Win32;

namespace SolidEdgeStandIn
{
    public static class Setup
    {
        public const string InstallKey = @"SOFTWARE\Unigraphics Solutions\Solid Edge\Version {0}\CurrentVersion";

        public static int Main(string[] args)
        {
            string version = args.Length > 0 ? args[0] : "223.0.5.2";
            string culture = args.Length > 1 ? args[1] : "en-US";
            string key = string.Format(InstallKey, version.Split('.')[0]);
            using (RegistryKey k = Registry.LocalMachine.CreateSubKey(key))
            {
                k.SetValue("Version", version);
                k.SetValue("Language", CultureInfo.GetCultureInfo(culture).LCID.ToString(CultureInfo.InvariantCulture));
                k.SetValue("InstallDir", AppDomain.CurrentDomain.BaseDirectory);
            }
            Console.WriteLine("Solid Edge " + version + " (" + culture + ") recorded in HKEY_LOCAL_MACHINE\\" + key);
            return 0;
        }
    }
}
