using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using KeyinWindow.CommonForm;
using KeyinWindow.Model;

namespace KeyinWindow.ENG
{
    /// <summary>
    /// Shows the report that EngToScore wrote, ETest-&lt;TestNo&gt;.scr in the folder it
    /// was given (CaiScr in practice, the answer folder in offline scoring). NUM_ScoreResult and
    /// JPN_ScoreResult show their scorers' reports the same way.
    /// </summary>
    public class ENG_ScoreResult : BaseForm
    {
        protected internal TextBox txt_scoreResult;
        private Button btn_exit;
        /// <summary>
        /// The report name before the test number.
        /// </summary>
        protected string scrFileName = "ETest-";
        protected string scrFileExt = ".scr";

        public ENG_ScoreResult()
        {
            this.txt_scoreResult = new TextBox();
            this.btn_exit = new Button();
            this.SuspendLayout();
            this.txt_scoreResult.BackColor = Color.Black;
            this.txt_scoreResult.ForeColor = Color.White;
            this.txt_scoreResult.Dock = DockStyle.Fill;
            this.txt_scoreResult.Font = new Font("細明體", 14.25F);
            this.txt_scoreResult.Multiline = true;
            this.txt_scoreResult.ReadOnly = true;
            this.txt_scoreResult.ScrollBars = ScrollBars.Both;
            this.txt_scoreResult.WordWrap = false;
            this.btn_exit.Dock = DockStyle.Bottom;
            this.btn_exit.Height = 36;
            this.btn_exit.Text = "離  開";
            this.btn_exit.Click += new EventHandler(this.btn_exit_Click);
            this.ClientSize = new Size(778, 467);
            this.ControlBox = false;
            this.Controls.Add(this.txt_scoreResult);
            this.Controls.Add(this.btn_exit);
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "英文評分結果";
            this.Load += new EventHandler(this.ScoreResult_Load);
            this.Shown += new EventHandler(this.ScoreResult_Shown);
            this.ResumeLayout(false);
        }

        private void ScoreResult_Load(object sender, EventArgs e)
        {
            string filepath;
            // Modes 0 to 2 read from the CaiScr folder next to the program, and mode 4 reads from
            // the answer folder; any other mode closes the form without reading.
            switch (ExamArgs.WindowMode)
            {
                case "0":
                case "1":
                case "2":
                    filepath = AppDomain.CurrentDomain.BaseDirectory + @"CaiScr\" + scrFileName + ExamArgs.TestNo + scrFileExt;
                    break;
                case "4":
                    filepath = ExamArgs.BackupSaveExamFilePath + scrFileName + ExamArgs.TestNo + scrFileExt;
                    break;
                default:
                    this.Close();
                    return;
            }
            if (File.Exists(filepath))
            {
                StreamReader streamReader = new StreamReader(filepath);
                this.txt_scoreResult.Text = streamReader.ReadToEnd();
                streamReader.Close();
            }
            else
            {
                MessageBox.Show("找不到.SCR檔！");
            }
        }

        private void ScoreResult_Shown(object sender, EventArgs e)
        {
            // The score line sits at the bottom of the report.
            this.txt_scoreResult.SelectionStart = this.txt_scoreResult.Text.Length;
            this.txt_scoreResult.ScrollToCaret();
        }

        private void btn_exit_Click(object sender, EventArgs e)
        {
            this.Close();
            // In mode 4 only this window closes; every other mode ends the program.
            if (ExamArgs.WindowMode != "4")
            {
                CommonFunction.WriteLogFile("結束程式");
                Application.Exit();
            }
        }
    }
}
