/*
 * Keeps the language choice in a small Key=Value text file. App calls new CAppSettings().Read() at
 * startup and passes both values to the language switch; Save writes them back. Read sets the
 * Russian defaults before parsing, so a missing file or key still leaves usable values.
 */
using System;
using System.IO;
using System.Text;
using Teltatro.Gui.ViewModel.Helpers;

namespace Teltatro.Gui.Helpers.Settings
{
    /// <summary>
    /// The user's program settings, kept as Key=Value lines in %APPDATA%\Teltatro\settings.ini.
    /// </summary>
    public class CAppSettings
    {
        private readonly string _fileName;

        public CAppSettings(string fileName = null)
        {
            // Without a path, the file is settings.ini in a Teltatro folder under the user's
            // roaming application data.
            _fileName = fileName ?? Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Teltatro", "settings.ini");
        }

        public string LanguageCode { get; set; }

        public string LanguageNotation { get; set; }

        /// <summary>
        /// Reads the saved values; what was never saved keeps the default language (ru-RU).
        /// </summary>
        public CAppSettings Read()
        {
            LanguageCode = LanguageManager.MLanguageCodeRu;
            LanguageNotation = LanguageManager.MLanguageNotationRu;
            if (!File.Exists(_fileName))
                return this;

            foreach (string line in File.ReadAllLines(_fileName, Encoding.UTF8))
            {
                int i = line.IndexOf('=');
                // Skips lines without '=' and lines ending in it. "LanguageCode = en-US" splits at
                // index 13 into "LanguageCode" and "en-US". Unknown keys are ignored, and a
                // repeated key keeps its last value.
                if (i < 0 || i == line.Length - 1)
                    continue;
                string key = line.Substring(0, i).Trim(), value = line.Substring(i + 1).Trim();
                if (key == nameof(LanguageCode))
                    LanguageCode = value;
                else if (key == nameof(LanguageNotation))
                    LanguageNotation = value;
            }
            return this;
        }

        public void Save()
        {
            // CreateDirectory does nothing when the folder exists; the file is then rewritten with
            // exactly these two lines.
            Directory.CreateDirectory(Path.GetDirectoryName(_fileName));
            File.WriteAllLines(_fileName, new[] { $"{nameof(LanguageCode)}={LanguageCode}", $"{nameof(LanguageNotation)}={LanguageNotation}" }, Encoding.UTF8);
        }
    }
}
