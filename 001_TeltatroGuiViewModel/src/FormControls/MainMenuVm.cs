/*
 * Main-menu view model with two commands, About and Settings. Each opens a modal dialog wrapped in
 * a WindowsDialogManagerVm. Both dialogs are built with the WorkManagement of the main window view
 * model passed in at construction, so the commands only work on an instance created with the
 * parent-taking constructor. Each command is created on first read, cached, and can always
 * execute.
 */
using System.Windows.Input;
using CoreWpf.Commands;
using Teltatro.Gui.ViewModel.Content;
using Teltatro.Gui.ViewModel.Dialogs.MsgBoxs;
using Teltatro.Gui.ViewModel.MsgBoxs;
using Teltatro.Gui.ViewModel.Windows;
using Teltatro.Gui.ViewModel.Dialogs.Settings;

namespace Teltatro.Gui.ViewModel.FormControls
{
    public class MainMenuVm : SteuerElementBase
    {
        private MainWindowVm _parentContent;

        #region Commands

        private DelegateCommand<object> _mCommandAboutWindowsShow;
        private DelegateCommand<object> _mCommandSettingsWindowsShow;

        #endregion

        #region Constructor
        
        /// <summary>
        /// _parentContent stays null here, so either menu command needs the other constructor to
        /// have been used before it runs.
        /// </summary>
        [System.Diagnostics.DebuggerNonUserCode]
        public MainMenuVm():base()
        {
            ContentSupplier = new ContentSupplier(this);
        }

        /// <summary>
        /// Only the current value of the caller's variable is stored; reassigning that variable
        /// later does not reach this field.
        /// </summary>
        public MainMenuVm(ref MainWindowVm parentContent)
        {
            ContentSupplier = new ContentSupplier(this);
            this._parentContent = parentContent;
        }
        #endregion

 
        #region CommandAboutWindowsShow


        public ICommand CommandAboutWindowsShow
        {
            get
            {
                // The command is built once and cached, so every binding gets the same instance.
                // CanExecute always returns true, so the menu item is never disabled.
                if (_mCommandAboutWindowsShow == null)
                {
                    _mCommandAboutWindowsShow =
                        new DelegateCommand<object>(this.OnStartAboutExecute, this.OnStartAboutCanExecute);
                }
                return _mCommandAboutWindowsShow;
            }
        }

        private bool OnStartAboutCanExecute(object obj)
        {
            return true;
        }

        private void OnStartAboutExecute(object obj)
        {
            // ShowModal blocks until the dialog closes; the dialog gets WorkManagement
            // of the main window.
            var win = new WindowsDialogManagerVm(new AboutVm(_parentContent.WorkManagement));
            win.ShowModal();
        }

        #endregion

        #region CommandSettingsWindowsShow

        public ICommand CommandSettingsWindowsShow
        {
            get
            {
                if (_mCommandSettingsWindowsShow == null)
                {
                    _mCommandSettingsWindowsShow = new DelegateCommand<object>(
                        this.OnStartSettingsExecute, this.OnStartSettingsCanExecute);
                }
                return _mCommandSettingsWindowsShow;
            }
        }

        private bool OnStartSettingsCanExecute(object obj)
        {
            return true;
        }

        private void OnStartSettingsExecute(object obj)
        {
            // Same flow as About: ShowModal blocks until the settings dialog closes, and the
            // dialog works on the main window's WorkManagement.
            var win = new WindowsDialogManagerVm(new SettingsVm(_parentContent.WorkManagement));
            win.ShowModal();
        }

        #endregion

    }
}
