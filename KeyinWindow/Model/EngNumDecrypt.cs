/*
 * Reads an encrypted answer or settings file whole and decrypts it with EnDecrypt.Decrypt.
 * get_answer also puts the requested test's section first and records that section's line count in
 * the static numMaxgroup.
 */
using System;
using System.Text;
using System.IO;
using EncryptDecrypt;

namespace KeyinWindow.Model
{
    public class EngNumDecrypt
    {
        /// <summary>
        /// Set as a side effect of get_answer; it is left unchanged when that method returns early
        /// or fails before the count.
        /// </summary>
        public static int numMaxgroup;

        /// <summary>
        /// 解密答案檔
        /// </summary>
        /// <param name="answer_file">檔案路徑</param>
        /// <returns>回傳解密後的答案檔內容，檔案不存在回傳""，發生錯誤回傳"err"</returns>
        public static string get_answer(string answer_file, int testno)
        {
            try
            {
                if (File.Exists(answer_file))
                {
                    StringBuilder sAnswer = new StringBuilder();
                    StreamReader Read = new StreamReader(answer_file);
                    String strData = Read.ReadToEnd();
                    Read.Close();
                    strData = EnDecrypt.Decrypt(strData);  // 解密

                    string[] splitstr = { ".pa\r\n" };
                    // Sections are separated by .pa followed by CRLF. A file with fewer than two
                    // sections makes splittest[1] throw, which yields "err".
                    string[] splittest = strData.Split(splitstr, StringSplitOptions.None);
                    if (testno == 1)
                    {//比從PA1抓
                        // Counts newlines in the section: "ab\ncd\n" splits into three parts, so
                        // numMaxgroup is 2.
                        numMaxgroup =splittest[0].Split('\n').Length-1;
                        sAnswer.Append(splittest[0] + splittest[1]);
                    }
                    else if (testno == 2)
                    {
                        numMaxgroup = splittest[1].Split('\n').Length - 1;
                        sAnswer.Append(splittest[1] + splittest[0]);
                    }
                    // A testno other than 1 or 2 returns an empty string even for an existing
                    // file.
                    return sAnswer.ToString();
                }
                else
                    return "";
            }
            catch (Exception)
            {
                return "err";
            }
        }

        public static string GetIniData(string inifile)
        {
            try
            {
                if (File.Exists(inifile))
                {
                    StreamReader Read = new StreamReader(inifile);
                    String strData = Read.ReadToEnd();
                    Read.Close();
                    strData = EnDecrypt.Decrypt(strData);
                    return strData;
                }
                else
                    return "";
            }
            catch (Exception)
            {
                return "err";
            }
        }
    }
}
