// Stand-in for the CryptoSys API .NET library (namespace CryptoSysAPI), which is not served: the members the restore
// control (016) calls, over the framework's DES. Strings are taken as their Latin-1 bytes (one byte a character).
using System;
using System.Security.Cryptography;
using System.Text;

namespace CryptoSysAPI
{
    /// <summary>Block cipher modes.</summary>
    public enum Mode
    {
        ECB
    }

    /// <summary>Conversions between strings and hex.</summary>
    public static class Cnv
    {
        private static readonly Encoding Latin1 = Encoding.GetEncoding(28591);

        /// <summary>The bytes of <paramref name="s"/> as upper-case hex, two digits a byte.</summary>
        public static string ToHex(string s)
        {
            return BitConverter.ToString(Latin1.GetBytes(s)).Replace("-", "");
        }

        /// <summary>The string whose bytes <paramref name="hex"/> gives.</summary>
        public static string StringFromHex(string hex)
        {
            return Latin1.GetString(FromHex(hex));
        }

        internal static byte[] FromHex(string hex)
        {
            if (hex.Length % 2 != 0)
                throw new FormatException("A hex string has two digits a byte.");
            byte[] bytes = new byte[hex.Length / 2];
            for (int i = 0; i < bytes.Length; i++)
                bytes[i] = Convert.ToByte(hex.Substring(2 * i, 2), 16);
            return bytes;
        }
    }

    /// <summary>Single DES on hex strings, block by block (no padding: the input is a whole number of 8-byte blocks).</summary>
    public static class Des
    {
        /// <summary>Decrypts <paramref name="inputHex"/> with the 8-byte key <paramref name="keyHex"/>; returns hex.</summary>
        public static string Decrypt(string inputHex, string keyHex, Mode mode, string ivHex)
        {
            using (DES des = DES.Create())
            {
                des.Mode = CipherMode.ECB;
                des.Padding = PaddingMode.None;
                des.Key = Cnv.FromHex(keyHex);
                byte[] input = Cnv.FromHex(inputHex);
                using (ICryptoTransform decryptor = des.CreateDecryptor())
                    return BitConverter.ToString(decryptor.TransformFinalBlock(input, 0, input.Length)).Replace("-", "");
            }
        }
    }
}
