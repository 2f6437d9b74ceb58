// Stand-in for AutoUpdater.NET (not served): the members Teltatro sets and Start, which only
// checks the update XML and reports a newer version; it downloads and installs nothing.
using System;
using System.Diagnostics;
using System.Drawing;
using System.Net;
using System.Reflection;
using System.Threading.Tasks;
using System.Windows;
using System.Xml;

namespace AutoUpdaterDotNET
{
    public enum Mode
    {
        Normal,
        Forced,
        ForcedDownload
    }

    public static class AutoUpdater
    {
        public static Window Owner { get; private set; }
        public static bool TopMost { get; set; }
        public static Bitmap Icon { get; set; }
        public static bool ShowSkipButton { get; set; } = true;
        public static bool Mandatory { get; set; }
        public static Mode UpdateMode { get; set; }
        public static string ExecutablePath { get; set; }

        public static void SetOwner(Window owner)
        {
            Owner = owner;
        }

        /// <summary>
        /// Reads the update XML at appCast in the background and compares its item's version with
        /// the running program's (the entry assembly's); failures are traced, never thrown.
        /// </summary>
        public static void Start(string appCast)
        {
            Version installed = (Assembly.GetEntryAssembly() ?? Assembly.GetCallingAssembly()).GetName().Version;
            Task.Run(() =>
            {
                try
                {
                    var doc = new XmlDocument();
                    using (var client = new WebClient())
                        doc.LoadXml(client.DownloadString(appCast));
                    var item = doc.SelectSingleNode("item");
                    var current = new Version(item["version"].InnerText.Trim());
                    if (current > installed)
                        Trace.TraceInformation($"Update {current} is available at {item["url"]?.InnerText.Trim()} (installed {installed}).");
                    else
                        Trace.TraceInformation($"No update: {installed} is current.");
                }
                catch (Exception ex)
                {
                    Trace.TraceWarning($"Update check at {appCast} failed: {ex.Message}");
                }
            });
        }
    }
}
