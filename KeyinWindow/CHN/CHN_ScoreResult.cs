/*
 * Shows the result of a Chinese typing test. On load it fills the primary screen's working area,
 * applies the ExamArgs colours and font, then reads two UTF-16 files named after ExamArgs.TestNo:
 * the .SCR summary into the upper box and the .CHK error listing into the lower one. In modes 0 to
 * 2 the files come from CaiScr under the application folder, in mode 4 from the backup path, and
 * any other mode closes the form. Figures pulled from the .SCR text fill the speed, error and time
 * labels.
 */
using System;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.IO;
using KeyinWindow.Model;
using KeyinWindow.CommonForm;

namespace KeyinWindow.CHN
{
    public partial class CHN_ScoreResult : KeyinWindow.CommonForm.BaseForm
    {
        public CHN_ScoreResult()
        {
            InitializeComponent();
        }

        private void CHN_ScoreResult_Load(object sender, EventArgs e)
        {
            // The designer sets StartPosition to Manual, so the form covers the working area.
            Rectangle RectScreen = Screen.PrimaryScreen.WorkingArea; //取得桌面尺寸
            this.Width = RectScreen.Width; //取得桌面寬度
            this.Height = RectScreen.Height; //取得桌面高度
            try
            {
                if (ExamArgs.txt_ForeColor != "")
                {
                    this.txt_scoreResult.ForeColor = ColorTranslator.FromWin32(Convert.ToInt32(ExamArgs.txt_ForeColor));
                    this.txt_errWords.ForeColor = ColorTranslator.FromWin32(Convert.ToInt32(ExamArgs.txt_ForeColor));
                }
                if (ExamArgs.txt_BackColor != "")
                {
                    this.txt_scoreResult.BackColor = ColorTranslator.FromWin32(Convert.ToInt32(ExamArgs.txt_BackColor));
                    this.txt_errWords.BackColor = ColorTranslator.FromWin32(Convert.ToInt32(ExamArgs.txt_BackColor));
                }
                if (ExamArgs.txt_FontSize > 0)
                {
                    Font f = this.txt_scoreResult.Font;
                    this.txt_scoreResult.Font = new Font(f.Name, ExamArgs.txt_FontSize);
                    Font f1 = this.txt_errWords.Font;
                    this.txt_errWords.Font = new Font(f1.Name, ExamArgs.txt_FontSize);
                }
            }
            catch (Exception) { }
            // The mode decides which folder holds the result files.
            switch (ExamArgs.WindowMode)
            {
                case "0":
                case "1":
                case "2":
                    this.ReadScrFile(AppDomain.CurrentDomain.BaseDirectory + @"CaiScr\CTEST-" + ExamArgs.TestNo + ".SCR");
                    this.ReadChkFile(AppDomain.CurrentDomain.BaseDirectory + @"CaiScr\CTEST-" + ExamArgs.TestNo + ".CHK");
                    break;
                case "4":
                    this.ReadScrFile(ExamArgs.BackupSaveExamFilePath + "CTEST-" + ExamArgs.TestNo + ".SCR");
                    this.ReadChkFile(ExamArgs.BackupSaveExamFilePath + "CTEST-" + ExamArgs.TestNo + ".CHK");
                    break;
                default:
                    this.Close();
                    break;
            }
        }

        private void ReadScrFile(string filepath)
        {
            // Cleared first so the labels stay blank when the file or its summary line is missing.
            this.lb_score3.Text = "";
            this.lb_error.Text = "";
            this.lb_useTime.Text = "";
            //讀取結算資訊
            if (File.Exists(filepath))
            {
                StreamReader streamReader = new StreamReader(filepath, Encoding.Unicode);
                StringBuilder tempStr = new StringBuilder();
                string tempStr2 = string.Empty;
                string tempStr3 = string.Empty;
                while (!streamReader.EndOfStream)
                {
                    string allStr = streamReader.ReadLine();
                    tempStr.AppendLine(allStr);
                    // IndexOf > 0 means the keyword must not start the line. When several lines
                    // match, the last one wins.
                    if (allStr.IndexOf("測驗時間") > 0)
                    {
                        tempStr2 = allStr;
                    }
                    if (allStr.IndexOf("依扣分標準") > 0)
                    {
                        tempStr3 = allStr;
                    }
                }
                this.txt_scoreResult.Text = tempStr.ToString();
                streamReader.Close();
                if (tempStr2 != string.Empty)
                {
                    String str = string.Empty;
                    if (tempStr3 != string.Empty)
                    {
                        // The deduction line, when present, supplies the average after "平均字數=" to
                        // the end of the line. Otherwise the value is cut from the test-time line
                        // between "平均字數 =" and "錯誤率 =", and a missing marker makes Substring
                        // throw.
                        str = tempStr3.Substring(tempStr3.IndexOf("平均字數=") + 5).Trim();
                    }
                    else
                    {
                        str = tempStr2.Substring(tempStr2.IndexOf("平均字數 =") + 6, tempStr2.IndexOf("錯誤率 =") - (tempStr2.IndexOf("平均字數 =") + 6)).Trim();
                    }
                    this.lb_score3.Text = str;
                    // For "平均字數 = 35 錯誤率 = 2 測驗時間:10分", the error text is "2", which has no '=' so
                    // IndexOf gives -1 and Substring(0) keeps all of it; the time becomes "10分".
                    String str2 = tempStr2.Substring(tempStr2.IndexOf("錯誤率 =") + 5, tempStr2.IndexOf("測驗時間:") - (tempStr2.IndexOf("錯誤率 =") + 5)).Trim();
                    this.lb_error.Text = str2.Substring(str2.IndexOf("=") + 1).Trim();
                    this.lb_useTime.Text = tempStr2.Substring(tempStr2.IndexOf("測驗時間:") + 5).Trim();
                }
            }
            else
            {
                MessageBox.Show("找不到.SCR檔！");
            }
        }

        private void ReadChkFile(string filepath)
        {
            //讀取打錯字資訊
            if (File.Exists(filepath))
            {
                StreamReader streamReader = new StreamReader(filepath, Encoding.Unicode);
                // The error listing is shown as stored, without parsing.
                this.txt_errWords.Text = streamReader.ReadToEnd();
                streamReader.Close();
            }
            else
            {
                MessageBox.Show("找不到.CHK檔！");
            }
        }

        private void CHN_ScoreResult_Shown(object sender, EventArgs e)
        {
            // Moving the caret to the end and scrolling brings the last summary lines into view.
            this.txt_scoreResult.SelectionStart = this.txt_scoreResult.Text.Length;
            this.txt_scoreResult.ScrollToCaret();
        }

        //返回主頁
        private void btn_exit_Click(object sender, EventArgs e)
        {
            this.Close();
            // In mode 4 only this form closes; in every other mode the exit is logged and the
            // whole application ends.
            if (KeyinWindow.Model.ExamArgs.WindowMode != "4")
            {
                KeyinWindow.Model.CommonFunction.WriteLogFile("結束程式");
                Application.Exit();
            }
        }
    }
}
