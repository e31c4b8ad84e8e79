// Stand-in for the DESBytes COM object (class clsDESBytes, interop name DESBytes.clsDESBytesClass), which is not to
// be had: decrypts the hex strings that the product keeps its logins and attributes in, over the framework's DES.
// Format: the hex (two digits a byte) of DES-ECB ciphertext with PKCS#7 padding; the plain text is the Latin-1
// string of the decrypted bytes. The COM object carries its own key, which is not in the repo: the key here is a
// placeholder, the one 016 holds for its own DES key.
//   openssl enc -des-ecb -K 594F55525F4B4559 -nosalt -provider legacy -provider default | xxd -p -u
using System;
using System.Security.Cryptography;
using System.Text;

namespace DESBytes
{
    public class clsDESBytesClass
    {
        private const string KeyPlaceholder = "YOUR_KEY";
        private static readonly Encoding Latin1 = Encoding.GetEncoding(28591);

        /// <summary>The plain text of the hex string <paramref name="sHex"/>.</summary>
        public string DecryptBYTES(ref string sHex)
        {
            if (sHex.Length % 2 != 0)
                throw new FormatException("A hex string has two digits a byte.");
            byte[] input = new byte[sHex.Length / 2];
            for (int i = 0; i < input.Length; i++)
                input[i] = Convert.ToByte(sHex.Substring(2 * i, 2), 16);
            using (DES des = DES.Create())
            {
                des.Mode = CipherMode.ECB;
                des.Padding = PaddingMode.PKCS7;
                des.Key = Latin1.GetBytes(KeyPlaceholder);
                using (ICryptoTransform decryptor = des.CreateDecryptor())
                    return Latin1.GetString(decryptor.TransformFinalBlock(input, 0, input.Length));
            }
        }
    }
}
