/*
 * Provides the localized caption for the main menu's Extras entry and raises a change notification
 * for it each time Lingu applies a language.
 */
using Teltatro.Lingu.Lingu;
using Teltatro.Lingu.Lingu.Attributes;
using Teltatro.Gui.ViewModel.FormControls;

namespace Teltatro.Gui.ViewModel.Content.Menue
{
    public class MainMenuContent : SteuerElementBase
    {
        #region DalokalizeAttribute
    #pragma warning disable 0649

        [Translatable(@"menuExtras", @"Extras")]
        private string _lngMenuExtras;

    #pragma warning restore 0649
        #endregion

        #region Konstruktor und Dispose
        public MainMenuContent()
        {
            Teltatro.Lingu.Lingu.Lingu.Register(ref this.LinguInstanceKey, this, null, this.OnLanguageApplied, 1000L);
        }
        #endregion

        #region ServerSteuerElement

        /// <summary>
        /// Assigns the field to itself through MENUEXTRAS only so that PropertyChanged fires and
        /// the bound menu shows the text now in the field.
        /// </summary>
        public virtual void OnLanguageApplied(LinguLanguage language)
        {
            this.MENUEXTRAS = this._lngMenuExtras;
        }
        #endregion

        public string MENUEXTRAS
        {
            get => this._lngMenuExtras;
            internal set
            {
                this._lngMenuExtras = value;
                base.OnPropertyChanged("MENUEXTRAS");
            }
        }
    }
}
