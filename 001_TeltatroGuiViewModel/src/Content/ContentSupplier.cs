/*
 * Gives a view model the localized text objects it binds to, and passes language changes on to
 * listeners. The constructor that takes a parent creates only the content object matching the
 * parent's type and leaves the other two null. The parameterless constructor creates none of them.
 * Every instance registers with Lingu, which then calls OnLanguageApplied, and that method raises
 * LanguageApplied.
 */
using Teltatro.Gui.ViewModel.Content.Dialogs.Settings;
using Teltatro.Gui.ViewModel.Content.Menue;
using Teltatro.Gui.ViewModel.FormControls;
using Teltatro.Gui.ViewModel.NetTreeView.View;
using Teltatro.Lingu.Lingu;
using Teltatro.Gui.ViewModel.Dialogs.Settings;
using System.Diagnostics;

namespace Teltatro.Gui.ViewModel.Content
{
    public class ContentSupplier : SteuerElementBase
    {
        #region Declarations

        /// <summary>
        /// Signature of the parameterless notification raised after Lingu applies a language;
        /// listeners receive no language argument.
        /// </summary>
        public delegate void LanguageAppliedEventHandler();

        #endregion Declarations

        #region Fields

        private SettingsAppContent _mSettingsAppContent;
        private MainMenuContent _mMainMenuContent;
        private TreeMenuContext _mTreeMenuContent;

        #endregion Fields

        #region Events

        public event LanguageAppliedEventHandler LanguageApplied;

        #endregion Events

        #region Constructors

        [DebuggerNonUserCode]
        public ContentSupplier()
        {
            // The ref argument lets Register write this instance's key into LinguInstanceKey. Both
            // constructors register, so every instance receives language callbacks.
            Teltatro.Lingu.Lingu.Lingu.Register(ref this.LinguInstanceKey, this, null, this.OnLanguageApplied, 1000L);
        }

        public ContentSupplier(object parentObj)
        {
            // The types are tested in this order. A parent matching none of them gets no content
            // object, and all three properties stay null.
            if (parentObj is SettingsAppVm)
            {
                _mSettingsAppContent = new SettingsAppContent();
            }
            else if (parentObj is MainMenuVm)
            {
                _mMainMenuContent = new MainMenuContent();
            }
            else if (parentObj is NodeVm || parentObj is NodeAvailableVm || parentObj is NodeMainVm)
            {
                _mTreeMenuContent = new TreeMenuContext();
            }

            Teltatro.Lingu.Lingu.Lingu.Register(ref this.LinguInstanceKey, this, null, this.OnLanguageApplied, 1000L);
        }

        #endregion Constructors

        #region  Properties

        /// <summary>
        /// XmlIgnore keeps the content objects out of XML serialization of this class.
        /// </summary>
        [System.Xml.Serialization.XmlIgnore]
        public SettingsAppContent SettingsAppContent
        {
            get => _mSettingsAppContent;
            internal set { _mSettingsAppContent = value; }
        }

        [System.Xml.Serialization.XmlIgnore]
        public MainMenuContent MainMenuContent
        {
            get => _mMainMenuContent;
            internal set { _mMainMenuContent = value; }
        }

        [System.Xml.Serialization.XmlIgnore]
        public TreeMenuContext TreeMenuContext
        {
            get => _mTreeMenuContent;
            internal set { _mTreeMenuContent = value; }
        }

        #endregion  Properties

        #region Methods

        /// <summary>
        /// Callback handed to Lingu.Register. The language argument is not forwarded, and with no
        /// subscribers nothing happens.
        /// </summary>
        public void OnLanguageApplied(LinguLanguage language)
        {
            if (LanguageApplied != null)
                LanguageApplied();
        }

        #endregion Methods
    }
}
