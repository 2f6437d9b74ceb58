/*
 * Supplies the six localized captions of the tree view's context menu: refresh, add, remove and
 * rename a directory, add files, and remove a file. Each caption lives in a Translatable field
 * with a key and default text and is exposed through an upper-case property. Captions are
 * refreshed in the UI when Lingu calls OnLanguageApplied, after the constructor has registered the
 * instance.
 */
using Teltatro.Lingu.Lingu;
using Teltatro.Lingu.Lingu.Attributes;
using Teltatro.Gui.ViewModel.FormControls;

namespace Teltatro.Gui.ViewModel.Content.Menue
{
    public class TreeMenuContext : SteuerElementBase
    {
        #region DalokalizeAttribute
    #pragma warning disable 0649

        /// <summary>
        /// Each attribute pairs a lookup key with the default text for the field directly beneath
        /// it.
        /// </summary>
        [Translatable(@"menuContextFRefresh", @"Refresh")]
        private string _lngMenuContextFRefresh;
        [Translatable(@"menuContextFAddDir", @"Add dir")]
        private string _lngMenuContextFAddDir;
        [Translatable(@"menuContextFRemoveDir", @"Remove dir")]
        private string _lngMenuContextFRemoveDir;
        [Translatable(@"menuContextFRenameDir", @"Rename dir")]
        private string _lngMenuContextFRenameDir;
        [Translatable(@"menuContextFAddFiles", @"Add files")]
        private string _lngMenuContextFAddFiles;
        [Translatable(@"menuContextFRemoveFile", @"Remove file")]
        private string _lngMenuContextFRemoveFile;

    #pragma warning restore 0649
        #endregion

        #region Konstruktor und Dispose
        public TreeMenuContext()
        {
            Teltatro.Lingu.Lingu.Lingu.Register(ref this.LinguInstanceKey, this, null, this.OnLanguageApplied, 1000L);
        }
        #endregion

        #region ServerSteuerElement

        /// <summary>
        /// Reassigns every field to itself through its property. No value changes, but
        /// PropertyChanged is raised for all six captions. A new caption needs a field, a property
        /// and a line here, or its binding will not refresh after a language switch.
        /// </summary>
        public virtual void OnLanguageApplied(LinguLanguage language)
        {
            this.MENUCONTEXTFREFRESH = this._lngMenuContextFRefresh;
            this.MENUCONTEXTFADDDIR = this._lngMenuContextFAddDir;
            this.MENUCONTEXTFREMOVEDIR = this._lngMenuContextFRemoveDir;
            this.MENUCONTEXTFRENAMEDIR = this._lngMenuContextFRenameDir;
            this.MENUCONTEXTFADDFILES = this._lngMenuContextFAddFiles;
            this.MENUCONTEXTFREMOVEFILE = this._lngMenuContextFRemoveFile;
        }
        #endregion

        /// <summary>
        /// Each setter is internal, so only this assembly can replace a caption. Every write raises
        /// PropertyChanged with a literal name, which must match the property name exactly or
        /// bindings miss the update.
        /// </summary>
        public string MENUCONTEXTFREFRESH
        {
            get => this._lngMenuContextFRefresh;
            internal set
            {
                this._lngMenuContextFRefresh = value;
                base.OnPropertyChanged("MENUCONTEXTFREFRESH");
            }
        }

        public string MENUCONTEXTFADDDIR
        {
            get => this._lngMenuContextFAddDir;
            internal set
            {
                this._lngMenuContextFAddDir = value;
                base.OnPropertyChanged("MENUCONTEXTFADDDIR");
            }
        }

        public string MENUCONTEXTFADDFILES
        {
            get => this._lngMenuContextFAddFiles;
            internal set
            {
                this._lngMenuContextFAddFiles = value;
                base.OnPropertyChanged("MENUCONTEXTFADDFILES");
            }
        }

        public string MENUCONTEXTFREMOVEDIR
        {
            get => this._lngMenuContextFRemoveDir;
            internal set
            {
                this._lngMenuContextFRemoveDir = value;
                base.OnPropertyChanged("MENUCONTEXTFREMOVEDIR");
            }
        }

        public string MENUCONTEXTFRENAMEDIR
        {
            get => this._lngMenuContextFRenameDir;
            internal set
            {
                this._lngMenuContextFRenameDir = value;
                base.OnPropertyChanged("MENUCONTEXTFRENAMEDIR");
            }
        }

        public string MENUCONTEXTFREMOVEFILE
        {
            get => this._lngMenuContextFRemoveFile;
            internal set
            {
                this._lngMenuContextFRemoveFile = value;
                base.OnPropertyChanged("MENUCONTEXTFREMOVEFILE");
            }
        }
    }
}
