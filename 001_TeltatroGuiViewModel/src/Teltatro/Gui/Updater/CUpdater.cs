/*
 * Checks for application updates with AutoUpdater.NET: once at start in forced mode, then every
 * ten minutes in normal mode.
 */
using System;
using System.Reflection;
using System.Windows.Threading;
using AutoUpdaterDotNET;
using Teltatro.Gui.Properties;

namespace Teltatro.Gui.Updater
{
    public class CUpdater
    {
        public void RunChecker()
        {
            CheckForUpdate(true);

            // A DispatcherTimer ticks on the dispatcher of the thread that creates it, so
            // RunChecker belongs on the UI thread.
            var dt = new DispatcherTimer {Interval = TimeSpan.FromMinutes(10)};
            dt.Tick += (sender, e) => CheckForUpdate(false);
            dt.Start();
        }

        private void CheckForUpdate(Boolean force)
        {
            // AutoUpdater settings are static, so every check sets all of them again; otherwise
            // the forced flags of the first run would carry over into the timed checks.
            AutoUpdater.SetOwner(System.Windows.Application.Current.MainWindow);
            AutoUpdater.TopMost = true;
            AutoUpdater.Icon = Resources.update;
            AutoUpdater.ShowSkipButton = false;
            if (force)
            {
                AutoUpdater.Mandatory = true;
                AutoUpdater.UpdateMode = Mode.Forced;
            }
            else
            {
                AutoUpdater.Mandatory = false;
                AutoUpdater.UpdateMode = Mode.Normal;
            }

            AutoUpdater.ExecutablePath = Assembly.GetExecutingAssembly().GetName().Name + ".exe";

            AutoUpdater.Start("https://updates.example/TeltatroUpdate/AutoUpdater.xml");
        }
    }
}
