/*
 * Builds a maximised window of four docked panels: the candidate and control bar, the read-only
 * paper, the answer box and a status bar. On load it reads ExamArgs to choose between practice and
 * certification. A certification locks its inputs and starts the one-second timer at once. A
 * practice fills the time and paper lists from the LIB folder and waits for the start button to
 * check the candidate's fields. timescountdown is shared by SetCountdown, the timer and EndExam,
 * which takes the used time from ExamArgs.ExamTime minus what is left. The timer reaching zero,
 * the end button and the line limit in the key-up handler all finish through EndExam.
 */
using System;
using System.Drawing;
using System.IO;
using System.Text;
using System.Windows.Forms;
using KeyinWindow.Model;

namespace KeyinWindow.CommonForm
{
    /// <summary>
    /// The Windows Forms exam window for the mode in ExamArgs, the counterpart of
    /// ChtViewModel. Practice (window modes 1 and 2) picks a time and a paper and starts on the
    /// button; a certification test (window mode 3, or soft version 5) takes ExamPaperNo-TestNo and
    /// ExamTime and starts at once. The end saves the answer and runs the mode's scorer; a test then
    /// closes, a practice shows its result window.
    /// </summary>
    public class BaseExamForm : Form
    {
        /// <summary>
        /// Container the timer is created in.
        /// </summary>
        private System.ComponentModel.IContainer components;
        protected internal Panel panel1;
        protected internal Panel panel2;
        protected internal Panel panel3;
        protected internal Panel panel4;
        protected internal TextBox txt_examArea;
        protected internal ComboBox cbo_ExamPaperList;
        protected internal Label lb_examPaperNo;
        /// <summary>
        /// 1-based line holding the caret, recomputed on every key release in the answer box.
        /// </summary>
        protected internal int lineNum;
        protected internal TextBox txt_userName;
        protected internal TextBox txt_seatNo;
        protected internal ComboBox cbo_ExamTime;
        protected internal Button btn_startTrain;
        protected internal Button btn_endExam;
        protected internal Label lb_countdown;
        protected internal TextBox txt_examPaper;
        protected internal Label lb_lineNum;
        protected internal Label lb_message;
        protected internal Timer timer1;
        /// <summary>
        /// Seconds left, as ChtViewModel's timescountdown.
        /// </summary>
        protected internal int timescountdown;

        public BaseExamForm()
        {
            // A derived form that overrides InitializeComponent has its override run here, before
            // the derived constructor body.
            InitializeComponent();
        }

        /// <summary>
        /// Docked controls lay out from the last added to the first, so panel1 takes the top edge,
        /// panel4 the bottom, panel2 sits under panel1, and panel3, added first, fills what is
        /// left.
        /// </summary>
        public virtual void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.panel1 = new Panel();
            this.panel2 = new Panel();
            this.panel3 = new Panel();
            this.panel4 = new Panel();
            this.txt_examArea = new TextBox();
            this.cbo_ExamPaperList = new ComboBox();
            this.lb_examPaperNo = new Label();
            this.txt_userName = new TextBox();
            this.txt_seatNo = new TextBox();
            this.cbo_ExamTime = new ComboBox();
            this.btn_startTrain = new Button();
            this.btn_endExam = new Button();
            this.lb_countdown = new Label();
            this.txt_examPaper = new TextBox();
            this.lb_lineNum = new Label();
            this.lb_message = new Label();
            this.timer1 = new Timer(this.components);
            this.panel1.SuspendLayout();
            this.panel2.SuspendLayout();
            this.panel3.SuspendLayout();
            this.panel4.SuspendLayout();
            this.SuspendLayout();
            // 
            // panel1: the candidate, the paper and time lists, start, countdown and end
            // 
            FlowLayoutPanel top = new FlowLayoutPanel();
            top.Dock = DockStyle.Fill;
            top.Controls.AddRange(new Control[] { Caption("姓名："), this.txt_userName, Caption("座號："), this.txt_seatNo,
                Caption("試卷："), this.cbo_ExamPaperList, Caption("時間："), this.cbo_ExamTime, this.btn_startTrain,
                Caption("剩餘時間："), this.lb_countdown, this.btn_endExam });
            this.panel1.Controls.Add(top);
            this.panel1.Dock = DockStyle.Top;
            this.panel1.Height = 36;
            this.txt_userName.Width = 120;
            this.txt_seatNo.Width = 50;
            this.cbo_ExamPaperList.DropDownStyle = ComboBoxStyle.DropDownList;
            this.cbo_ExamPaperList.Width = 150;
            this.cbo_ExamPaperList.SelectedIndexChanged += new EventHandler(this.cbo_ExamPaperList_SelectedIndexChanged);
            this.cbo_ExamTime.DropDownStyle = ComboBoxStyle.DropDownList;
            this.cbo_ExamTime.Width = 80;
            this.cbo_ExamTime.SelectedIndexChanged += new EventHandler(this.cbo_ExamTime_SelectedIndexChanged);
            this.btn_startTrain.Text = "開始練習";
            this.btn_startTrain.AutoSize = true;
            this.btn_startTrain.Click += new EventHandler(this.btn_startTrain_Click);
            this.lb_countdown.AutoSize = true;
            this.lb_countdown.Margin = new Padding(3, 8, 3, 0);
            this.btn_endExam.Text = "提前結束";
            this.btn_endExam.AutoSize = true;
            this.btn_endExam.Click += new EventHandler(this.btn_endExam_Click);
            // 
            // panel2: the paper
            // 
            this.panel2.Controls.Add(this.txt_examPaper);
            this.panel2.Dock = DockStyle.Top;
            this.panel2.Height = 330;
            this.txt_examPaper.Dock = DockStyle.Fill;
            this.txt_examPaper.Multiline = true;
            this.txt_examPaper.ReadOnly = true;
            this.txt_examPaper.ScrollBars = ScrollBars.Both;
            this.txt_examPaper.WordWrap = false;
            this.txt_examPaper.Font = new Font("細明體", 16F);
            // 
            // panel3: the answer
            // 
            this.panel3.Controls.Add(this.txt_examArea);
            this.panel3.Dock = DockStyle.Fill;
            this.txt_examArea.Dock = DockStyle.Fill;
            this.txt_examArea.Multiline = true;
            this.txt_examArea.AcceptsTab = true;
            this.txt_examArea.ScrollBars = ScrollBars.Both;
            this.txt_examArea.WordWrap = false;
            this.txt_examArea.Font = new Font("細明體", 16F);
            this.txt_examArea.KeyDown += new KeyEventHandler(this.txt_examArea_KeyDown);
            this.txt_examArea.KeyPress += new KeyPressEventHandler(this.txt_examArea_KeyPress);
            this.txt_examArea.KeyUp += new KeyEventHandler(this.txt_examArea_KeyUp);
            // 
            // panel4: paper number, line number and the scoring message
            // 
            FlowLayoutPanel bottom = new FlowLayoutPanel();
            bottom.Dock = DockStyle.Fill;
            bottom.Controls.AddRange(new Control[] { Caption("試卷編號："), this.lb_examPaperNo, this.lb_lineNum, this.lb_message });
            this.panel4.Controls.Add(bottom);
            this.panel4.Dock = DockStyle.Bottom;
            this.panel4.Height = 30;
            this.lb_examPaperNo.AutoSize = true;
            this.lb_lineNum.AutoSize = true;
            this.lb_message.AutoSize = true;
            this.lb_message.ForeColor = Color.Red;
            this.lb_message.Text = "評分中，請稍候…";
            this.lb_message.Visible = false;
            this.timer1.Interval = 1000;
            this.timer1.Tick += new EventHandler(this.timer1_Tick);
            // 
            // BaseExamForm
            // 
            this.ClientSize = new Size(1024, 740);
            this.ControlBox = false;
            this.Controls.Add(this.panel3);
            this.Controls.Add(this.panel2);
            this.Controls.Add(this.panel4);
            this.Controls.Add(this.panel1);
            this.StartPosition = FormStartPosition.CenterScreen;
            this.WindowState = FormWindowState.Maximized;
            this.Load += new EventHandler(this.BaseExamForm_Load);
            this.panel1.ResumeLayout(false);
            this.panel2.ResumeLayout(false);
            this.panel3.ResumeLayout(false);
            this.panel4.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        private static Label Caption(string text)
        {
            // The 8-pixel top margin matches lb_countdown's, lining the captions up with the boxes
            // beside them.
            return new Label() { Text = text, AutoSize = true, Margin = new Padding(3, 8, 0, 0) };
        }

        private static bool IsPractice
        {
            // Soft version 5 counts as a test even in window mode 1 or 2: mode "2" with version
            // "5" gives false.
            get { return (ExamArgs.WindowMode == "1" || ExamArgs.WindowMode == "2") && ExamArgs.SoftVersion != "5"; }
        }

        private void BaseExamForm_Load(object sender, EventArgs e)
        {
            // Colours and font size for the paper, which CHN_ExamForm_Load applies after this.
            CommonFunction.GetSystemSet();
            // A form that puts its own paper view into panel2 hides this one.
            this.txt_examPaper.Visible = this.panel2.Controls.Count == 1;
            string modeName = ModeName();
            this.txt_userName.Text = ExamArgs.UserName;
            this.txt_seatNo.Text = ExamArgs.SeatNo;
            // The answer box stays disabled until TrainUIControl enables it.
            this.txt_examArea.Enabled = false;
            if (!IsPractice)
            {
                this.Text = modeName + "輸入技能認證";
                // Soft version 5 ends only when the time is up.
                this.btn_endExam.Enabled = ExamArgs.SoftVersion != "5";
                this.cbo_ExamPaperList.Items.Add(ExamArgs.ExamPaperNo + "-" + ExamArgs.TestNo);
                // Selecting index 0 raises cbo_ExamPaperList_SelectedIndexChanged, which loads
                // this paper for every mode but CHN.
                this.cbo_ExamPaperList.SelectedIndex = 0;
                // ExamArgs.ExamTime is taken as seconds here, the same unit the practice time list
                // stores.
                SetCountdown(Convert.ToInt32(ExamArgs.ExamTime));
                TrainUIControl();
                this.timer1.Start();
                return;
            }
            string windowStr = "(雙視窗)";
            if (ExamArgs.WindowMode == "1")
            {
                windowStr = "(單視窗)";
            }
            this.Text = modeName + (ExamArgs.SoftVersion == "3" ? "輸入學習版" : "輸入單機版") + windowStr;
            this.btn_endExam.Enabled = false;
            // Ten minutes (index 2) is the default practice time.
            this.cbo_ExamTime.Items.AddRange(new object[] { 1, 5, 10, 15, 20, 25, 30, 40, 50, 60 });
            // Selecting index 2 raises cbo_ExamTime_SelectedIndexChanged, so the countdown starts
            // at 600 seconds and ExamArgs.ExamTime becomes "600".
            this.cbo_ExamTime.SelectedIndex = 2;
            // Only LIB files whose names start with the mode, a hyphen and a zero are listed.
            string[] filelist = Directory.GetFiles(ExamArgs.ExamPaperLibPath, ExamArgs.ExamMode.ToUpper() + "-0*.LIB");
            if (filelist.Length == 0)
            {
                MessageBox.Show("系統發生錯誤，找不到試卷檔！", "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                this.Close();
                return;
            }
            // Sorting keeps the paper list in file name order.
            Array.Sort(filelist);
            foreach (string item in filelist)
            {
                string ffilename = Path.GetFileName(item);
                // Each LIB file gives both tests: ENG-0001.LIB lists ENG-0001-1 and ENG-0001-2.
                this.cbo_ExamPaperList.Items.Add(ffilename.Substring(0, 8) + "-1");
                this.cbo_ExamPaperList.Items.Add(ffilename.Substring(0, 8) + "-2");
            }
        }

        private static string ModeName()
        {
            switch (ExamArgs.ExamMode.ToUpper())
            {
                case "CHN":
                    return "中文";
                case "JPN":
                    return "日文";
                case "ENG":
                    return "英文";
                case "NUM":
                    return "數字";
                default:
                    // An unknown mode gives an empty name, so the title is only the suffix.
                    return "";
            }
        }

        private void SetCountdown(int seconds)
        {
            this.timescountdown = seconds;
            // For example, 600 shows as "10 分 0 秒" and 59 as "0 分 59 秒".
            this.lb_countdown.Text = string.Format("{0} 分 {1} 秒", (timescountdown / 60), (timescountdown % 60));
        }

        private void cbo_ExamTime_SelectedIndexChanged(object sender, EventArgs e)
        {
            // ExamArgs.ExamTime is kept in seconds.
            SetCountdown(Convert.ToInt32(this.cbo_ExamTime.SelectedItem) * 60);
            // EndExam subtracts the seconds left from this value to get the time used.
            ExamArgs.ExamTime = this.timescountdown.ToString();
        }

        #region 讀取題庫
        /// <summary>
        /// A paper number has three parts: ENG-0001-2 reads ENG-0001.LIB for test 2. CHN_ExamForm
        /// reads its own .LIB; the other modes come through EngNumDecrypt.get_answer.
        /// </summary>
        public virtual void cbo_ExamPaperList_SelectedIndexChanged(object sender, EventArgs e)
        {
            // For CHN, lb_examPaperNo is left as it is, and btn_startTrain_Click refuses to start
            // while it is empty.
            if (ExamArgs.ExamMode.ToUpper() == "CHN")
            {
                return;
            }
            // "ENG-0001-2" splits into "ENG", "0001" and "2", so ExamPaperNo becomes "ENG-0001"
            // and TestNo becomes "2".
            string[] paper = this.cbo_ExamPaperList.Text.Split('-');
            ExamArgs.ExamPaperNo = paper[0] + "-" + paper[1];
            ExamArgs.TestNo = paper[2];
            this.lb_examPaperNo.Text = this.cbo_ExamPaperList.Text;
            // The path is joined by plain concatenation, so ExamPaperLibPath must end with a
            // separator.
            this.txt_examPaper.Text = EngNumDecrypt.get_answer(ExamArgs.ExamPaperLibPath + ExamArgs.ExamPaperNo + ".LIB", Convert.ToInt32(paper[2]));
        }
        #endregion

        #region 開始練習
        public virtual void btn_startTrain_Click(object sender, EventArgs e)
        {
            // The errors are counted rather than returned on the first one, so the candidate sees
            // a message for every missing field.
            int errorCount = 0;
            if (ExamArgs.WindowMode == "1" || ExamArgs.WindowMode == "2")
            {
                int seatTest;
                if (this.txt_seatNo.Text.Trim().Length == 0)
                {
                    errorCount += 1;
                    MessageBox.Show("請填寫座號！");
                }
                else if (!int.TryParse(this.txt_seatNo.Text.Trim(), out seatTest))
                {
                    errorCount += 1;
                    MessageBox.Show("座號請填寫數字！");
                }
                if (this.txt_userName.Text.Trim().Length == 0)
                {
                    errorCount += 1;
                    MessageBox.Show("請填寫姓名！");
                }
            }
            if (errorCount > 0)
            {
                return;
            }
            if (this.timescountdown <= 0)
            {
                MessageBox.Show("您尚未選擇練習時間！");
                return;
            }
            if (this.lb_examPaperNo.Text == "")
            {
                MessageBox.Show("您尚未選擇練習試卷！");
                return;
            }
            ExamArgs.UserName = this.txt_userName.Text;
            ExamArgs.SeatNo = this.txt_seatNo.Text;
            CommonFunction.ChangeLoginStatus();
            // This test looks only at the window mode, so soft version 5 in mode 1 or 2 also gets
            // the prompt.
            if (ExamArgs.WindowMode == "1" || ExamArgs.WindowMode == "2")
            {
                // Ten lines, or twenty for soft version 3; the prompt's "第" + linesStr + "一行" then
                // reads as line eleven or twenty-one, the line on which txt_examArea_KeyUp ends.
                string linesStr = ExamArgs.SoftVersion == "3" ? "二十" : "十";
                string promptStr = "一、進入輸入視窗立即倒數計時，若要提前結束可點按提前結束按鈕。\r\n\r\n"
                    + (ExamArgs.WindowMode == "1"
                        ? "二、本練習須按試卷 " + this.lb_examPaperNo.Text + " 內容輸入，若計時結束前即輸入完畢，\r\n        則按另一回試卷內容繼續輸入。\r\n\r\n"
                        : "二、每回試卷提供" + linesStr + "行練習，若計時結束前即輸入完畢，按[Enter]鍵\r\n        換行至第" + linesStr + "一行後將自動結束評分。\r\n\r\n")
                    + "三、每行末尾皆需按[Enter]鍵換行。\r\n\r\n"
                    + "四、練習結束可查看評分結果。\r\n";
                if (MessageBox.Show(promptStr, "注意事項", MessageBoxButtons.OKCancel, MessageBoxIcon.Asterisk) != DialogResult.OK)
                {
                    // Cancelling leaves the form unchanged and the timer stopped.
                    return;
                }
            }
            TrainUIControl();
            this.timer1.Start();
            this.txt_examArea.Focus();
        }
        #endregion

        /// <summary>
        /// 開始作答時的介面設置
        /// </summary>
        private void TrainUIControl()
        {
            // Paper, time and candidate are locked so they cannot change while the countdown runs.
            this.txt_userName.Enabled = false;
            this.txt_seatNo.Enabled = false;
            this.cbo_ExamPaperList.Enabled = false;
            this.cbo_ExamTime.Enabled = false;
            this.btn_startTrain.Enabled = false;
            this.txt_examArea.Enabled = true;
            // Soft version 5 keeps the end button disabled, so only the timer can end it.
            this.btn_endExam.Enabled = ExamArgs.SoftVersion != "5";
        }

        private void timer1_Tick(object sender, EventArgs e)
        {
            // Ticks every 1000 ms, so each tick is one second.
            SetCountdown(this.timescountdown - 1);
            if (this.timescountdown <= 0)
            {
                // EndExam stops the timer, so this tick fires it only once.
                EndExam();
            }
        }

        private void btn_endExam_Click(object sender, EventArgs e)
        {
            EndExam();
        }

        /// <summary>
        /// An empty hook for derived forms.
        /// </summary>
        public virtual void txt_examArea_KeyDown(object sender, KeyEventArgs e)
        {
        }

        public virtual void txt_examArea_KeyPress(object sender, KeyPressEventArgs e)
        {
        }

        /// <summary>
        /// Shows the caret's line. In window mode 2 the practice ends on the line after the last:
        /// line 11 in soft version 1, line 21 in soft version 3.
        /// </summary>
        public virtual void txt_examArea_KeyUp(object sender, KeyEventArgs e)
        {
            this.lineNum = this.txt_examArea.Text.Substring(0, this.txt_examArea.SelectionStart).Split('\n').Length;
            this.lb_lineNum.Text = "第 " + this.lineNum + " 行";
            if (ExamArgs.WindowMode == "2" && ((ExamArgs.SoftVersion == "1" && this.lineNum > 10) || (ExamArgs.SoftVersion == "3" && this.lineNum > 20)))
            {
                EndExam();
            }
        }

        #region 結束作答
        /// <summary>
        /// Saves the answer as the mode's first letter + "TEST-" + TestNo in the folder that
        /// CommonFunction.StartScore hands the scorer, then scores. A blank practice answer ends
        /// the program without scoring.
        /// </summary>
        protected internal void EndExam()
        {
            // Stopping the timer and disabling the inputs first keeps a tick or a key from calling
            // EndExam again.
            this.timer1.Stop();
            this.txt_examArea.Enabled = false;
            this.btn_endExam.Enabled = false;
            if (IsPractice && this.txt_examArea.Text.Trim() == "")
            {
                // A blank practice writes no file and ends the program.
                Application.Exit();
                return;
            }
            this.lb_message.Visible = true;
            // Refresh paints the message now, because the scoring below runs on the UI thread
            // before the form can repaint.
            this.lb_message.Refresh();
            // For example, ExamTime "600" with 480 seconds left gives "120".
            ExamArgs.ExamUseTime = (Convert.ToInt32(ExamArgs.ExamTime) - this.timescountdown).ToString();
            // The folder follows the window mode alone, so soft version 5 in mode 1 or 2 still
            // saves to SaveExamFilePath.
            string sSavePath = (ExamArgs.WindowMode == "1" || ExamArgs.WindowMode == "2") ? ExamArgs.SaveExamFilePath : ExamArgs.BackupSaveExamFilePath;
            // For ENG test 2 the file is "ETEST-2". It is overwritten, not appended, and written
            // as UTF-16. A failure here happens before the try, so the catch below does not report
            // it.
            StreamWriter sw = new StreamWriter(sSavePath + ExamArgs.ExamMode.Substring(0, 1).ToUpper() + "TEST-" + ExamArgs.TestNo, false, Encoding.Unicode);
            sw.Write(this.txt_examArea.Text);
            sw.Close();
            CommonFunction.WriteLogFile("結束測驗" + ExamArgs.TestNo + "...使用時間=" + ExamArgs.ExamUseTime);
            try
            {
                Form scoreResult = null;
                string sscore = string.Empty;
                switch (ExamArgs.ExamMode.ToUpper())
                {
                    case "CHN":
                        sscore = "ChnToScore.exe";
                        // A result window is built only for a practice; a test gets none.
                        scoreResult = IsPractice ? new CHN.CHN_ScoreResult() : null;
                        break;
                    case "JPN":
                        sscore = "JpnToScore.exe";
                        scoreResult = IsPractice ? new JPN.JPN_ScoreResult() : null;
                        break;
                    case "ENG":
                        sscore = "EngToScore.exe";
                        scoreResult = IsPractice ? new ENG.ENG_ScoreResult() : null;
                        break;
                    case "NUM":
                        sscore = "NumToScore.exe";
                        scoreResult = IsPractice ? new NUM.NUM_ScoreResult() : null;
                        break;
                }
                // BaseDirectory ends with a separator, so the scorer's name can be appended
                // directly.
                CommonFunction.StartScore(AppDomain.CurrentDomain.BaseDirectory + sscore);
                this.lb_message.Visible = false;
                if (IsPractice)
                {
                    // The result window stays over this one; its exit button ends the program.
                    scoreResult.Owner = this;
                    // Show is not modal, so EndExam returns while this form stays open beneath the
                    // result window.
                    scoreResult.Show();
                    string promptStr = CommonFunction.CheckTrainScore();
                    // CheckTrainScore returns an empty string when there is nothing to tell the
                    // candidate.
                    if (promptStr != string.Empty)
                    {
                        MessageBox.Show(promptStr, this.Text);
                    }
                    return;
                }
                // The answer and the scorer's files are copied from the answer folder to the
                // program's ExamScr folder.
                CommonFunction.CopyScrFiles(ExamArgs.BackupSaveExamFilePath, ExamArgs.SaveExamFilePath);
                // The results are set and shown after test 2; soft version 3 also uploads them.
                if (ExamArgs.TestNo == "2")
                {
                    CommonFunction.SetScoreResultArgs();
                    if (ExamArgs.SoftVersion == "3")
                    {
                        if (this.Owner != null)
                        {
                            this.Owner.TopMost = true;
                        }
                        CommonFunction.ExecuteUploadScore();
                    }
                    CommonFunction.ShowConfirmScoreResult(false, this.Owner);
                }
                this.Close();
            }
            catch (Exception ex)
            {
                // Any failure in scoring, copying or showing results is reported and logged. The
                // form then stays open with its inputs disabled.
                MessageBox.Show("評分程式發生錯誤！" + ex.ToString(), "Error");
                CommonFunction.WriteLogFile(ex.ToString());
            }
        }
        #endregion
    }
}
