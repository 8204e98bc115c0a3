/*
 * Keeps per-user add-in settings as string values under one HKEY_CURRENT_USER key. The three flags
 * are stored as "True" or "False" and read as false when missing or unparsable, and Language falls
 * back to "sv".
 */
using Microsoft.Win32;
using System;

namespace PyramidCRMConnect2
{
    class UserSettings
    {
        private static string registryKey = @"HKEY_CURRENT_USER\Software\Fenbezo\PyramidCRMConnect";

        public static bool AutoLogin
        {
            get
            {
                // When the key is missing, GetValue returns null and Convert.ToString turns it
                // into "". TryParse then fails and the flag reads as false.
                string res = Convert.ToString(Registry.GetValue(registryKey, "AutoLogin", ""));

                bool result;

                if (bool.TryParse(res, out result))
                    return result;
                return false;
            }

            set
            {

                // SetValue creates the key if needed, and bool.ToString writes "True" or "False",
                // which the getter parses back.
                Registry.SetValue(registryKey, "AutoLogin", value.ToString());
            }
        }

        public static bool RememberPassword
        {
            get
            {
                string res = Convert.ToString(Registry.GetValue(registryKey, "RememberPassword", ""));

                bool result;

                if (bool.TryParse(res, out result))
                    return result;
                return false;
            }

            set
            {

                Registry.SetValue(registryKey, "RememberPassword", value.ToString());
            }
        }

        public static bool HideLogin
        {
            get
            {
                string res = Convert.ToString(Registry.GetValue(registryKey, "HideLogin", ""));

                bool result;

                if (bool.TryParse(res, out result))
                    return result;
                return false;
            }

            set
            {

                Registry.SetValue(registryKey, "HideLogin", value.ToString());
            }
        }

        public static string Language
        {
            get
            {
                string defaultLang = "sv"; //default
                // The default covers a missing value but not a missing key, which yields null;
                // hence the ?? below. A non-string stored value would make the cast throw.
                string res = ((string)Registry.GetValue(registryKey, "Language", defaultLang));

                return res ?? defaultLang;
            }

            set
            {

                // SetValue rejects a null value, so Language can't be cleared this way.
                Registry.SetValue(registryKey, "Language", value);
            }
        }

    }
}
