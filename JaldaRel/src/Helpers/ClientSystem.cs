using System;

namespace JaldaRel.Helpers
{
    /// <summary>
    /// Facts about the operating system the program runs on.
    /// </summary>
    public static class ClientSystem
    {
        /// <summary>
        /// True on Windows Vista (NT 6.0) or later; False on older Windows and on other systems.
        /// </summary>
        public static bool IsWinVistaOrHigher()
        {
            OperatingSystem os = Environment.OSVersion;
            return os.Platform == PlatformID.Win32NT && os.Version.Major >= 6;
        }
    }
}
