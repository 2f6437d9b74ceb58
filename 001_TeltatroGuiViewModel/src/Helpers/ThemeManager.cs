/*
 * Applies colour themes by merging XAML resource dictionaries that are stored as strings in the
 * project resources. ChangeTheme builds a list of the theme's own resource plus two shared ones,
 * parses each entry it finds with XamlReader, and appends it to a target dictionary. The Theme
 * attached property runs the same merge on its element whenever the string value changes. GetSkins
 * lists the offered theme names, each mapped to itself.
 */
using Teltatro.Gui.Properties;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Markup;

namespace Teltatro.Gui.ViewModel.Helpers
{
    public class ThemeManager
    {
        public const string MThemeCode = "TeltatroGray";

        private static string[] GetThemesResources(string theme)
        {
            // The theme comes first and the shared dictionaries after it. In WPF a later merged
            // dictionary wins on a duplicate key, so shared entries override same-named keys from
            // the theme.
            return new string[] { theme,
                                  "OverloadFormInterior",
                                  "ErrorTemplateStyle"
            };
        }

        #region Clas Properites
        public static readonly DependencyProperty ThemeProperty = DependencyProperty.RegisterAttached(
    "Theme", typeof(string), typeof(ThemeManager), new FrameworkPropertyMetadata(string.Empty, OnThemeChanged));

        #endregion

        #region Static methods

        public static Dictionary<string, string> GetSkins()
        {
            return new Dictionary<string, string>()
            {
                { "TeltatroCom", "TeltatroCom" },
                { ThemeManager.MThemeCode, ThemeManager.MThemeCode },
                { "ExpressionLight", "ExpressionLight" }
            };
        }



        /// <summary>
        /// Merges into winResource in order; an unknown resource name is skipped, so a wrong theme
        /// name still loads the shared dictionaries. No theme means the default skin.
        /// </summary>
        public static void ChangeTheme(ResourceDictionary winResource, string theme = null)
        {
            if(String.IsNullOrEmpty(theme))
            {
                theme = ThemeManager.MThemeCode;
            }
            // Each call only appends. Dictionaries merged by an earlier call stay in place, so
            // switching themes stacks them.
            foreach (var resource in GetThemesResources(theme))
            {
                if (resource != string.Empty)
                {
                    object xamlResource = Resources.ResourceManager.GetObject(resource);
                    if (xamlResource != null)
                    {
                        ResourceDictionary skinDictionary = XamlReader.Parse(xamlResource.ToString()) as ResourceDictionary;
                        winResource.MergedDictionaries.Add(skinDictionary);
                    }
                }
            }
        }

        #endregion

        #region Implementing DependencyProperty

        public static string GetTheme(DependencyObject d)
        {
            return (string)d.GetValue(ThemeProperty);
        }

        public static void SetTheme(DependencyObject d, string value)
        {
            d.SetValue(ThemeProperty, value);
        }

        private static void OnThemeChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            bool themChanged = false;
            // Same change test as the language property: going from "X" to "" counts as a change
            // and ChangeTheme falls back to MThemeCode, while the default "" to "" does not.
            if (e.NewValue != null && e.OldValue == null)
                themChanged = true;
            if (e.NewValue != null && e.OldValue != null)
                if (e.NewValue.ToString() != e.OldValue.ToString())
                    themChanged = true;

            if (themChanged)
            {
                // Merges into the element's own resources.
                ResourceDictionary winResource = (d as FrameworkElement)?.Resources ?? new ResourceDictionary();
                // For an object that is not a FrameworkElement, the merge goes into a new
                // dictionary that nothing else references.
                ThemeManager.ChangeTheme(winResource, e.NewValue.ToString());

            }
        }

        #endregion
    }
}
