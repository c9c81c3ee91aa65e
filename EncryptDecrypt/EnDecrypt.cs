using System;
using System.Text;

namespace EncryptDecrypt
{
    /// <summary>
    /// Decodes the exam papers (.lib, .cus): numbers separated by three spaces, one a character.
    /// </summary>
    public static class EnDecrypt
    {
        public static string Decrypt(string varString)
        {
            int i = 1;
            StringBuilder sb = new StringBuilder();
            string[] items = varString.Split(new string[] { "   " }, StringSplitOptions.RemoveEmptyEntries);
            foreach (string item in items)
            {
                if (item.Trim() != "")
                {
                    // Each number is scaled by a fixed factor and divided by its 1-based position.
                    double code = Convert.ToDouble(item.Trim()) / 0.15831564879 * 18.1897345715 / 0.894487964315768 / i;
                    sb.Append(ChrUnicode((int)Math.Round(code, 0)));
                    i++;
                }
            }
            return sb.ToString();
        }

        private static char ChrUnicode(int charCode)
        {
            if (charCode >= 0 && charCode <= 127)
            {
                return Convert.ToChar(charCode);
            }
            char[] w = new char[2];
            byte[] lb = new byte[2];
            Decoder decoder = Encoding.Unicode.GetDecoder();
            // Codes 128 to 255 go to the decoder as a single byte; wider codes high byte first.
            if (charCode <= 255)
            {
                lb[0] = Convert.ToByte(charCode & 0xFF);
                decoder.GetChars(lb, 0, 1, w, 0);
            }
            else
            {
                lb[0] = (byte)((charCode & 0xFF00) >> 8);
                lb[1] = (byte)(charCode & 0xFF);
                decoder.GetChars(lb, 0, 2, w, 0);
            }
            return w[0];
        }
    }
}
