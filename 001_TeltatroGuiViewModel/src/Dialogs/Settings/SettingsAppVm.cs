/*
 * Backs the application settings panel. It lists the available languages and skins and applies a
 * choice the moment SelectedLanguage or SelectedTheme is set, through LanguageManager and
 * ThemeManager. Its ContentSupplier is built with this instance as parent, so it carries the
 * settings page's localized text.
 */
using Teltatro.Gui.ViewModel.Content;
using Teltatro.Gui.ViewModel.FormControls;
using Teltatro.Gui.ViewModel.Helpers;
using Teltatro.Gui.ViewModel.MsgBoxs;
using System.Collections.Generic;
using System.Windows;

namespace Teltatro.Gui.ViewModel.Dialogs.Settings
{
    public class SettingsAppVm : SteuerElementBase
    {
        #region Fields

        private KeyValuePair<string, string> _selectedLanguage;
        private KeyValuePair<string, string> _selectedTheme;

        #endregion Fields

        #region Constructors

        public SettingsAppVm()
        {
            ContentSupplier = new ContentSupplier(this);
        }

        #endregion Constructors

        #region  Properties

        /// <summary>
        /// Both lists are fetched again on every read, so the view sees whatever the managers
        /// return at that moment.
        /// </summary>
        public Dictionary<string, string> GetLanguages => LanguageManager.GetLanguages();

        public Dictionary<string, string> GetSkins => ThemeManager.GetSkins();

        public KeyValuePair<string, string> SelectedLanguage
        {
            get => _selectedLanguage;
            set
            {
                // An unset pair has a null key. It is replaced by the Ru language code and
                // notation, which are both applied and stored.
                if (value.Key == null)
                {
                    LanguageManager.ChangeLanguage(LanguageManager.MLanguageCodeRu, LanguageManager.MLanguageNotationRu);
                    _selectedLanguage = new KeyValuePair<string, string>(LanguageManager.MLanguageCodeRu, LanguageManager.MLanguageNotationRu);
                }
                else
                {
                    LanguageManager.ChangeLanguage(value.Key, value.Value);
                    _selectedLanguage = value;
                }

                OnPropertyChanged("SelectedLanguage");
            }
        }

        public KeyValuePair<string, string> SelectedTheme
        {
            get => _selectedTheme;
            set
            {
                if (value.Key == null)
                {
                    // A null key passes null to ChangeTheme, and the stored pair uses MThemeCode
                    // as both key and display value.
                    ThemeManager.ChangeTheme(Application.Current.Resources, null);
                    _selectedTheme = new KeyValuePair<string, string>(ThemeManager.MThemeCode, ThemeManager.MThemeCode);
                }
                else
                {
                    ThemeManager.ChangeTheme(Application.Current.Resources, value.Key);
                    _selectedTheme = value;
                }

                OnPropertyChanged("SelectedTheme");
            }
        }

        #endregion  Properties
    }
}
