/*
 * A fixed-size dialog whose public fields are set before it is shown and are read only in the Load
 * handler. Load fills a three-column table row by row and shows or hides the report button. Fields
 * changed after Load do not change what is on screen.
 */
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using KeyinWindow.Model;

namespace KeyinWindow.CommonForm
{
    /// <summary>
    /// Index/seat, paper, the two test scores and the final score with their error rates,
    /// filled in by CommonFunction.ShowConfirmScoreResult. The report button shows the group report
    /// that CommonFunction.WriteRptFile wrote (&lt;MODE&gt;SCR.RPT in the answer folder).
    /// </summary>
    public class ConfirmScoreResult : BaseForm
    {
        /// <summary>
        /// When false, the whole third column is left blank, the header included.
        /// </summary>
        public bool showErrRates = true;
        /// <summary>
        /// False by default, so the report button stays hidden unless the caller asks for it.
        /// </summary>
        public bool showRptBtn;
        public string indexSeatNo;
        public string examPaperNo;
        public string score1;
        public string score2;
        public string score3;
        public string err1;
        public string err2;
        public string err3;
        protected internal TableLayoutPanel tbl_result;
        protected internal Button btn_rpt;
        private Button btn_ok;

        public ConfirmScoreResult()
        {
            this.tbl_result = new TableLayoutPanel();
            this.btn_rpt = new Button();
            this.btn_ok = new Button();
            this.SuspendLayout();
            this.tbl_result.Dock = DockStyle.Top;
            this.tbl_result.AutoSize = true;
            // With three columns, every three labels added make one row, so each AddRow call is
            // one row.
            this.tbl_result.ColumnCount = 3;
            this.tbl_result.Font = new Font("新細明體", 12F);
            this.btn_rpt.Text = "評分報表";
            this.btn_rpt.Location = new Point(60, 190);
            this.btn_rpt.Size = new Size(100, 30);
            this.btn_rpt.Click += new EventHandler(this.btn_rpt_Click);
            this.btn_ok.Text = "確  定";
            this.btn_ok.Location = new Point(200, 190);
            this.btn_ok.Size = new Size(100, 30);
            this.btn_ok.Click += new EventHandler(this.btn_ok_Click);
            this.ClientSize = new Size(400, 240);
            this.ControlBox = false;
            this.Controls.Add(this.tbl_result);
            this.Controls.Add(this.btn_rpt);
            this.Controls.Add(this.btn_ok);
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "成績確認";
            this.Load += new EventHandler(this.ConfirmScoreResult_Load);
            this.ResumeLayout(false);
        }

        private void ConfirmScoreResult_Load(object sender, EventArgs e)
        {
            AddRow("場次座號：", indexSeatNo, "");
            AddRow("試卷編號：", examPaperNo, "");
            // The header row above the score rows.
            AddRow("", "成績", showErrRates ? "錯誤率" : "");
            AddRow("測驗一：", score1, showErrRates ? err1 : "");
            AddRow("測驗二：", score2, showErrRates ? err2 : "");
            AddRow("覆核成績：", score3, showErrRates ? err3 : "");
            this.btn_rpt.Visible = showRptBtn;
        }

        private void AddRow(string caption, string value, string err)
        {
            // Three labels are always added, blanks included, so the later rows stay in their
            // columns.
            foreach (string text in new string[] { caption, value, err })
            {
                this.tbl_result.Controls.Add(new Label() { Text = text, AutoSize = true, Margin = new Padding(8, 6, 8, 0) });
            }
        }

        private void btn_rpt_Click(object sender, EventArgs e)
        {
            // ExamMode is used as given, not upper-cased. A missing report file throws here, and
            // nothing in this form catches it.
            StreamReader reader = new StreamReader(ExamArgs.BackupSaveExamFilePath + ExamArgs.ExamMode + "SCR.RPT");
            string report = reader.ReadToEnd();
            reader.Close();
            MessageBox.Show(report, ExamArgs.ExamMode + "SCR.RPT");
        }

        private void btn_ok_Click(object sender, EventArgs e)
        {
            this.Close();
        }
    }
}
