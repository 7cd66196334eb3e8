using System.IO;
using System.Xml;
using IXVEVO.SupportFramework.Common.AppProperties;

namespace IXVEVO.SupportFramework.Localization
{
    /// <summary>
    /// The suite's texts for the UI language, read from
    /// &lt;MainAppPath&gt;Resources\Translations\&lt;lang&gt;\localize_&lt;lang&gt;.xml (the folder the translation
    /// update unpacks into), or from the en-US file when the language has none. The file is
    /// &lt;LOCALIZATION&gt;&lt;KEY&gt;text&lt;/KEY&gt;...&lt;/LOCALIZATION&gt;.
    /// </summary>
    public class Translations
    {
        private static Translations instance;
        private XmlDocument translationsDoc = new XmlDocument();

        public Translations()
        {
            string folder = SupportAssistantCommon.MainAppPath + "Resources\\Translations\\";
            string language = SupportAssistantCommon.UILanguage;
            string file = folder + language + "\\localize_" + language + ".xml";
            if (!File.Exists(file))
                file = folder + "en-US\\localize_en-US.xml";
            try
            {
                translationsDoc.Load(file);
            }
            catch
            {
            }
        }

        public static Translations Instance
        {
            get
            {
                if (instance == null)
                    instance = new Translations();
                return instance;
            }
        }

        public XmlDocument TranslationsDoc
        {
            get { return translationsDoc; }
        }

        /// <summary>
        /// The text for the key, or "" when the key is not in the file.
        /// </summary>
        public string GetTranslationFromKey(string key)
        {
            XmlElement text = (translationsDoc.DocumentElement == null) ? null : translationsDoc.DocumentElement[key];
            return (text == null) ? "" : text.InnerText;
        }
    }
}
