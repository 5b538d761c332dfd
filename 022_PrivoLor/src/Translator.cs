using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Serialization;

namespace PrivoLor
{
    /// <summary>
    /// Class describing the translation of a prompt
    /// </summary>
    [Serializable]
    [XmlType("Translation")]
    public class Translation
    {
        /// <summary>
        /// The id of the prompt
        /// </summary>
        [XmlAttribute("Text")]
        public string Text { get; set; }
        /// <summary>
        /// English translation
        /// </summary>
        [XmlAttribute("en")]
        public string En { get; set; }
        /// <summary>
        /// French translation
        /// </summary>
        [XmlAttribute("fr")]
        public string Fr { get; set; }
        /// <summary>
        /// Czech translation
        /// </summary>
        [XmlAttribute("cs")]
        public string Cs { get; set; }
        /// <summary>
        /// German translation
        /// </summary>
        [XmlAttribute("de")]
        public string De { get; set; }
        /// <summary>
        /// Spanish translation
        /// </summary>
        [XmlAttribute("es")]
        public string Es { get; set; }
        /// <summary>
        /// Italian translation
        /// </summary>
        [XmlAttribute("it")]
        public string It { get; set; }
        /// <summary>
        /// Polish translation
        /// </summary>
        [XmlAttribute("pl")]
        public string Pl { get; set; }
        /// <summary>
        /// Portuguese translation
        /// </summary>
        [XmlAttribute("pt")]
        public string Pt { get; set; }
        /// <summary>
        /// Russian translation
        /// </summary>
        [XmlAttribute("ru")]
        public string Ru { get; set; }
        /// <summary>
        /// Romanian translation
        /// </summary>
        [XmlAttribute("ro")]
        public string Ro { get; set; }
        /// <summary>
        /// Slovak translation
        /// </summary>
        [XmlAttribute("sk")]
        public string Sk { get; set; }
        /// <summary>
        /// XmlSerializer needs a public parameterless constructor.
        /// </summary>
        public Translation()
        {
        }

    }

    /// <summary>
    /// Class describing the list of the translations of the prompts
    /// </summary>
    [Serializable]
    [XmlType("Translations")]
    public class Translator
    {
        /// <summary>
        /// Singleton used to translate the prompts
        /// </summary>
        private static Translator singleInstance;

        [XmlIgnore]
        public static Translator SingleInstance
        {
            get
            {
                // This check is not locked, so two threads arriving together could both run Load.
                if (singleInstance == null)
                {
                    if (!Load())
                    {
                        // If loading fails, an empty table is used, so every prompt comes back
                        // untranslated.
                        singleInstance = new Translator();
                    }
                }
                return singleInstance;
            }
        }

        /// <summary>
        /// List of the translations
        /// </summary>
        [XmlElement("Translation")]
        public List<Translation> Translations { get { return translations; } set { translations = value; } }
        /// <summary>
        /// Starts out empty, so an instance built without data still gives an empty list and never
        /// null.
        /// </summary>
        private List<Translation> translations = new List<Translation>();

        public Translator()
        {
        }

        /// <summary>
        /// Loads the translations from the embedded resource
        /// </summary>
        /// <returns></returns>
        public static bool Load()
        {
            try {
                StringReader stream = new StringReader(Resources.Resource1.TranslationsStartPage);
                //Create Instance of XmlSerializer.
                XmlSerializer reader = new XmlSerializer(typeof(Translator));
                //Deserialize the object.
                object obj = reader.Deserialize(stream);
                stream.Close();
                if (obj != null && obj is Translator)
                {
                    // Load sets the singleton itself; a second call replaces the table already in
                    // use.
                    singleInstance = obj as Translator;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                // Any read or parse error is only traced and reported as false.
                System.Diagnostics.Trace.WriteLine(ex.Message);
                return false;
            }

            return true;
        }


        public static string GetTranslation(string text)
        {
            // Looks up the prompt by its exact, case-sensitive Text; with duplicates, the first
            // entry wins.
            var t = SingleInstance.Translations.FirstOrDefault(x => x.Text == text);
            if (t == null)
            {
                // Unknown prompts fall back to the key text itself.
                return text;
            }
            // A matched entry with no attribute for this language returns null, not the key text.
            switch (StartPage.m_IdLanguage)
            {
                case eLanguageEX.en_US: return t.En;
                case eLanguageEX.en_UK: return t.En;
                case eLanguageEX.en_CA: return t.En;
                case eLanguageEX.fr_FR: return t.Fr;
                case eLanguageEX.fr_CA: return t.Fr;
                case eLanguageEX.cs_CZ: return t.Cs;
                case eLanguageEX.de_DE: return t.De;
                case eLanguageEX.es_ES: return t.Es;
                case eLanguageEX.it_IT: return t.It;
                case eLanguageEX.pl_PL: return t.Pl;
                case eLanguageEX.pt_PT: return t.Pt;
                case eLanguageEX.ru_RU: return t.Ru;
                case eLanguageEX.ro_RO: return t.Ro;
                case eLanguageEX.sk_SK: return t.Sk;
                // Languages without a column of their own fall back to English.
                default: return t.En;
            }
        }
    }
}
