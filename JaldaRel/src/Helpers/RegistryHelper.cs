using Microsoft.Win32;

namespace JaldaRel.Helpers
{
    /// <summary>
    /// Reads values from the registry (under Mono, its own registry store).
    /// </summary>
    public static class RegistryHelper
    {
        /// <summary>
        /// Hive code of HKEY_CURRENT_USER.
        /// </summary>
        public const int CurrentUser = 1;

        /// <summary>
        /// Reads <paramref name="valueName"/> of <paramref name="subKey"/> in the hive into
        /// <paramref name="value"/>. Returns False, leaving <paramref name="value"/> as it was, when the
        /// hive code is unknown or the key or value is missing.
        /// </summary>
        public static bool ReadRegistryValue(int hive, string subKey, string valueName, ref object value)
        {
            if (hive != CurrentUser)
            {
                return false;
            }

            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(subKey))
            {
                object read = key?.GetValue(valueName);
                if (read == null)
                {
                    return false;
                }

                value = read;
                return true;
            }
        }
    }
}
