/*
 * Registers the signed-in student in the Personal_Student table, lets the user pick a drive
 * holding the exam papers and a drive for answer backups, and starts test one and then test two of
 * a typing exam. All state is shared through static ExamArgs fields: the library path, paper
 * number, backup and save folders, test time and test number set here are read by the other
 * handlers and by the exam forms. Load fills the drive and paper lists, and a valid paper number
 * leads to checkExamLibIniFile and checkSaveDisk, which enable the test-one button. A per-mode
 * "Test.reg" file in the backup folder, together with "TEST-1" and "TEST-2" files, decides whether
 * test one starts fresh or is only rescored before test two.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Data.OleDb;

using KeyinWindow.Model;
using KeyinWindow.CommonForm;
using EncryptDecrypt;
using KeyinWindow.JPN.Model;

namespace KeyinWindow.CommonForm
{
    public partial class BasicDataInput : KeyinWindow.CommonForm.BaseForm
    {
        public BasicDataInput()
        {
            InitializeComponent();
        }
        /// <summary>
        /// Runs once when the form opens. It finds or creates the student's database row, fills the
        /// read-only fields, builds the session-and-seat number, lists the drives and sets the
        /// backup and save folders. The steps run in this order because later steps read ExamArgs
        /// values set by earlier ones.
        /// </summary>
        private void BasicDataInput_Load(object sender, EventArgs e)
        {
            OleDbConnection conn = new OleDbConnection(ExamArgs.dbconbuilder.ConnectionString);

            // OLE DB binds parameters by position, not by name, so Id, StuName and ClassNum must
            // be added in the same order as their placeholders.
            OleDbCommand cmd = new OleDbCommand();
            cmd.Connection = conn;
            conn.Open();
            cmd.CommandText = "SELECT * FROM Personal_Student WHERE Id=@Id AND StuName=@StuName AND ClassNum=@ClassNum";
            cmd.Parameters.Add("@Id", OleDbType.VarChar, 18).Value = KeyinWindow.Model.ExamArgs.UserID;
            cmd.Parameters.Add("@StuName", OleDbType.VarChar, 20).Value = KeyinWindow.Model.ExamArgs.UserName;
            cmd.Parameters.Add("@ClassNum", OleDbType.Integer).Value = KeyinWindow.Model.ExamArgs.SeatNo;

            OleDbDataAdapter da = new OleDbDataAdapter(cmd);
            DataTable dt = new DataTable();
            da.Fill(dt);
            // No matching row: insert one marked as the current user, then run the select again so
            // dt holds the new row for the display fields below.
            if (dt.Rows.Count == 0)
            {
                // The insert binds the three parameters already on cmd, in their original order:
                // Id, name, seat.
                cmd.CommandText = "Insert Into Personal_Student(Id,StuName,ClassNum,CurrentUser)"
                    + "values(@id,@username,@seatno,true)";
                cmd.Parameters.Add("@ClassNum", OleDbType.VarChar, 3).Value = KeyinWindow.Model.ExamArgs.SeatNo;
                cmd.Parameters.Add("@CurrentUser", OleDbType.Boolean).Value = true;
                cmd.ExecuteNonQuery();
                dt.Clear();

                cmd.CommandText = "SELECT * FROM Personal_Student WHERE Id=@Id AND StuName=@StuName AND ClassNum=@ClassNum";
                da = new OleDbDataAdapter(cmd);
                da.Fill(dt);
            }
            else
            {
                // An existing row is only flagged as the current user. Its other columns are left
                // unchanged.
                cmd.CommandText = "update personal_Student set CurrentUser=true " +
                                "WHERE Id=@Id AND StuName=@StuName AND ClassNum=@ClassNum";
                cmd.ExecuteNonQuery();
            }
            conn.Close();
            
            //Version.iniからバージョンを取得しCSFの名称決める
            var sr = new System.IO.StreamReader(AppDomain.CurrentDomain.BaseDirectory + "Version.ini");
            // Version.ini is split on CRLF only, so a file with bare LF line endings gives a
            // single line.
            string[] vernum = sr.ReadToEnd().Split(new string[] { "\r\n" }, StringSplitOptions.None);
            sr.Close();
            // Takes the four characters after "=" on the second line of Version.ini, so a line
            // "Ver=1234" yields "1234" and a name of "Keyin1234.belvifen". Fewer than two lines,
            // no "=" or fewer than four characters after it throws here.
            vernum[1] = vernum[1].Substring(vernum[1].IndexOf("=") + 1, 4);
            string CSFname = "Keyin"+ vernum[1] +".belvifen";
            
            //ユーザ情報
            txt_examMode.Text = ExamArgs.ExamMode;
            // The department set here is the fallback. It is replaced by the row's ClassName
            // whenever a row was found.
            txt_department.Text = ExamArgs.Department;
            // For any user ID other than "A234567890", the name, seat, class and ID shown come
            // from the database row. For that one ID they are copied straight from ExamArgs.
            if (KeyinWindow.Model.ExamArgs.UserID != "A234567890")
            {
                if (dt.Rows.Count > 0)
                {
                    txt_userName.Text = dt.Rows[0]["StuName"].ToString();
                    txt_seatNo.Text = dt.Rows[0]["ClassNum"].ToString();
                    // An empty class name is shown as "BELVIFEN".
                    txt_department.Text = dt.Rows[0]["ClassName"].ToString() == "" ? "BELVIFEN" : dt.Rows[0]["ClassName"].ToString();
                    txt_userID.Text = dt.Rows[0]["Id"].ToString();

                }
            }
            else
            {
                txt_userID.Text = KeyinWindow.Model.ExamArgs.UserID;
                txt_userName.Text = KeyinWindow.Model.ExamArgs.UserName;
                txt_seatNo.Text = KeyinWindow.Model.ExamArgs.SeatNo;
            }

            // Sets the window title for the four known modes. Any other mode keeps the title set
            // in the designer.
            switch (ExamArgs.ExamMode.ToUpper())
            { 
                case "CHN":
                    this.Text = "中文輸入技能認證";
                    break;

                case "JPN":
                    this.Text = "日文輸入技能認證";
                    break;

                case "ENG":
                    this.Text = "英文輸入技能認證";
                    break;

                case "NUM":
                    this.Text = "數字輸入技能認證";
                    break;
                default:
                    break;
            }

            #region 取場次座號

            // The register file name is the first letter of the mode plus "Test.reg", for example
            // "CTest.reg" for CHN. It is looked up under whatever BackupSaveExamFilePath held
            // before this method sets it further down.
            if (File.Exists(ExamArgs.BackupSaveExamFilePath + ExamArgs.ExamMode.Substring(0, 1) + "Test.reg"))
            {
                StreamReader sr1 = new StreamReader(ExamArgs.BackupSaveExamFilePath + ExamArgs.ExamMode.Substring(0, 1) + "Test.reg");
                string[] fs1 = sr1.ReadToEnd().Split('\n');
                // Keeps the session digits from the saved register and appends the two-digit seat.
                // A first line "0312" with seat "7" gives "0307". A non-numeric seat text makes
                // Convert.ToInt32 throw.
                txt_indexSeatNo.Text = fs1[0].Substring(0, 2) + string.Format("{0:D2}", Convert.ToInt32(txt_seatNo.Text));
                sr1.Close();
            }
            else
                txt_indexSeatNo.Text = "01" + string.Format("{0:D2}", Convert.ToInt32(txt_seatNo.Text));
            #endregion

            // The paper library must point at the program's LIB folder before the list is filled.
            // SetExamPaperNoList closes the form if no paper file is found there.
            ExamArgs.ExamPaperLibPath = AppDomain.CurrentDomain.BaseDirectory + @"LIB\";           
            SetExamPaperNoList();

            // Only fixed, network and removable drives are listed. They are added to both combo
            // boxes in the same order, so tempint is a valid index in each.
            System.IO.DriveInfo[] drive = System.IO.DriveInfo.GetDrives();

            string sProgDrive = AppDomain.CurrentDomain.BaseDirectory.Substring(0, 1);
            int tempint = 0;
            
            for (int i = 0; i < drive.Length; i++)
            {                
                if (drive[i].DriveType == System.IO.DriveType.Fixed ||
                    drive[i].DriveType == System.IO.DriveType.Network ||
                    drive[i].DriveType == System.IO.DriveType.Removable)
                {
                    cbo_libdisklist.Items.Add(drive[i].Name);
                    cbo_saveDisklist.Items.Add(drive[i].Name);
                    // Compares only the drive letter with the program's drive letter. Setting
                    // SelectedIndex here also raises the combo boxes' change handlers.
                    if (drive[i].Name.Substring(0,1) == sProgDrive)
                    {
                        cbo_libdisklist.SelectedIndex = tempint;
                        cbo_saveDisklist.SelectedIndex = tempint;
                    }
                    tempint += 1;
                }                
            }
            // The drive name has the form "C:\", so the backup folder becomes "C:\Ans.belvifen\".
            // If no drive matched, Text is empty and the path is just "Ans.belvifen\".
            ExamArgs.BackupSaveExamFilePath = cbo_saveDisklist.Text + @"Ans.belvifen\";
            lab_SaveDir.Text = ExamArgs.BackupSaveExamFilePath;
            // Answer files for the current run go to "ExamScr" under the program folder, which is
            // created if missing.
            ExamArgs.SaveExamFilePath = AppDomain.CurrentDomain.BaseDirectory + @"ExamScr\";
            if (!Directory.Exists(ExamArgs.SaveExamFilePath))
            {
                Directory.CreateDirectory(ExamArgs.SaveExamFilePath);
            }
        }
        #region 離開

        /// <summary>
        /// Writes a log line and ends the whole application, not just this form.
        /// </summary>
        private void btn_Exit_Click(object sender, EventArgs e)
        {
            CommonFunction.WriteLogFile("結束程式");
            Application.Exit();
        }
        #endregion
        #region 取得試題
        /// <summary>
        /// 取得試題
        /// </summary>
        private void SetExamPaperNoList()
        {
            // Clears the typed paper number before the list is rebuilt, so a stale number is not
            // kept against a new library.
            cbo_examPaperNolist.Text = "";
            // Matches files named mode, dash, anything, ".LIB", for example "CHN-0123.LIB" for the
            // CHN mode.
            string[] sexampaperfile = Directory.GetFiles(KeyinWindow.Model.ExamArgs.ExamPaperLibPath, KeyinWindow.Model.ExamArgs.ExamMode + "-*" + ".LIB");
            if (sexampaperfile.Length <= 0)
            {
                // An empty library shows an error and closes this form.
                MessageBox.Show("系統發生錯誤，找不到試卷檔！", "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                this.Close();
                return;
            }
            cbo_examPaperNolist.Items.Clear();
            // Sorts the paths so the paper numbers appear in file-name order.
            Array.Sort(sexampaperfile);
            foreach (string sexamfilename in sexampaperfile)
            {
                // Takes the four characters after the three-letter mode and the dash.
                // "CHN-0123.LIB" gives "0123". A file name shorter than eight characters throws.
                cbo_examPaperNolist.Items.Add(Path.GetFileName(sexamfilename).Substring(4, 4));
            }
        }
        #endregion
        #region 讀取LIB檔Ini
        /// <summary>
        /// Reads the test length in minutes from "&lt;ExamPaperNo&gt;.ini" in the library folder,
        /// for example "CHN-0123.ini". It then rechecks the backup drive and stores the length in
        /// seconds in ExamArgs.ExamTime.
        /// </summary>
        private void checkExamLibIniFile()
        {            
            if (File.Exists(ExamArgs.ExamPaperLibPath + KeyinWindow.Model.ExamArgs.ExamPaperNo + ".ini"))
            {
                StreamReader sr = null;
                string sEncode = string.Empty;
                switch (ExamArgs.ExamMode.ToUpper())
                {
                    // CHN: the first line is read as Big5 text, and its characters 10 and 11 hold
                    // the minutes. "40" there shows 40 and gives an ExamTime of "2400".
                    case "CHN":
                        sr = new StreamReader(ExamArgs.ExamPaperLibPath + KeyinWindow.Model.ExamArgs.ExamPaperNo + ".ini", Encoding.GetEncoding("big5"));
                        sEncode = sr.ReadLine();
                        sr.Close();
                        this.txt_TestTime.Text = Convert.ToInt32(sEncode.Substring(10, 2)).ToString();
                        break;

                    case "JPN":
                        // JPN: the decoded ini text is supplied by JpnIniLibDecrypt, and the
                        // minutes sit at characters 11 and 12.
                        sEncode = JPN.Model.JpnIniLibDecrypt.GetIniData(ExamArgs.ExamPaperLibPath + KeyinWindow.Model.ExamArgs.ExamPaperNo + ".ini");
                        this.txt_TestTime.Text = Convert.ToInt32(sEncode.Substring(11, 2)).ToString();
                        break;

                    case "NUM":
                    case "ENG":
                        sr = new StreamReader(ExamArgs.ExamPaperLibPath + KeyinWindow.Model.ExamArgs.ExamPaperNo + ".ini", Encoding.GetEncoding("big5"));
                        sEncode = sr.ReadLine();
                        sr.Close();
                        // NUM and ENG: the first line is decrypted with EnDecrypt.Decrypt, and the
                        // minutes sit at characters 2 and 3 of the result.
                        sEncode = EncryptDecrypt.EnDecrypt.Decrypt(sEncode);
                        this.txt_TestTime.Text = Convert.ToInt32(sEncode.Substring(2, 2)).ToString();
                        break;
                    default:
                        break;
                }
                // checkSaveDisk enables test one only when txt_TestTime is filled, so it must run
                // after the minutes are set.
                checkSaveDisk(cbo_saveDisklist.Text);
                ExamArgs.ExamTime = (Convert.ToInt32(this.txt_TestTime.Text) * 60).ToString();
            }
            else
            {
                // Without the ini there is no test time, so the time is cleared and test one stays
                // disabled. ExamArgs.ExamPaperNo keeps the value set by the caller.
                MessageBox.Show("找不到試卷所需的ini檔！");
                this.txt_TestTime.Text = string.Empty;
                this.Btn_Test1.Enabled = false;                                
            }
        }
        #endregion
        #region 试题路径变化
        /// <summary>
        /// Switches the paper library when another drive is chosen. Test one is disabled first and
        /// is re-enabled only after a paper is validated again.
        /// </summary>
        private void cbo_libdisklist_SelectedIndexChanged(object sender, EventArgs e)
        {
            ComboBox cbo = sender as System.Windows.Forms.ComboBox;
            string sProgDrive = AppDomain.CurrentDomain.BaseDirectory.Substring(0, 1);
            DriveInfo dinfo = new DriveInfo(cbo.Text.Substring(0, 1));

            #region 驱动器判断(CD, 可移动, 正常)
            Btn_Test1.Enabled = false;
            
            try
            {
                // IsReady is false for a drive with no medium, such as an empty removable slot.
                if (dinfo.IsReady) //不为CD,可移动硬盘且正常
                {
                    if (dinfo.Name.Substring(0, 1) != sProgDrive)
                    {
                        // On any drive except the program's own, papers must sit under
                        // "<drive><mode>GRP.BELVIFEN\LIB\", for example "D:\CHNGRP.BELVIFEN\LIB\".
                        if (Directory.Exists(cbo.Text + KeyinWindow.Model.ExamArgs.ExamMode + "GRP.BELVIFEN\\" + @"LIB\"))
                        {
                            KeyinWindow.Model.ExamArgs.ExamPaperLibPath = cbo.Text + KeyinWindow.Model.ExamArgs.ExamMode + "GRP.BELVIFEN\\" + @"LIB\";
                            SetExamPaperNoList();
                            txt_message.Text = "請選擇試卷！";
                        }
                        else
                        {
                            ClearExamPaperNoAndTestTimeAndTest1Btn();
                            txt_message.Text = "找不到試題目錄！請確認試卷 LIB 檔存放於所選磁碟機的" + Environment.NewLine + "「"
                                               + KeyinWindow.Model.ExamArgs.ExamMode + "GRP.BELVIFEN\\LIB\\」目錄下";
                        }
                    }
                    else if (dinfo.Name.Substring(0, 1) == sProgDrive)
                    {
                        // On the program's own drive, the library is always the LIB folder next to
                        // the program, not a GRP.BELVIFEN folder.
                        ExamArgs.ExamPaperLibPath = AppDomain.CurrentDomain.BaseDirectory + @"LIB\";
                        SetExamPaperNoList();
                        txt_message.Text = "請選擇試卷！";
                    }                    
                }
                else
                {
                    // For a drive that is not ready, the paper selection, library path and test
                    // time are all dropped.
                    ClearExamPaperNoAndTestTimeAndTest1Btn();
                    txt_message.Text = "此磁碟機尚未準備就緒！";
                    this.cbo_examPaperNolist.Items.Clear();
                }
            }
            catch (Exception ex)
            {
                // Any error while probing the drive or listing papers is shown only as a generic
                // message, and the paper state is cleared.
                ClearExamPaperNoAndTestTimeAndTest1Btn();
                txt_message.Text = "無法使用此磁碟機！";
                this.cbo_examPaperNolist.Items.Clear();
            }
            #endregion
        }

        /// <summary>
        /// 清除窗体上的试卷编号、试卷的测验时间、测验一按钮的值
        /// </summary>
        private void ClearExamPaperNoAndTestTimeAndTest1Btn()
        {
            // Resets the two shared ExamArgs values together with the controls, so no earlier
            // paper or library survives a failed drive change.
            ExamArgs.ExamPaperNo = "";
            ExamArgs.ExamPaperLibPath = "";
            this.cbo_examPaperNolist.Items.Clear();
            this.cbo_examPaperNolist.Text = "";
            this.txt_TestTime.Text = "";
            this.Btn_Test1.Enabled = false;
            this.cbo_examPaperNolist.Items.Clear();
        }
        #endregion
        #region 试题编号变化
        /// <summary>
        /// Handles both typing and picking in the paper combo box. Test one is enabled only when
        /// the text is exactly four digits and the matching .LIB file exists. checkExamLibIniFile
        /// can then disable it again.
        /// </summary>
        private void cbo_examPaperNolist_ProcessText(object sender, EventArgs e)
        {
            try
            {
                System.Windows.Forms.ComboBox c = sender as System.Windows.Forms.ComboBox;
                if (string.IsNullOrEmpty(c.Text.Trim()))
                {
                    this.txt_TestTime.Text = string.Empty;                    
                    this.Btn_Test1.Enabled = false;
                }
                else
                {
                    int i;
                    // MaxLength is 4, so this check together with the parse accepts only a
                    // four-character number.
                    if (c.Text.Trim().Length < 4 || !int.TryParse(c.Text.Trim(), out i))
                    {
                        this.txt_TestTime.Text = string.Empty;
                        ExamArgs.ExamPaperNo = string.Empty;
                        this.Btn_Test1.Enabled = false;
                        txt_message.Text = "不正確的試卷編號！";
                    }
                    else
                    {
                        // The mode text and the four digits make up the file name, so "CHN" and
                        // "0123" give "CHN-0123.LIB".
                        string sExamPaperPath = ExamArgs.ExamPaperLibPath + this.txt_examMode.Text + "-" + c.Text.Trim() + ".LIB";
                        if (File.Exists(sExamPaperPath))
                        {
                            // ExamPaperNo is stored as mode, dash and number, for example
                            // "CHN-0123". checkExamLibIniFile and the register file use this form.
                            ExamArgs.ExamPaperNo = this.txt_examMode.Text + "-" + c.Text.Trim();
                            this.Btn_Test1.Enabled = true;
                            checkExamLibIniFile();
                        }
                        else
                        {
                            txt_message.Text = "試卷不存在！";
                            ExamArgs.ExamPaperNo = string.Empty;
                            this.txt_TestTime.Text = string.Empty;
                            this.Btn_Test1.Enabled = false;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // On any error the paper is treated as invalid.
                this.txt_TestTime.Text = string.Empty;
                ExamArgs.ExamPaperNo = string.Empty;
                this.Btn_Test1.Enabled = false;
            }
        }
        #endregion
        #region 輸入限制
        /// <summary>
        /// Blocks every non-digit key, including control keys such as Ctrl+V. Backspace (0x8) is
        /// then allowed through again.
        /// </summary>
        private void cbo_examPaperNolist_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (!Char.IsDigit(e.KeyChar))
            {
                e.Handled = true;
            }
            if (e.KeyChar == 0x8)
            {
                e.Handled = false;
            }
        }
        #endregion
        #region 輸出路徑變化
        private void cbo_saveDisklist_SelectionChangeCommitted(object sender, EventArgs e)
        {
            ComboBox cbo = sender as System.Windows.Forms.ComboBox;
            // Both the commit and text-change events route to checkSaveDisk. Only this path trims
            // the text.
            checkSaveDisk(cbo.Text.Trim());
        }
        private void cbo_saveDisklist_TextChanged(object sender, EventArgs e)
        {
            ComboBox cbo = sender as System.Windows.Forms.ComboBox;
            checkSaveDisk(cbo.Text);
        }
        /// <summary>
        /// Checks the chosen backup drive, sets ExamArgs.BackupSaveExamFilePath to
        /// "&lt;drive&gt;Ans.belvifen\", and enables test one only if a test time is already known.
        /// Any error disables test one and clears the shown folder.
        /// </summary>
        private void checkSaveDisk(string path)
        {
            try
            {
                if (string.IsNullOrEmpty(path.Trim()))
                {
                    txt_message.Text = "磁碟機不可輸入空值！";
                    Btn_Test1.Enabled = false;
                    lab_SaveDir.Text = @"";
                    return;
                }
                // DriveInfo accepts a bare letter, "D:" or "D:\". Any other text throws and is
                // caught below.
                DriveInfo dinfo = new DriveInfo(path);
                if (!dinfo.IsReady)
                {
                    txt_message.Text = "此磁碟機尚未準備就緒！";
                    Btn_Test1.Enabled = false;
                    lab_SaveDir.Text = @"";
                    return;
                };
                // Uses dinfo.Name, so a single letter "D" still gives "D:\Ans.belvifen\".
                ExamArgs.BackupSaveExamFilePath = dinfo.Name + @"Ans.belvifen\";
                lab_SaveDir.Text = ExamArgs.BackupSaveExamFilePath;
                if (!string.IsNullOrEmpty(this.txt_TestTime.Text))
                {
                    Btn_Test1.Enabled = true;
                    txt_message.Text = "點按下列按鈕進行測驗！";
                    // A typed single letter such as "D" is rewritten to "D:\". That raises
                    // TextChanged and runs this method again with "D:\", which is not rewritten a
                    // second time.
                    if (path.Length == 1 && path != dinfo.Name)
                    {
                        this.cbo_saveDisklist.Text = path + @":\";
                    }
                }
                else
                {
                    if (path.Length == 1 && path != dinfo.Name)
                    {
                        this.cbo_saveDisklist.Text = path + @":\";
                    }
                    // Without a test time, no paper is validated yet, so the paper list is
                    // reloaded from the current library path and the user is asked to pick one.
                    SetExamPaperNoList();
                    Btn_Test1.Enabled = false;
                    txt_message.Text = "請選擇試卷！";
                }
            }
            catch (Exception ex)
            {
                txt_message.Text = "無法使用此磁碟機！";
                Btn_Test1.Enabled = false;
                cbo_examPaperNolist.Items.Clear();
                lab_SaveDir.Text = @"";
            }
        }
        #endregion

        #region 測驗一
        /// <summary>
        /// Starts test one after checking the four-digit session-and-seat number. It saves the seat
        /// to the database, uses the register file to decide between rescoring a finished test one
        /// and starting fresh, confirms the exam rules, writes a new register file and opens the
        /// exam form.
        /// </summary>
        private void Btn_Test1_Click(object sender, EventArgs e)
        {
            string sIndex_and_seatno = txt_indexSeatNo.Text.Trim();
            if (string.IsNullOrEmpty(sIndex_and_seatno))
            {
                MessageBox.Show("請輸入場次座號！", "error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return;
            }
            int iIndex_Seatno;
            if (!int.TryParse(sIndex_and_seatno, out iIndex_Seatno))
            {
                MessageBox.Show("場次座號請輸入數字(正整數)！", "error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return;
            }
            if (sIndex_and_seatno.Length != 4)
            {
                MessageBox.Show("請輸入4個數字(正整數)！", "error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return;
            }
            // The first two digits are the session and the last two the seat, so "0307" gives
            // ExamIndex "03" and SeatNo "07".
            ExamArgs.ExamIndex = sIndex_and_seatno.Substring(0, 2);
            ExamArgs.SeatNo = sIndex_and_seatno.Substring(2, 2);
            
            OleDbConnection conn = new OleDbConnection(ExamArgs.dbconbuilder.ConnectionString);
            
            OleDbCommand cmd = new OleDbCommand();
            cmd.Connection = conn;
            conn.Open();
            // Stores the newly entered seat on the student's row. The parameters are added in
            // placeholder order because OLE DB binds by position.
            cmd.CommandText = "update personal_Student set ClassNum=@ClassNum WHERE Id=@Id AND StuName=@StuName";
            cmd.Parameters.Add("@ClassNum", OleDbType.Integer).Value = KeyinWindow.Model.ExamArgs.SeatNo;
            cmd.Parameters.Add("@Id", OleDbType.VarChar, 18).Value = KeyinWindow.Model.ExamArgs.UserID;
            cmd.Parameters.Add("@StuName", OleDbType.VarChar, 20).Value = KeyinWindow.Model.ExamArgs.UserName;
            
            cmd.ExecuteNonQuery();
            conn.Close();

            if (!string.IsNullOrEmpty(cbo_examPaperNolist.Text.Trim()))
            {
                // Converts the minutes to seconds, so 10 gives "600". ExamUseTime starts at the
                // full length.
                ExamArgs.ExamTime = (Convert.ToInt32(this.txt_TestTime.Text) * 60).ToString();
                ExamArgs.ExamUseTime = ExamArgs.ExamTime;
                if (File.Exists(ExamArgs.BackupSaveExamFilePath + ExamArgs.ExamMode.Substring(0, 1) + "Test.reg"))
                {
                    // The register file holds the session-and-seat number on line one and the
                    // paper number, such as "CHN-0123", on line two.
                    string[] keyininfo = new string[2];
                    StreamReader sr2 = new StreamReader(ExamArgs.BackupSaveExamFilePath + ExamArgs.ExamMode.Substring(0, 1) + "Test.reg");
                    keyininfo[0] = sr2.ReadLine();
                    keyininfo[1] = sr2.ReadLine();
                    sr2.Close();
                    // The same seat and paper as the register means this attempt continues an
                    // earlier one.
                    if (sIndex_and_seatno == keyininfo[0].Trim() && keyininfo[1] == (txt_examMode.Text + "-" + cbo_examPaperNolist.Text)) //完成測驗一場次，測驗二，並且試卷編號一樣
                    {
                        bool test1exist = File.Exists(ExamArgs.BackupSaveExamFilePath + ExamArgs.ExamMode.Substring(0, 1) + "TEST-1");
                        bool test2exist = File.Exists(ExamArgs.BackupSaveExamFilePath + ExamArgs.ExamMode.Substring(0,1) + "TEST-2");
                        // Test one was finished but test two was not. Its answers are copied to
                        // the save folder and rescored with the mode's scoring program, and the
                        // results are copied back to backup. The form then moves straight to test
                        // two without running test one again.
                        if (test1exist && !test2exist)//有測驗一
                        {
                            KeyinWindow.Model.CommonFunction.WriteLogFile("測驗一已完成重新評分");
                            KeyinWindow.Model.CommonFunction.CopyScrFiles(ExamArgs.BackupSaveExamFilePath, KeyinWindow.Model.ExamArgs.SaveExamFilePath);
                            string sscore = string.Empty;
                            #region 判斷評分程式
                            switch (ExamArgs.ExamMode.ToUpper())
                            {
                                case "CHN":
                                    sscore = "ChnToScore.exe";
                                    break;

                                case "JPN":
                                    sscore = "JpnToScore.exe";
                                    break;

                                case "ENG":
                                    sscore = "EngToScore.exe";
                                    break;

                                case "NUM":
                                    sscore = "NumToScore.exe";
                                    break;
                                default:
                                    break;
                            }
                            #endregion
                            // TestNo is set before scoring so that the scoring run is treated as
                            // test one.
                            ExamArgs.TestNo = "1";
                            KeyinWindow.Model.CommonFunction.StartScore(AppDomain.CurrentDomain.BaseDirectory + sscore);

                            KeyinWindow.Model.CommonFunction.CopyScrFiles(ExamArgs.SaveExamFilePath ,ExamArgs.BackupSaveExamFilePath);
                            this.Btn_Test1.Enabled = false;
                            this.Btn_Test2.Enabled = true;
                            this.txt_indexSeatNo.Enabled = false;
                            this.cbo_examPaperNolist.Enabled = false;
                            this.cbo_libdisklist.Enabled = false;
                            this.cbo_saveDisklist.Enabled = false;
                            
                            System.Windows.Forms.MessageBox.Show("您測驗一已完成，請進行測驗二！", "info", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
                            return;
                        }
                        else if(test1exist && test2exist)
                        {
                            // Both tests exist, so the earlier result files are deleted, except
                            // names containing "ESCR". Windows file matching ignores case, so
                            // "CTest.reg" also matches "CTEST*.*", and this branch does not
                            // exclude it.
                            string[] sfiles = Directory.GetFiles(ExamArgs.BackupSaveExamFilePath, ExamArgs.ExamMode.Substring(0, 1) + "TEST*.*");
                            foreach (var item in sfiles)
                            {
                                if (!item.Contains("ESCR"))
                                File.Delete(item);
                            }
                        }
                    }
                    else
                    {
                        // A different seat or paper: earlier test files are deleted but the
                        // register and "ESCR" files are kept, and a fresh test one follows.
                        string[] sfiles = Directory.GetFiles(ExamArgs.BackupSaveExamFilePath, ExamArgs.ExamMode.Substring(0, 1) + "TEST*.*");
                        foreach (var item in sfiles)
                        {
                            if (!item.Contains(".reg") && !item.Contains("ESCR"))
                                File.Delete(item);
                        }
                    }
                }
            }
            else
            {
                MessageBox.Show("請選取或輸入正確的試卷編號！", "error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return;
            }
            // The backup folder is created just before the register file is written into it.
            try
            {
                if (!Directory.Exists(ExamArgs.BackupSaveExamFilePath))
                {
                    Directory.CreateDirectory(ExamArgs.BackupSaveExamFilePath);
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("無法在" + ExamArgs.BackupSaveExamFilePath + "自動產生Ans.csf資料夾！請改用手動建立。", "error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return;
            }
            // The rules text comes from a file named mode plus "examrule" in the program folder,
            // for example "CHNexamrule". Cancel leaves everything unchanged.
            StreamReader sr = new System.IO.StreamReader(AppDomain.CurrentDomain.BaseDirectory + KeyinWindow.Model.ExamArgs.ExamMode + "examrule");
            string sconfirmsaymessage = sr.ReadToEnd();
            sr.Close();
            DialogResult result = MessageBox.Show(sconfirmsaymessage, "注意事項", MessageBoxButtons.OKCancel, MessageBoxIcon.Information);
            if (result == DialogResult.OK)
            {
                // Overwrites the register with the current seat and paper. A later click uses
                // these two lines to spot a repeat attempt.
                StreamWriter sw = new System.IO.StreamWriter(ExamArgs.BackupSaveExamFilePath + ExamArgs.ExamMode.Substring(0, 1) + "Test.reg", false);
                sw.WriteLine(sIndex_and_seatno);
                sw.WriteLine(ExamArgs.ExamPaperNo);
                sw.Close();

                // A copy of the register also goes to the save folder, replacing any copy already
                // there.
                File.Copy(ExamArgs.BackupSaveExamFilePath + ExamArgs.ExamMode.Substring(0, 1) + "Test.reg",
                    ExamArgs.SaveExamFilePath + ExamArgs.ExamMode.Substring(0, 1) + "Test.reg", true);
                // Inputs are locked before the final prompt. Cancel unlocks them again.
                SetUserKeyinSelectUIIsEnable(false);
                ExamArgs.TestNo = "1";
                DialogResult TestcYesOrNo = MessageBox.Show("請按[Enter]鍵開始測驗一\r\n\r\n測驗時間為 " + txt_TestTime.Text + " 分鐘",
                                    "測驗開始準備試卷", MessageBoxButtons.OKCancel, MessageBoxIcon.Information);
                if (TestcYesOrNo == DialogResult.OK)
                {
                    KeyinWindow.Model.CommonFunction.WriteLogFile("開始測驗一...試卷=" + this.cbo_examPaperNolist.Text
                        + " 姓名=" + ExamArgs.UserName + " 場次座號 =" + sIndex_and_seatno
                        + " 時間=" + ExamArgs.ExamTime + "...");
                    // StartExam shows the exam form modally, so test two is enabled only after
                    // that form closes.
                    StartExam(1);
                    this.Btn_Test2.Enabled = true;
                }
                else
                {
                    SetUserKeyinSelectUIIsEnable(true);
                }
            }
        }
        #endregion
        #region 測驗二
        /// <summary>
        /// Starts test two after a confirmation. The button is disabled first so it cannot be
        /// pressed twice. ExamUseTime is reset to the full test length in seconds.
        /// </summary>
        private void Btn_Test2_Click(object sender, EventArgs e)
        {
            DialogResult TestbYesOrNo = MessageBox.Show("請按[Enter]鍵開始測驗二\r\n\r\n測驗時間為 " + txt_TestTime.Text + " 分鐘",
                                    "測驗開始準備試卷", MessageBoxButtons.OKCancel, MessageBoxIcon.Information);
            if (TestbYesOrNo == DialogResult.OK)
            {
                Btn_Test2.Enabled = false;
                ExamArgs.TestNo = "2";
                ExamArgs.ExamUseTime = ExamArgs.ExamTime;
                CommonFunction.WriteLogFile("開始測驗二...");
                StartExam(2);
            }
        }
        #endregion
        #region 開啟測驗主程式
        /// <summary>
        /// Opens the exam form for the current mode as a modal dialog owned by this form. A mode
        /// other than the four known ones opens nothing.
        /// </summary>
        private void StartExam(int index)
        {
            switch (ExamArgs.ExamMode.ToUpper())
            {
                case "CHN":
                    {                        
                        KeyinWindow.CHN.CHN_ExamForm chnexamform = new KeyinWindow.CHN.CHN_ExamForm();
                        chnexamform.Owner = this;
                        chnexamform.ShowDialog();
                        break;
                    }

                case "JPN":
                    {
                        KeyinWindow.JPN.JPN_ExamForm jpnexamform = new KeyinWindow.JPN.JPN_ExamForm();
                        jpnexamform.Owner = this;
                        jpnexamform.ShowDialog();
                        break;
                    }

                case "NUM":
                    {
                        KeyinWindow.NUM.NUM_ExamForm numexamform = new KeyinWindow.NUM.NUM_ExamForm();
                        numexamform.Owner = this;
                        numexamform.ShowDialog();
                        break;
                    }

                case "ENG":
                    {
                        KeyinWindow.ENG.ENG_ExamForm engexamform = new KeyinWindow.ENG.ENG_ExamForm();
                        engexamform.Owner = this;
                        engexamform.ShowDialog();
                        break;
                    }
                default:
                    break;
            }
        }
        #endregion

        /// <summary>
        /// Turns the drive, seat and paper inputs and the test-one button on or off together.
        /// </summary>
        private void SetUserKeyinSelectUIIsEnable(bool en)
        {
            cbo_libdisklist.Enabled = en;
            this.Btn_Test1.Enabled = en;
            txt_indexSeatNo.Enabled = en;
            cbo_examPaperNolist.Enabled = en;
            cbo_libdisklist.Enabled = en;
            cbo_saveDisklist.Enabled = en;           
        }
    }
}
