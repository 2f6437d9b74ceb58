/*
 * Loads translation texts into the Lingu library and switches the UI language. ChangeLanguage
 * first limits which control types Lingu handles, then reads two .ini content files for the
 * language from disk, and only then tells Lingu to switch. The texts must be registered before
 * that final call. A Language attached property lets XAML trigger the same switch: its change
 * callback hands the new code and name pair to App.ChangeLanguage. GetLanguages lists the offered
 * codes with their display names.
 */
using Teltatro.Gui.ViewModel.MsgBoxs;
using Teltatro.Gui.ViewModel.Windows;
using Teltatro.Lingu.Lingu;
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using Teltatro.Gui.Properties;

namespace Teltatro.Gui.ViewModel.Helpers
{
    public class LanguageManager
    {
        #region Class Values

        private const String MContentLanguage = "language";
        public const string MLanguageCodeRu = "ru-RU";
        public const string MLanguageNotationRu = "Русский";

        #endregion

        #region Class Properites
        /// <summary>
        /// The default is null. A set value must be a KeyValuePair&lt;string,string&gt; of code and
        /// display name, matching one entry of GetLanguages.
        /// </summary>
        public static readonly DependencyProperty LanguageProperty = DependencyProperty.RegisterAttached(
            "Language", typeof(object), typeof(LanguageManager), new FrameworkPropertyMetadata(null, OnLanguageChanged));

        #endregion

        #region MyRegion

        public static Dictionary<string, string> GetLanguages()
        {
            return new Dictionary<string, String>()
            {
                { "uz-UZ", "Uzbek" },
                { MLanguageCodeRu, MLanguageNotationRu },
                { "en-GB", "English" },
                { "de-DE", "Deutsch" }
            };
        }


        public static string LoadLangResource(string StrLangFileName)
        {
            // Resource keys use underscores, so "language.ru" is looked up as "language_ru". A
            // missing key gives an empty string; a resource that is not a string gives null.
            StrLangFileName = StrLangFileName.Replace(".", "_");
            Object xamlResource = Resources.ResourceManager.GetObject(StrLangFileName);
            if (xamlResource == null)
                return String.Empty;

            return xamlResource as string;
        }

        /// <summary>
        /// Change Language
        /// </summary>
        /// <param name="languageCode"></param>
        /// <param name="languageNotation"></param>
        public static void ChangeLanguage(string languageCode, String languageNotation)
        {
            // Set on every call, replacing any earlier list, so the list is in place before the
            // language switch below.
            Lingu.Lingu.Lingu.ContainerControlInclusions = new[]
                {
                   typeof(TextBox), typeof(Label), typeof(GroupBox), typeof(Button), typeof(CheckBox),
                   typeof(RadioButton)
                };



            // Both files are read from disk because fromFile is true. A missing file is skipped
            // without error, and no texts are registered for it.
            LoadOneLangFile(MContentLanguage, languageCode, languageNotation, true);

            LoadOneLangFile("Licensing", languageCode, languageNotation, true);

            Lingu.Lingu.Lingu.ChangeLanguage(new LinguLanguage(languageCode, languageNotation), false);
        }

        private static void LoadOneLangFile(string contentName, string languageCode, string languageNotation, bool fromFile)
        {
            // languageCode needs at least two characters. "de-DE" gives "de", so the path becomes
            // "Language/de-DE/language.de.ini", resolved against the current working directory.
            var twoCaracterLanguageCode = languageCode.Substring(0, 2);
            var lngContentName = contentName + "." + twoCaracterLanguageCode;

            if (fromFile)
            {
                string LngContentFile = "Language/" + languageCode + "/" + lngContentName + ".ini";

                if (File.Exists(LngContentFile))
                {
                    var ms = new MemoryStream(File.ReadAllBytes(LngContentFile));
                    Lingu.Lingu.Lingu.FromStream(new LinguLanguage(languageCode, languageNotation),
                        MContentLanguage + "." + twoCaracterLanguageCode, ms, false);
                }
            }
            else
            {
                // Resource branch: a missing resource gives an empty string and so an empty
                // stream.
                var ms = new MemoryStream(Encoding.UTF8.GetBytes(LoadLangResource(lngContentName)));
                Lingu.Lingu.Lingu.FromStream(new LinguLanguage(languageCode, languageNotation), lngContentName, ms, false);
            }
        }

        #endregion





        #region Implementing DependencyProperty

        public static object GetLanguage(DependencyObject Dep)
        {
            return Dep.GetValue(LanguageProperty);
        }

        public static void SetLanguage(DependencyObject Dep, object Value)
        {
            Dep.SetValue(LanguageProperty, Value);
        }

        private static void OnLanguageChanged(DependencyObject Dep, DependencyPropertyChangedEventArgs e)
        {
            bool langChanged = false;
            // A change counts only when the new value is non-null and its string form differs from
            // the old one, so clearing to null never switches. A KeyValuePair prints as "[key,
            // value]", so a change in either part is detected.
            if (e.NewValue != null && e.OldValue == null)
                langChanged = true;
            if (e.NewValue != null && e.OldValue != null)
                if (e.NewValue.ToString() != e.OldValue.ToString())
                    langChanged = true;

            if (langChanged)
            {
                // This cast throws if the bound value is not a KeyValuePair<string,string>.
                KeyValuePair<String, String> values = (KeyValuePair<String, String>)e.NewValue;
                App.ChangeLanguage(values.Key, values.Value);
            }
        }

        #endregion
    }
}
