/*
 * Serves localized resources, with the culture fixed once from the user's language setting and
 * Swedish as the base language.
 */
using System;
using System.Globalization;
using System.Reflection;
using System.Resources;

namespace PyramidCRMConnect2
{
    class Resources
    {
        public static CultureInfo Culture = GetCulture();

        static ResourceManager manager = new ResourceManager("PyramidCRMConnect2.Properties.Resources", typeof(Resources).Assembly);

        static CultureInfo GetCulture()
        {
            string lang = UserSettings.Language;
            // An unusable language name throws ArgumentException, which falls back to Swedish.
            try { return new CultureInfo(lang); }
            catch (ArgumentException) { return new CultureInfo("sv"); }
        }
        public static string GetString(string name)
        {
            // A non-Swedish culture reads a suffixed key, so "Title" under English becomes
            // "Title_en".
            if (Culture.TwoLetterISOLanguageName != "sv")
                name = name + "_" + Culture.TwoLetterISOLanguageName;
            return manager.GetString(name);
        }
        public static object GetObject(string name)
        {
            return manager.GetObject(name);
        }
        /// <summary>
        /// The key is never suffixed, so every language gets the same XML.
        /// </summary>
        public static string GetXml(string name)
        {
            return manager.GetString(name);
        }
    }
}
