using System.Configuration;
using System.Windows;
using System.Windows.Threading;
using Daldevik.ClrServer.Loging;
using Teltatro.Globals;
using Teltatro.Gui.Helpers.Settings;
using Teltatro.Gui.Updater;
using Teltatro.Gui.View;
using Teltatro.Gui.ViewModel.Dialogs.Logins;
using Teltatro.Gui.ViewModel.Dialogs.MsgBoxs;
using Teltatro.Gui.ViewModel.Helpers;
using Teltatro.Gui.ViewModel.Windows;
using Teltatro.Pool.DBPool;

namespace Teltatro.Gui
{
    /// <summary>
    /// The start: database helper, saved language, default skin, login, then the main window and
    /// the update checker.
    /// </summary>
    public partial class App : Application
    {
        private MainWindowVm _mMainWindowVm;

        protected override void OnStartup(StartupEventArgs e)
        {
            base.OnStartup(e);
            DispatcherUnhandledException += OnDispatcherUnhandledException;

            // The connection values come from App.config's appSettings; Constants keeps its own
            // where none is set.
            var appSettings = ConfigurationManager.AppSettings;
            Constants.GStr_DataSource = appSettings["DataSource"] ?? Constants.GStr_DataSource;
            Constants.GStr_UserID = appSettings["UserID"] ?? Constants.GStr_UserID;
            Constants.GStr_Password = appSettings["Password"] ?? Constants.GStr_Password;
            Constants.GStr_InitialCatalog = appSettings["InitialCatalog"] ?? Constants.GStr_InitialCatalog;
            Constants.G_DBPool = new DBHelper();
            Constants.G_DBPool.OnTryError += (sender, ex) => Loger.OnAppError(ex);

            CAppSettings settings = new CAppSettings().Read();
            ChangeLanguage(settings.LanguageCode, settings.LanguageNotation);
            ThemeManager.ChangeTheme(Current.Resources, ThemeManager.MThemeCode);

            // Cancel closes the login; without a signed-in worker the program ends.
            LoginVm login = new LoginVm(null);
            login.OnCancel += (sender, args) => login.Close();
            new WindowsDialogManagerVm(login).ShowModal();
            if (GDeclare.GWorkerLogined == null)
            {
                Shutdown();
                return;
            }

            _mMainWindowVm = new MainWindowVm();
            MainWindow = new MainWindow { DataContext = _mMainWindowVm };
            ShutdownMode = ShutdownMode.OnMainWindowClose;
            MainWindow.Show();

            new CUpdater().RunChecker();
        }

        /// <summary>
        /// Called by LanguageManager's attached Language property.
        /// </summary>
        public static void ChangeLanguage(string languageCode, string languageNotation)
        {
            LanguageManager.ChangeLanguage(languageCode, languageNotation);
        }

        /// <summary>
        /// The error is logged and shown; the program goes on only while its main window is up.
        /// </summary>
        private void OnDispatcherUnhandledException(object sender, DispatcherUnhandledExceptionEventArgs e)
        {
            Loger.OnAppError(e.Exception);
            e.Handled = true;
            new WindowsDialogManagerVm(new AppErrorVm(_mMainWindowVm?.WorkManagement)).ShowModal();
            if (MainWindow == null || !MainWindow.IsVisible)
                Shutdown();
        }
    }
}
