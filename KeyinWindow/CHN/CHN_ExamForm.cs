/*
 * Shows a Chinese typing exam: a list box above the base form's typing area holds the decoded
 * lines of the chosen exam paper. When a paper is picked, ExamPaperDecrypt reads either a .LIB
 * file, whose 64-byte Big5 records are unscrambled by CVL, or, in mode "0", a .cus file whose
 * lines go through CusFileDecrypt. While typing, KeyUp moves the list selection to the caret's
 * line, and KeyDown turns Tab into two spaces sized by the IME state and adds full-width
 * punctuation for Ctrl and Shift+Alt shortcuts. On load, colours and font size come from ExamArgs.
 */
using KeyinWindow.Model;
using System;
using System.Drawing;
using System.IO;
using System.Text;
using System.Windows.Forms;
using KeyinWindow.CommonForm;

namespace KeyinWindow.CHN
{
    public class CHN_ExamForm : BaseExamForm
    {
        /// <summary>
        /// Holds one decoded exam line per item; its selected index follows the line the user is
        /// typing on.
        /// </summary>
        private ListBox lib_examLib;

        /// <summary>
        /// Calls the base layout first so panel1 to panel4 exist, then docks the list box to fill
        /// panel2; the Suspend/Resume pairs batch the layout work into one pass.
        /// </summary>
        public override void InitializeComponent()
        {
            base.InitializeComponent();
            this.lib_examLib = new System.Windows.Forms.ListBox();
            this.panel1.SuspendLayout();
            this.panel4.SuspendLayout();
            this.panel2.SuspendLayout();
            this.panel3.SuspendLayout();
            this.SuspendLayout();
            // 
            // panel2
            // 
            this.panel2.Controls.Add(this.lib_examLib);
            // 
            // lib_examLib
            // 
            this.lib_examLib.BackColor = System.Drawing.Color.Black;
            this.lib_examLib.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lib_examLib.Font = new System.Drawing.Font("細明體", 18F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.lib_examLib.ForeColor = System.Drawing.Color.White;
            this.lib_examLib.ItemHeight = 12;
            this.lib_examLib.Location = new System.Drawing.Point(0, 0);
            this.lib_examLib.Name = "lib_examLib";
            this.lib_examLib.ScrollAlwaysVisible = true;
            this.lib_examLib.Size = new System.Drawing.Size(915, 158);
            this.lib_examLib.TabIndex = 0;
            // 
            // CHN_ExamForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.ClientSize = new System.Drawing.Size(1904, 1015);
            this.MinimumSize = new System.Drawing.Size(1918, 1048);
            this.Name = "CHN_ExamForm";
            this.Load += new System.EventHandler(this.CHN_ExamForm_Load);
            this.Controls.SetChildIndex(this.panel1, 0);
            this.Controls.SetChildIndex(this.panel4, 0);
            this.Controls.SetChildIndex(this.panel2, 0);
            this.Controls.SetChildIndex(this.panel3, 0);
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            this.panel4.ResumeLayout(false);
            this.panel4.PerformLayout();
            this.panel2.ResumeLayout(false);
            this.panel3.ResumeLayout(false);
            this.panel3.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #region 讀取題庫
        public override void cbo_ExamPaperList_SelectedIndexChanged(object sender, EventArgs e)
        {
            base.cbo_ExamPaperList_SelectedIndexChanged(sender, e);
            // Runs after the base handler; the combo text is the paper number that
            // ExamPaperDecrypt splits on '-'.
            this.ExamPaperDecrypt(cbo_ExamPaperList.Text);
        }
        #endregion

        #region 載入方法
        /// <summary>
        /// ExamArgs colours are Win32 colour integers held as strings, and an empty string keeps
        /// the designer colour. All three settings share one try, so a non-numeric colour skips
        /// every setting after it without reporting anything.
        /// </summary>
        private void CHN_ExamForm_Load(object sender, EventArgs e)
        {
            try
            {
                if (ExamArgs.txt_ForeColor != "")
                {
                    this.lib_examLib.ForeColor = ColorTranslator.FromWin32(Convert.ToInt32(ExamArgs.txt_ForeColor));
                }
                if (ExamArgs.txt_BackColor != "")
                {
                    this.lib_examLib.BackColor = ColorTranslator.FromWin32(Convert.ToInt32(ExamArgs.txt_BackColor));
                }
                if (ExamArgs.txt_FontSize > 0)
                {
                    Font f = this.lib_examLib.Font;
                    // Only the family name is kept: the new font gets the ExamArgs size in points
                    // and regular style.
                    this.lib_examLib.Font = new Font(f.Name, ExamArgs.txt_FontSize);
                }
            }
            catch (Exception) { }
        }
        #endregion

        #region 數字鍵盤練習開始按鈕
        public override void btn_startTrain_Click(object sender, EventArgs e)
        {
            try
            {
                // Highlights the first exam line before the base start logic runs; on an empty
                // list the setter throws ArgumentOutOfRangeException, which is swallowed.
                this.lib_examLib.SelectedIndex = 0;
            }
            catch (Exception)
            {

            }
            base.btn_startTrain_Click(sender, e);
        }
        #endregion

        #region 出題區使用半型空白
        /// <summary>
        /// The Tab branch and the punctuation checks are independent. Each shortcut test overwrites
        /// punctuation, so a later match wins. Whatever happens here, the base handler is called
        /// last.
        /// </summary>
        public override void txt_examArea_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Tab)
            {
                TextBox ExamArea = sender as TextBox;
                try
                {
                    // The IME lookup goes through ImeContext; where that type cannot load, the
                    // catch below takes over.
                    this.ChangeControlState(ExamArea.Handle, e);
                }
                catch (TypeLoadException)
                {
                    // Mono's Windows Forms has no ImeContext and no IME: two half-width spaces.
                    this.txt_examArea.SelectedText = "  ";
                    e.SuppressKeyPress = true;
                }
            }
            // Stays empty unless one of the shortcuts below matches, and only a non-empty value
            // changes the text.
            string punctuation = "";
            if (e.KeyCode == Keys.Oemcomma && e.Control)
            {
                punctuation = "，";
            }
            if (e.KeyCode == Keys.OemPeriod && e.Control)
            {
                punctuation = "。";
            }
            if (e.KeyCode == Keys.OemSemicolon && e.Control)
            {
                punctuation = "；";
            }
            if (e.KeyCode == Keys.OemQuotes && e.Control)
            {
                punctuation = "、";
            }
            if (e.KeyCode == Keys.O && e.Shift && e.Alt)
            {
                punctuation = "。";
            }
            if (e.KeyCode == Keys.I && e.Shift && e.Alt)
            {
                punctuation = "、";
            }
            if (e.KeyCode == Keys.F && e.Shift && e.Alt)
            {
                punctuation = "『";
            }
            if (e.KeyCode == Keys.G && e.Shift && e.Alt)
            {
                punctuation = "』";
            }
            if (e.KeyCode == Keys.H && e.Shift && e.Alt)
            {
                punctuation = "「";
            }
            if (e.KeyCode == Keys.J && e.Shift && e.Alt)
            {
                punctuation = "」";
            }
            if (punctuation != "")
            {
                // The mark is appended at the end of the text, not at the caret. The caret is then
                // moved to the end so typing continues after it.
                txt_examArea.Text += punctuation;
                txt_examArea.SelectionStart = txt_examArea.Text.Length;
            }
            base.txt_examArea_KeyDown(sender, e);
        }
        #endregion

        #region 練習輸入測驗資料驗證
        public override void txt_examArea_KeyPress(object sender, KeyPressEventArgs e)
        {
            base.txt_examArea_KeyPress(sender, e);
        }
        #endregion

        /// <summary>
        /// First three characters of the OS version string, e.g. "6.1.7601" gives "6.1" and
        /// "10.0.19045" gives "10.".
        /// </summary>
        private string systemNum = Environment.OSVersion.Version.ToString().Substring(0, 3);
        #region txt_examArea_KeyUp事件
        /// <summary>
        /// 輸入列號隨游標移動
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public override void txt_examArea_KeyUp(object sender, KeyEventArgs e)
        {
            //輸入列號隨游標移動
            this.lineNum = this.txt_examArea.GetLineFromCharIndex(this.txt_examArea.GetFirstCharIndexOfCurrentLine()) + 1;
            if (lineNum > 0 && lineNum <= 20)
            {
                if (ExamArgs.WindowMode == "2" || ExamArgs.WindowMode == "0")
                {
                    if (lineNum <= this.lib_examLib.Items.Count)
                    {
                        this.lib_examLib.SelectedIndex = lineNum - 1;
                    }
                }
            }
            base.txt_examArea_KeyUp(sender, e);
        }
        #endregion

        #region 輸入半形空白算
        /// <summary>
        /// In IME-on mode Tab becomes two full-width spaces, otherwise two ASCII spaces. Both
        /// branches set SuppressKeyPress, so no KeyPress follows for the Tab.
        /// </summary>
        public void ChangeControlState(IntPtr h, KeyEventArgs e)
        {
            ImeMode imeMode = ImeContext.GetImeMode(this.txt_examArea.Handle);

            if (imeMode == ImeMode.On)//中文输入状态
            {
                this.txt_examArea.SelectedText = "　　";
                e.SuppressKeyPress = true;
            }
            else          //英文输入状态
            {
                this.txt_examArea.SelectedText = "  ";
                e.SuppressKeyPress = true;
            }
        }
        #endregion

        #region 解密
        /// <summary>
        /// 題庫解密
        /// </summary>
        /// <param name="exampaperno"></param>
        private void ExamPaperDecrypt(string exampaperno)
        {
            // Clearing first stops a new paper from adding to the lines of the previous one.
            // LibCount is 9 for version "1", 19 for "3" and 0 otherwise, and each branch reads
            // LibCount + 1 records.
            this.lib_examLib.Items.Clear();
            int LibCount = 0;
            if (ExamArgs.SoftVersion == "1")
            {
                LibCount = 9;
            }
            else if (ExamArgs.SoftVersion == "3")
            {
                LibCount = 19;
            }
            String FilePath = string.Empty;
            if (ExamArgs.WindowMode != "0")//0:自訂練習
            {
                // The paper number must have at least three '-' parts. The first two name the .LIB
                // file and the third picks list 1 or 2, e.g. "A-B-2" reads "A-B.LIB" and fills
                // list 2; fewer parts throw IndexOutOfRangeException here.
                string[] libParam = exampaperno.Split('-');
                FilePath = ExamArgs.ExamPaperLibPath + libParam[0] + "-" + libParam[1] + ".LIB";
                StreamReader sr = new StreamReader(FilePath, Encoding.GetEncoding("big5"));
                // The text is encoded back to Big5 bytes so the offsets below count bytes, not
                // characters.
                Byte[] by = Encoding.GetEncoding("big5").GetBytes(sr.ReadToEnd());
                sr.Close();

                ExamArgs.ExamPaperNo = libParam[0] + "-" + libParam[1];
                this.lb_examPaperNo.Text = ExamArgs.ExamPaperNo + "-" + libParam[2];

                ExamArgs.TestNo = libParam[2];
                int listNo = Convert.ToInt32(libParam[2]);

                StringBuilder sb = new StringBuilder();
                // Records start at the first non-zero byte between offsets 5 and 64, or at 64 if
                // all of them are zero.
                int StartValue = 64;//開始位置
                int EndValue = 2944;
                for (int i = 5; i <= 64; i++)
                {
                    if (by[i] > 0)
                    {
                        StartValue = i;
                        break;
                    }
                }

                if (listNo == 1)
                {
                    // Reads 64-byte records from StartValue in steps of 64 up to (LibCount + 1) *
                    // 64; with StartValue 64 and LibCount 9 it reads offsets 64, 128 … 640, ten
                    // records.
                    for (int i = StartValue, s = (LibCount + 1) * 64; i <= s; i += 64)
                    {
                        this.lib_examLib.Items.Add(this.CVL(Encoding.GetEncoding("big5").GetString(by, i, 64)));
                    }
                }
                else if (listNo == 2)
                {
                    try
                    {
                        // Byte 2 times 64 sets where list 2 starts. With by[2] = 46 and StartValue
                        // 64 this gives 2944; with StartValue 60 it gives 2944 - 60 - 8 = 2876.
                        // The catch falls back to 2944 when the file has fewer than three bytes.
                        EndValue = (by[2] * 64) - StartValue - ((64 - StartValue) * 2);
                    }
                    catch (Exception)
                    {
                        EndValue = 2944;
                    }

                    // Reads LibCount + 1 records from EndValue; GetString throws if a record would
                    // run past the end of the file.
                    for (int i = EndValue, s = EndValue + LibCount * 64; i <= s; i += 64)
                    {
                        this.lib_examLib.Items.Add(this.CVL(Encoding.GetEncoding("big5").GetString(by, i, 64)));
                    }
                }
            }
            else
            {
                // In custom mode the whole combo text is the paper number and the file name.
                ExamArgs.ExamPaperNo = exampaperno;
                this.lb_examPaperNo.Text = exampaperno;
                FilePath = ExamArgs.ExamPaperLibPath + exampaperno + ".cus";
                StreamReader sr = new StreamReader(FilePath, Encoding.GetEncoding("big5"));
                while (sr.Peek() >= 0)
                {
                    // Each line of the .cus file is decoded on its own into one list item.
                    lib_examLib.Items.Add(CusFileDecrypt(sr.ReadLine()));
                }
                sr.Close();
            }
        }

        #region EnDecrypt
        /// <summary>
        /// Splits on runs of three spaces and parses each token as a number. The number is scaled
        /// by fixed constants and divided by its 1-based position i, then rounded and turned into a
        /// character by ChrUnicode. Blank tokens are skipped and do not advance i.
        /// </summary>
        public string Decrypt(string varString)
        {
            int i = 1;
            string mstrReturn = string.Empty;
            double char3;
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            string[] items = varString.Split(new string[] { "   " }, StringSplitOptions.RemoveEmptyEntries);
            for (int x = 0; x < items.Length; x++)
            {
                if (items[x].Trim() != "")
                {
                    char3 = Convert.ToDouble(items[x].Trim());
                    char3 = char3 / 0.15831564879 * 18.1897345715 / 0.894487964315768 / i;
                    int char4 = (int)(Math.Round(char3, 0));
                    sb.Append(ChrUnicode(char4).ToString());
                    i++;
                }
            }
            return sb.ToString();
        }

        /// <summary>
        /// Codes 0 to 127 convert directly. Larger codes are split into two bytes, high byte first,
        /// and fed to a UTF-16 decoder, whose first output character is returned.
        /// </summary>
        private char ChrUnicode(int CharCode)
        {
            if (CharCode >= 0 && CharCode <= 127)
            {
                //小于0x80的为ASCII字符
                return System.Convert.ToChar(CharCode);
            }

            char res;
            try
            {
                System.Text.Encoding resEncoding = System.Text.Encoding.Unicode;
                char[] w = new char[2];
                byte[] lb = new byte[2];
                System.Text.Decoder resDecoder = resEncoding.GetDecoder();
                if (CharCode >= 0 && CharCode <= 255)
                {
                    lb[0] = System.Convert.ToByte((CharCode & 0xFF));
                    resDecoder.GetChars(lb, 0, 1, w, 0);
                }
                else
                {
                    lb[0] = (byte)((CharCode & 0xFF00) >> 8);
                    lb[1] = (byte)(CharCode & 0xFF);
                    resDecoder.GetChars(lb, 0, 2, w, 0);
                }
                res = w[0];
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return res;
        }
        #endregion
        /// <summary>
        /// 陣列加解密彙整轉換方法
        /// </summary>
        public string CVL(string Tx)
        {//採用字串解密
            // Works on the record's Big5 bytes. Each byte is mapped by swapping paired ranges:
            // 48-55 with 56-63, 65-78 with 79-92, 97-110 with 111-124, and 161-205 with 209-253;
            // other bytes stay as they are. The mapped bytes are then decoded as Big5 two at a
            // time, e.g. byte 65 becomes 79. A trailing odd byte is never decoded.
            string CVL = "";
            int AsciiCode, TxRecLen, j;
            StringBuilder sb = new StringBuilder();

            byte ChrbB;
            byte[] Words = new byte[2];
            int Start = 0x0;
            TxRecLen = LenB(Tx);
            if (TxRecLen == 0x0)
            {
                return CVL;
            }
            for (j = 0x0; j < TxRecLen; j++)
            {
                // Fetches byte j of the Big5 form of Tx, or 0 past the end.
                ChrbB = MidB(Tx, j, 0x1);
                AsciiCode = ChrbB;
                if (AsciiCode > 127)
                {
                    if ((AsciiCode > 160) & (AsciiCode < 206))
                    {
                        AsciiCode += 48;
                    }
                    else if ((AsciiCode > 208) & (AsciiCode < 254))
                    {
                        AsciiCode -= 48;
                    }
                }
                else if ((AsciiCode > 47) & (AsciiCode < 56))
                {
                    AsciiCode += 8;
                }
                else if ((AsciiCode > 55) & (AsciiCode < 64))
                {
                    AsciiCode -= 8;
                }
                else if ((AsciiCode > 64) & (AsciiCode < 79))
                {
                    AsciiCode += 14;
                }
                else if ((AsciiCode > 78) & (AsciiCode < 93))
                {
                    AsciiCode -= 14;
                }
                else if ((AsciiCode > 96) & (AsciiCode < 111))
                {
                    AsciiCode += 14;
                }
                else if ((AsciiCode > 110) & (AsciiCode < 125))
                {
                    AsciiCode -= 14;
                }
                // Start alternates between 0 and 1. The first byte of a pair waits in Words[0],
                // and the second completes it for decoding.
                if (Start == 0x1)
                {
                    Words[1] = ChrB(AsciiCode);
                    sb.Append(Encoding.GetEncoding("big5").GetString(Words));
                    Start = 0x0;
                }
                else
                {
                    Words[0] = ChrB(AsciiCode);
                    Start++;
                }
            }
            return sb.ToString();
        }

        /// <summary>
        /// midb 計算BYTE長度用方法
        /// </summary>        
        public byte MidB(string Tx, int start, int num)
        {
            // The loop runs once, for index start; num only sizes the result, and 0 is returned
            // when start is past the end.
            byte[] cdmByte = System.Text.Encoding.GetEncoding("big5").GetBytes(Tx);
            byte[] rtn = new byte[num];
            int j = 0;
            for (int i = start; i <= start; i++)
            {
                if (i < cdmByte.Length)
                {
                    rtn[j] = cdmByte[i];
                    j++;
                }
            }
            return rtn[0];
        }

        /// <summary>
        /// LenB 計算長度用方法
        /// </summary>
        public int LenB(string Tx)
        {
            // Counts Big5 bytes, not characters, e.g. two Chinese characters and one ASCII letter
            // give 5.
            byte[] cdmByte = System.Text.Encoding.GetEncoding("big5").GetBytes(Tx);
            return cdmByte.Length;
        }

        /// <summary>
        /// ChrB 計算碼用方法
        /// </summary>    
        public byte ChrB(int c)
        {
            // The cast keeps the low 8 bits, e.g. 300 gives 44.
            return (byte)c;
        }

        /// <summary>
        /// 解析CUS格式的題庫
        /// </summary>
        /// <param name="str"></param>
        private string CusFileDecrypt(string str)
        {
            // Takes the line in fixed 20-character fields. Each field is parsed as a double,
            // scaled by the same constants as Decrypt and divided by its 1-based field number.
            // Convert.ToInt32 then rounds to the nearest integer, halves to even, before Chr maps
            // it. An empty line gives an empty string, and a length that is not a multiple of 20
            // makes Substring throw.
            int i = 1;

            char[] charArray = new char[20];
            double asciiChar = 0;
            string resultStr = string.Empty;

            for (int x = 0; x < str.Length; x += 20)
            {
                charArray = str.Substring(x, 20).ToCharArray();
                asciiChar = Convert.ToDouble(new string(charArray));
                asciiChar = asciiChar / 0.15831564879 * 18.1897345715 / 0.894487964315768 / i;
                resultStr += Chr(Convert.ToInt32(asciiChar));

                i++;
            }
            return resultStr;
        }

        private static char Chr(int CharCode)
        {
            if (CharCode >= 0 && CharCode <= 127)
            {
                //小于0x80的为ASCII字符
                return System.Convert.ToChar(CharCode);
            }
            char res;
            try
            {
                // Same steps as ChrUnicode, but the two bytes are decoded as Big5, so a code such
                // as 0xA4A4 is read as the byte pair 0xA4, 0xA4.
                System.Text.Encoding resEncoding = System.Text.Encoding.GetEncoding("big5");
                char[] w = new char[2];
                byte[] lb = new byte[2];
                System.Text.Decoder resDecoder = resEncoding.GetDecoder();
                if (CharCode >= 0 && CharCode <= 255)
                {
                    lb[0] = System.Convert.ToByte((CharCode & 0xFF));
                    resDecoder.GetChars(lb, 0, 1, w, 0);
                }
                else
                {
                    lb[0] = (byte)((CharCode & 0xFF00) >> 8);
                    lb[1] = (byte)(CharCode & 0xFF);
                    resDecoder.GetChars(lb, 0, 2, w, 0);
                }
                res = w[0];
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return res;
        }
        #endregion
    }
}
