/*
 * Holds the localized label for the client logging path in the settings dialog and republishes it
 * whenever Lingu applies a language.
 */
using Teltatro.Lingu.Lingu;
using Teltatro.Lingu.Lingu.Attributes;
using Teltatro.Gui.ViewModel.FormControls;
using Teltatro.Gui.ViewModel.MsgBoxs;

namespace Teltatro.Gui.ViewModel.Content.Dialogs.Settings
{
    public class SettingsAppContent : SteuerElementBase
    {
        #region DalokalizeAttribute
#pragma warning disable 0649
        /// <summary>
        /// Translatable pairs a lookup key with the text used by default; the TXTFILELOGCLIENT
        /// property exposes this same field.
        /// </summary>
        [Translatable(@"txtFileLoggingClient", @"Path Client")]
        private string _lngTxtFileLoggingClient;

#pragma warning restore 0649
        #endregion DalokalizeAttribute

        #region Konstruktor und Dispose
        public SettingsAppContent()
        {
            Teltatro.Lingu.Lingu.Lingu.Register(ref this.LinguInstanceKey, this, null, this.OnLanguageApplied, 1000L);
        }
        #endregion Konstruktor und Dispose

        #region ServerSteuerElement

        /// <summary>
        /// Writes the field back through the setter unchanged. The effect is the PropertyChanged
        /// notification, which makes bindings re-read the current text.
        /// </summary>
        public virtual void OnLanguageApplied(LinguLanguage language)
        {
            this.TXTFILELOGCLIENT = this._lngTxtFileLoggingClient;
        }
        #endregion ServerSteuerElement

        public string TXTFILELOGCLIENT
        {
            get => this._lngTxtFileLoggingClient;
            internal set
            {
                this._lngTxtFileLoggingClient = value;
                base.OnPropertyChanged("TXTFILELOGCLIENT");
            }
        }
    }
}
