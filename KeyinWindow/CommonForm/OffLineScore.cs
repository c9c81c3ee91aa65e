/*
 * Scores saved typing-test answers offline for the exam mode held in the static ExamArgs state. On
 * load, and again whenever a drive is picked, it finds the Ans.csf folder on that drive. It reads
 * the mode's .reg file for the session-seat code and paper number, and takes the time limit from
 * the paper's .ini. The score buttons check that the answer files exist and then call StartScore,
 * which runs the mode's scoring executable through CommonFunction and opens the result forms.
 * ExamArgs.ExamMode must be set before the form is constructed, and ExamArgs.TestNo must be set
 * before each StartScore call.
 */
using System;
using System.IO;
using System.Text;
using System.Windows.Forms;
using KeyinWindow.Model;
using KeyinWindow.JPN.Model;

namespace KeyinWindow.CommonForm
{
    public partial class OffLineScore : Form
    {
        /// <summary>
        /// Name of the mode's .reg file, fixed at construction. It is empty when ExamMode matches
        /// none of the four modes, so the later File.Exists checks test only the folder path, which
        /// File.Exists reports as false.
        /// </summary>
        string regFileName = string.Empty;

        public OffLineScore()
        {
           // Runs before InitializeComponent, so ExamArgs.ExamMode must already hold a value; a
           // null mode throws on ToUpper and the form is never built.
           regFileName= GetExamModeRegFileName();
            InitializeComponent();
        }

        /// <summary>
        /// Picks a default drive, points ExamArgs at its answer folder, and loads the seat code,
        /// paper number and time limit. Unlike the drive handler, nothing here catches exceptions.
        /// </summary>
        private void OffLineScore_Load(object sender, EventArgs e)
        {
            // Fallback time limit, kept when no .ini is read; each mode branch below replaces it.
            ExamArgs.ExamUseTime = "600";
            SetExamTitle();
            // Index of the drive to use. It stays 0 when no listed drive name starts with C, so
            // the first drive from GetDrives is then used, whatever its type.
            int i = 0;
            DriveInfo[] driveInfo = DriveInfo.GetDrives();
            for (int j = 0; j < driveInfo.Length; j++)
            {
                // Only fixed, network and removable drives are offered; optical and other drive
                // types are skipped.
                if (driveInfo[j].DriveType == DriveType.Fixed
                    || driveInfo[j].DriveType == DriveType.Network
                    || driveInfo[j].DriveType == DriveType.Removable)
                {
                    cbo_saveDisklist.Items.Add(driveInfo[j].Name);
                    // If several names start with C, the last one wins.
                    if (driveInfo[j].Name.StartsWith("C"))
                    {
                        cbo_saveDisklist.Text = driveInfo[j].Name;
                        i = j;
                    }
                }
            }
            // DriveInfo.ToString gives the root name, such as C:\, so this tests that the drive
            // root can be reached.
            if (Directory.Exists(driveInfo[i].ToString()))
            {
                // Answers live in Ans.csf under the root, e.g. C:\Ans.csf\. Every score button
                // builds its file paths from this shared value.
                ExamArgs.BackupSaveExamFilePath = driveInfo[i].ToString() + "Ans.csf\\";
                lab_SaveDir.Text = ExamArgs.BackupSaveExamFilePath;
                if (File.Exists(ExamArgs.BackupSaveExamFilePath + regFileName))
                {
                    // The .reg file holds the four-character session-seat code on its first line
                    // and the paper number on its second.
                    StreamReader reader = new StreamReader(ExamArgs.BackupSaveExamFilePath + regFileName);
                    lb_indexSeatNo.Text = reader.ReadLine();
                    lb_examPaperNo.Text = reader.ReadLine();
                    reader.Close();
                    // A first line of 0512 gives ExamIndex 05 and SeatNo 12. A line shorter than
                    // four characters throws here.
                    ExamArgs.ExamIndex = lb_indexSeatNo.Text.Substring(0, 2);
                    ExamArgs.SeatNo = lb_indexSeatNo.Text.Substring(2, 2);
                    ExamArgs.ExamPaperNo = lb_examPaperNo.Text;
                    //判斷試卷是否存在
                    if (!File.Exists(ExamArgs.ExamPaperLibPath + ExamArgs.ExamPaperNo + ".LIB"))
                    {
                        // Without the .LIB paper there is nothing to score against, so the whole
                        // application exits, not just this form.
                        MessageBox.Show("找不到試卷" + ExamArgs.ExamPaperNo + "檔案(lib)，離線評分無法評分！", "File not exist！");
                        CommonFunction.WriteLogFile("找不到試卷" + ExamArgs.ExamPaperNo + "檔案(lib)，離線評分無法評分！結束程式");
                        Application.Exit();
                        return;
                    }

                    StreamReader StrWord = null;
                    string line = string.Empty;
                    // Each mode keeps the time as two digits at its own offset in the .ini: CHN
                    // reads offset 10 of plain Big5 text, JPN offset 11 of text from
                    // JpnIniLibDecrypt, and NUM/ENG offset 2 after EnDecrypt.Decrypt. The digits
                    // are multiplied by 60, so 15 becomes 900. Any other mode keeps the 600
                    // fallback.
                    switch (ExamArgs.ExamMode.ToUpper())
                    {
                        case "CHN":
                            StrWord = new StreamReader(ExamArgs.ExamPaperLibPath + ExamArgs.ExamPaperNo + ".ini", Encoding.GetEncoding("big5"));
                            line = StrWord.ReadLine();
                            StrWord.Close();
                            ExamArgs.ExamUseTime = (Convert.ToInt32(line.Substring(10, 2)) * 60).ToString();
                            break;
                        case "JPN":
                            line = JpnIniLibDecrypt.GetIniData(ExamArgs.ExamPaperLibPath + ExamArgs.ExamPaperNo + ".ini");
                            ExamArgs.ExamUseTime = (Convert.ToInt32(line.Substring(11, 2)) * 60).ToString();
                            break;
                        case "NUM":
                        case "ENG":
                            StrWord = new StreamReader(ExamArgs.ExamPaperLibPath + ExamArgs.ExamPaperNo + ".ini", Encoding.GetEncoding("big5"));
                            line = StrWord.ReadLine();
                            StrWord.Close();
                            line = EncryptDecrypt.EnDecrypt.Decrypt(line);
                            ExamArgs.ExamUseTime = (Convert.ToInt32(line.Substring(2, 2)) * 60).ToString();
                            break;
                    }
                }
                else
                {
                    // The labels stay empty here, which makes all three score buttons refuse to
                    // run.
                    lb_message.Text = "找不到作答試卷設定檔！(reg)";
                    CommonFunction.WriteLogFile(lb_message.Text);
                }
            }
            else
            {
                lb_message.Text = "找不到作答檔存放目錄" + ExamArgs.BackupSaveExamFilePath;
                CommonFunction.WriteLogFile(lb_message.Text);
            }
        }

        /// <summary>
        /// Maps the mode, ignoring case, to its .reg file name; for example, jpn gives JTest.reg.
        /// Unknown modes give an empty string.
        /// </summary>
        private string GetExamModeRegFileName()
        {
            string regFileName = string.Empty;
            switch (ExamArgs.ExamMode.ToUpper())
            {
                case "CHN":
                    regFileName = "CTest.reg";
                    break;
                case "JPN":
                    regFileName = "JTest.reg";
                    break;
                case "ENG":
                    regFileName = "ETest.reg";
                    break;
                case "NUM":
                    regFileName = "NTest.reg";
                    break;
            }
            return regFileName;
        }

        /// <summary>
        /// Sets the window caption to the mode's offline-scoring title and logs it. An unknown mode
        /// keeps the designer caption OffLineScore, which is still logged.
        /// </summary>
        private void SetExamTitle()
        {
            switch (ExamArgs.ExamMode.ToUpper())
            {
                case "CHN":
                    this.Text = "中文輸入離線評分";
                    break;
                case "JPN":
                    this.Text = "日文輸入離線評分";
                    break;
                case "ENG":
                    this.Text = "英文輸入離線評分";
                    break;
                case "NUM":
                    this.Text = "數字輸入離線評分";
                    break;
            }
            CommonFunction.WriteLogFile(this.Text);
        }

        /// <summary>
        /// Names the mode's scoring executable; StartScore prefixes the application base directory.
        /// An unknown mode gives an empty name, so the path is just the base directory.
        /// </summary>
        private string GetScoreExeFileName()
        {
            string scoreExeFileName = string.Empty;
            switch (ExamArgs.ExamMode.ToUpper())
            {
                case "CHN":
                    scoreExeFileName = "ChnToScore.exe";
                    break;
                case "JPN":
                    scoreExeFileName = "JpnToScore.exe";
                    break;
                case "ENG":
                    scoreExeFileName = "EngToScore.exe";
                    break;
                case "NUM":
                    scoreExeFileName = "NumToScore.exe";
                    break;
            }
            return scoreExeFileName;
        }

        /// <summary>
        /// Ends the whole application, not just this form.
        /// </summary>
        private void btn_exit_Click(object sender, EventArgs e)
        {
            CommonFunction.WriteLogFile("結束程式");
            Application.Exit();
        }

        /// <summary>
        /// Group scoring runs StartScore in mode 3 for test 1 and then for test 2. TestNo must be
        /// set before each call because both the answer path and the report step read it. The
        /// completion lines are logged even when StartScore found no answer file or caught an
        /// error, since it returns normally in both cases.
        /// </summary>
        private void btn_scoreAll_Click(object sender, EventArgs e)
        {
            CommonFunction.WriteLogFile("開始團體評分");
            // Empty labels mean Load or the drive handler found no .reg data on the chosen drive.
            if (lb_indexSeatNo.Text != "" && lb_examPaperNo.Text != "")
            {
                ExamArgs.TestNo = "1";
                StartScore(3);
                CommonFunction.WriteLogFile("...測驗一評分完成");

                ExamArgs.TestNo = "2";
                StartScore(3);
                CommonFunction.WriteLogFile("...測驗二評分完成");
            }
            else
            {
                lb_message.Text = "沒有場次座號及試卷編號無法評分！";
                CommonFunction.WriteLogFile(lb_message.Text);
            }
        }

        /// <summary>
        /// Scores test 1 alone. The answer file is checked here for logging, and StartScore(1)
        /// checks it again.
        /// </summary>
        private void btn_score1_Click(object sender, EventArgs e)
        {
            if (lb_indexSeatNo.Text != "" && lb_examPaperNo.Text != "")
            {
                ExamArgs.TestNo = "1";
                // With mode CHN and TestNo 1, the path is C:\Ans.csf\CTEST-1: the first letter of
                // the mode, then TEST-, then the test number.
                if (File.Exists(ExamArgs.BackupSaveExamFilePath + ExamArgs.ExamMode.Substring(0, 1) + "TEST-" + ExamArgs.TestNo))
                {
                    StartScore(1);

                }
                else
                {
                    CommonFunction.WriteLogFile(ExamArgs.BackupSaveExamFilePath + ExamArgs.ExamMode.Substring(0, 1) + "TEST-" + ExamArgs.TestNo + "檔案不存在！");
                    MessageBox.Show("作答檔案不存在！請確認" + ExamArgs.BackupSaveExamFilePath + ExamArgs.ExamMode.Substring(0, 1) + "TEST-" + ExamArgs.TestNo + "檔案是否存在！", "info", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
            }
            else
            {
                lb_message.Text = "沒有場次座號及試卷編號無法評分！";
                CommonFunction.WriteLogFile(lb_message.Text);
            }
        }
        
        /// <summary>
        /// Scoretype 1 scores the current test and shows its result. Type 2 rescores test 1 when
        /// its file exists, then test 2, and finishes with the offline score and confirmation. Type
        /// 3 is one step of the group pass, and the report is written after test 2. Any exception
        /// from these calls is caught and shown as a message.
        /// </summary>
        private void StartScore(int scoretype)
        {
            try
            {
                // Checks the answer file for the current TestNo; for scoretype 2, that is TEST-2.
                if (File.Exists(ExamArgs.BackupSaveExamFilePath + ExamArgs.ExamMode.Substring(0, 1) + "TEST-" + ExamArgs.TestNo))
                {
                    switch (scoretype)
                    {


                        case 1:
                            CommonFunction.StartScore(AppDomain.CurrentDomain.BaseDirectory+GetScoreExeFileName());
                            CommonFunction.WriteLogFile("...測驗一評分完成");
                            MessageBox.Show("測驗一評分完成！");
                            ShowScoreResult();
                            break;
                        case 2:
                            // Test 1 is scored first only if its file exists. TestNo is then set
                            // back to 2, so the later calls work on test 2.
                            if (File.Exists(ExamArgs.BackupSaveExamFilePath + ExamArgs.ExamMode.Substring(0, 1) + "TEST-1"))
                            {
                                ExamArgs.TestNo = "1";
                                CommonFunction.StartScore(AppDomain.CurrentDomain.BaseDirectory + GetScoreExeFileName());
                            }
                            ExamArgs.TestNo = "2";
                            CommonFunction.StartScore(AppDomain.CurrentDomain.BaseDirectory + GetScoreExeFileName());
                            CommonFunction.WriteLogFile("...測驗二評分完成");
                            MessageBox.Show("測驗二評分完成！");
                                ShowScoreResult();
                                // The confirmation here passes false and this form's Owner, while
                                // the group pass passes true and this form.
                                CommonFunction.GetOfflineScore();
                                CommonFunction.ShowConfirmScoreResult(false, this.Owner);
                            break;
                        case 3:
                            CommonFunction.StartScore(AppDomain.CurrentDomain.BaseDirectory + GetScoreExeFileName());
                            // The report is written only after the test 2 run, to the mode name
                            // plus SCR.RPT in the answer folder, e.g. CHNSCR.RPT.
                            if (ExamArgs.TestNo == "2")
                            {
                                //産生整體評分結果
                                CommonFunction.WriteRptFile(ExamArgs.BackupSaveExamFilePath + ExamArgs.ExamMode + "SCR.RPT");
                                CommonFunction.ShowConfirmScoreResult(true,this);
                            }
                            break;
                    }
                }
                else
                {
                    // Once the warning is confirmed, the button matching the scoretype is enabled
                    // again.
                    DialogResult Dr = MessageBox.Show("作答檔案不存在！請確認" + ExamArgs.BackupSaveExamFilePath + ExamArgs.ExamMode.Substring(0, 1) + "TEST-" + ExamArgs.TestNo + "檔案是否存在！", "info", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    if (Dr == DialogResult.OK)
                    {
                        switch (scoretype)
                        {
                            case 1:
                                btn_score1.Enabled = true;
                                break;
                            case 2:
                                btn_score2.Enabled = true;
                                break;
                            case 3:
                                btn_scoreAll.Enabled = true;
                                break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("評分程式發生錯誤！\r\n" + ex.Message, "Error");
            }
        }

        /// <summary>
        /// Opens the mode's result form without blocking, owned by this form, so the call returns
        /// at once. Unknown modes open nothing.
        /// </summary>
        private void ShowScoreResult()
        {
                switch (ExamArgs.ExamMode.ToUpper())
                {
                    case "CHN":
                        CHN.CHN_ScoreResult scoreResult = new CHN.CHN_ScoreResult();
                        scoreResult.Owner = this;
                        scoreResult.Show();
                        break;
                    case "JPN":
                        JPN.JPN_ScoreResult jscoreResult = new JPN.JPN_ScoreResult();
                        jscoreResult.Owner = this;
                        jscoreResult.Show();
                        break;
                    case "ENG":
                        ENG.ENG_ScoreResult escoreResult = new ENG.ENG_ScoreResult();
                        escoreResult.Owner = this;
                        escoreResult.Show();
                        break;
                    case "NUM":
                        NUM.NUM_ScoreResult nscoreResult = new NUM.NUM_ScoreResult();
                        nscoreResult.Owner = this;
                        nscoreResult.Show();
                        break;
                }

        }

        /// <summary>
        /// Needs both answer files. A missing TEST-1 only shows a warning and still goes on to
        /// StartScore(2), which then skips the test 1 run. A missing TEST-2 stops here.
        /// </summary>
        private void btn_score2_Click(object sender, EventArgs e)
        {
            if (lb_indexSeatNo.Text != "" && lb_examPaperNo.Text != "")
            {
                if (!File.Exists(ExamArgs.BackupSaveExamFilePath + ExamArgs.ExamMode.Substring(0, 1) + "TEST-1"))
                {
                    MessageBox.Show("作答檔案不存在！請確認" + ExamArgs.BackupSaveExamFilePath + ExamArgs.ExamMode.Substring(0, 1) + "TEST-1 檔案是否存在！", "info", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
                else
                    if (!File.Exists(ExamArgs.BackupSaveExamFilePath + ExamArgs.ExamMode.Substring(0, 1) + "TEST-2"))
                {
                    MessageBox.Show("作答檔案不存在！請確認" + ExamArgs.BackupSaveExamFilePath + ExamArgs.ExamMode.Substring(0, 1) + "TEST-2 檔案是否存在！", "info", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }
                ExamArgs.TestNo = "2";
                StartScore(2);
            }
            else
            {
                lb_message.Text = "沒有場次座號及試卷編號無法評分！";
            }
        }

        /// <summary>
        /// Repeats the Load lookup for the chosen drive, but also checks that the drive is ready.
        /// On every failure it clears the labels, so the score buttons refuse to run. Unlike Load,
        /// it does not check for the .LIB paper. Any exception, including a missing or short .ini
        /// line, is caught and shown.
        /// </summary>
        private void cbo_saveDisklist_SelectedIndexChanged(object sender, EventArgs e)
        {
            ComboBox cbo = sender as ComboBox;
            try
            {
                if (cbo.Text != "")
                {
                    DriveInfo driveInfo = new DriveInfo(cbo.Text);

                    // IsReady is false for a drive with no usable media, such as an empty
                    // removable slot.
                    if (driveInfo.IsReady)
                    {
                        if (Directory.Exists(driveInfo.Name))
                        {
                            ExamArgs.BackupSaveExamFilePath = driveInfo.Name + "Ans.csf\\";
                            lab_SaveDir.Text = ExamArgs.BackupSaveExamFilePath;
                            if (File.Exists(ExamArgs.BackupSaveExamFilePath + regFileName))
                            {
                                StreamReader reader = new StreamReader(ExamArgs.BackupSaveExamFilePath +regFileName);
                                lb_indexSeatNo.Text = reader.ReadLine();
                                lb_examPaperNo.Text = reader.ReadLine();
                                reader.Close();
                                // Same split as in Load: the first two characters go to ExamIndex
                                // and the next two to SeatNo. A short line throws and lands in the
                                // catch below.
                                ExamArgs.ExamIndex = lb_indexSeatNo.Text.Substring(0, 2);
                                ExamArgs.SeatNo = lb_indexSeatNo.Text.Substring(2, 2);
                                ExamArgs.ExamPaperNo = lb_examPaperNo.Text;

                                //設定作答時間
                                StreamReader StrWord = null;
                                string line = string.Empty;
                                switch (ExamArgs.ExamMode.ToUpper())
                                {
                                    case "CHN":
                                        StrWord = new StreamReader(ExamArgs.ExamPaperLibPath + ExamArgs.ExamPaperNo + ".ini", Encoding.GetEncoding("big5"));
                                        line = StrWord.ReadLine();
                                        StrWord.Close();
                                        ExamArgs.ExamUseTime = (Convert.ToInt32(line.Substring(10, 2)) * 60).ToString();
                                        break;
                                    case "JPN":
                                        line = JpnIniLibDecrypt.GetIniData(ExamArgs.ExamPaperLibPath + ExamArgs.ExamPaperNo + ".ini");
                                        ExamArgs.ExamUseTime = (Convert.ToInt32(line.Substring(11, 2)) * 60).ToString();
                                        break;
                                    case "NUM":
                                    case "ENG":
                                        StrWord = new StreamReader(ExamArgs.ExamPaperLibPath + ExamArgs.ExamPaperNo + ".ini", Encoding.GetEncoding("big5"));
                                        line = StrWord.ReadLine();
                                        StrWord.Close();
                                        line = EncryptDecrypt.EnDecrypt.Decrypt(line);
                                        ExamArgs.ExamUseTime = (Convert.ToInt32(line.Substring(2, 2)) * 60).ToString();
                                        break;
                                }
                                // Restores the prompt that an earlier failure may have replaced.
                                lb_message.Text = "請按下列按鈕進行評分";
                            }
                            else
                            {
                                lb_message.Text = "找不到作答試卷設定檔！(reg)";
                                lb_indexSeatNo.Text = "";
                                lb_examPaperNo.Text = "";
                            }
                        }
                        else
                        {
                            // When a ready drive's root is missing, the root is created and the
                            // folder path is set, but the labels keep their previous values.
                            Directory.CreateDirectory(driveInfo.Name);
                            ExamArgs.BackupSaveExamFilePath = driveInfo.Name + "Ans.csf\\";
                            lab_SaveDir.Text = ExamArgs.BackupSaveExamFilePath;
                        }
                    }
                    else
                    {
                        // Clearing the labels stops scoring against data read from a different
                        // drive.
                        lb_message.Text = "此磁碟機尚未準備就緒！";
                        lb_indexSeatNo.Text = "";
                        lb_examPaperNo.Text = "";
                    }
                }
                else
                {
                    lb_message.Text = "請選擇正確的作答檔存放磁碟機！";
                    lb_indexSeatNo.Text = "";
                    lb_examPaperNo.Text = "";
                }
            }
            catch (Exception ex)
            {
                // Clearing both labels makes the score buttons refuse to run until a usable drive
                // is chosen.
                MessageBox.Show("無法使用此磁碟機！" + ex.Message, "error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                lb_indexSeatNo.Text = "";
                lb_examPaperNo.Text = "";
                return;
            }
        }
    }
}
