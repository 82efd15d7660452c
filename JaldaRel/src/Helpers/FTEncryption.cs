using System.Globalization;
using System.Security.Cryptography;
using System.Text;

namespace JaldaRel.Helpers
{
    /// <summary>
    /// Encodes the activation code for display and transmission.
    /// </summary>
    public static class FTEncryption
    {
        /// <summary>
        /// The activation code as a one-way, keyless encoding: the hex SHA-256 digest of its UTF-8 text.
        /// The code can't be read back from it.
        /// </summary>
        public static string EncryptActCode(string code)
        {
            return Sha256Hex(code ?? string.Empty);
        }

        /// <summary>
        /// The SHA-256 digest of the UTF-8 text as lower-case hex digits.
        /// </summary>
        internal static string Sha256Hex(string text)
        {
            using (SHA256 sha = SHA256.Create())
            {
                byte[] hash = sha.ComputeHash(Encoding.UTF8.GetBytes(text));
                StringBuilder hex = new StringBuilder(hash.Length * 2);
                foreach (byte b in hash)
                {
                    hex.Append(b.ToString("x2", CultureInfo.InvariantCulture));
                }
                return hex.ToString();
            }
        }
    }
}
