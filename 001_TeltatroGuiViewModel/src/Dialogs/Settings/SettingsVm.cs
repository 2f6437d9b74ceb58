/*
 * Runs the settings dialog. The constructor creates the SettingsAppVm child and then loads saved
 * settings into it, which selects and applies the stored language. OK copies the selected language
 * code and notation back into CAppSettings, saves them and closes the dialog.
 */
using Teltatro.Gui.Helpers.Settings;
using Teltatro.Gui.ViewModel.FormControls;
using Teltatro.Gui.ViewModel.MsgBoxs;
using CoreWpf.Commands;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;
using Teltatro.Gui.ViewModel.Helpers;

namespace Teltatro.Gui.ViewModel.Dialogs.Settings
{
    public class SettingsVm : MsgVm
    {
        #region Fields

        private CAppSettings _settings;
        private SettingsAppVm _childSettingsApp;
        private DelegateCommand<object> _mOkCommand;

        #endregion Fields

        #region Constructors

        public SettingsVm(WorkManagementVm parentContent)
        {
            // Must come before LoadSettings, which writes to ChildSettingsApp.SelectedLanguage.
            ChildSettingsApp = new SettingsAppVm();

            LoadSettings();
        }

        #endregion Constructors

        #region  Properties

        public SettingsAppVm ChildSettingsApp
        {
            get => _childSettingsApp;
            set
            {
                _childSettingsApp = value;
                OnPropertyChanged("ChildSettingsApp");
            }
        }

        #endregion  Properties

        #region Commands

        public ICommand OkCommand
        {
            get
            {
                if (_mOkCommand == null)
                    _mOkCommand = new DelegateCommand<object>(OkExecute, OkCanExecute);
                return _mOkCommand;
            }
        }

        private bool OkCanExecute(object obj)
        {
            return true;
        }

        private void OkExecute(object obj)
        {
            SaveSettings();

            Close();
        }

        #endregion Commands

        #region  Method

        private void SaveSettings()
        {
            // Copies the pair's key as the code and its value as the notation. If LoadSettings
            // found no match, the pair is still the default one and both values written are null.
            _settings.LanguageCode = ChildSettingsApp.SelectedLanguage.Key;
            _settings.LanguageNotation = ChildSettingsApp.SelectedLanguage.Value;

            _settings.Save();
        }

        private void LoadSettings()
        {
            _settings = new CAppSettings().Read();

            // A missing code falls back to the Ru code before matching, so a first run selects the
            // Ru language if the list contains it.
            if (_settings.LanguageCode == null)
            {
                _settings.LanguageCode = LanguageManager.MLanguageCodeRu;
            }

            var lngsResult = LanguageManager.GetLanguages();
            foreach (KeyValuePair<string, string> lng in lngsResult)
            {
                // Setting SelectedLanguage also calls LanguageManager.ChangeLanguage, so loading
                // applies the language immediately. With duplicate keys, the last match wins.
                if (lng.Key == _settings.LanguageCode)
                {
                    ChildSettingsApp.SelectedLanguage = lng;
                }
            }
        }

        #endregion  Method
    }
}
