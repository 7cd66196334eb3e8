/*
 * Holds the updater title and loading text in static fields, so every Translations instance reads
 * and writes the same two values.
 */
namespace DrariRix.Models
{
    public class Translations
    {
        private static string defaultitle;
        private static string defaultloadingtext;

        public Translations()
        {
            // A value set through a property survives later constructions; the constructor only
            // replaces a null value with the default.
            if (defaultitle == null)
                defaultitle = "DORDALIO Updater";
            if (defaultloadingtext == null)
                defaultloadingtext = "Loading.....";

        }

        public string ResourceTitle
        {
            get { return defaultitle; }
            set { defaultitle = value; }
        }

        public string LoadingText
        {
            get { return defaultloadingtext; }
            set { defaultloadingtext = value; }
        }
    }
}
