/*
 * Static helpers for the typing-exam client that move scores between an Access database, external
 * programs and forms. Most methods take session values from ExamArgs and get a connection from
 * GetDBConnection. They fill a DataTable through positional OLE DB parameters and either return
 * text or write the shared Score/Err fields. Those fields are the hand-off point:
 * SetScoreResultArgs or GetOfflineScore fills them, and UploadScore and ShowConfirmScoreResult
 * read them afterwards, while WriteRptFile does its own fill first. StartScore and UploadScore
 * launch executables with comma-joined arguments and block until those exit; UploadScore runs on a
 * BackgroundWorker started by ExecuteUploadScore.
 */
using System;
using System.Diagnostics;
using System.ComponentModel;
using System.Net;
using System.Data.OleDb;
using System.Data;
using System.Globalization;
using System.IO;
using System.Windows.Forms;
using System.Text;
using System.Threading;
using KeyinWindow.CommonForm;
using EncryptDecrypt;
using SYSAZAFunctions;
using DbConBuilder;

namespace KeyinWindow.Model
{
    public class CommonFunction
    {
        /// <summary>
        /// One log writer for the whole process, used through WriteLogFile.
        /// </summary>
        private static SYSAZAFunctions.LOG objLOG = new LOG();
        /// <summary>
        /// Results of the latest score lookup, kept as the text the database returned. Score1/Err1
        /// and Score2/Err2 are tests one and two, and Score/Err are the combined result
        /// (Score3/Err3 in the offline table). Each lookup clears all six to empty before reading.
        /// </summary>
        public static string Score1;
        public static string Err1;
        public static string Score2;
        public static string Err2;
        public static string Score;
        public static string Err;

        public static void WriteLogFile(string sLOG)
        {
            objLOG.WriteLog(sLOG);
        }

        /// <summary>
        /// The name and seat just entered are now the logged-in practice user.
        /// </summary>
        public static void ChangeLoginStatus()
        {
            ExamArgs.IsLogin = true;
        }

        /// <summary>
        /// 取得系統設定檔資料
        /// </summary>
        public static void GetSystemSet()
        {
            OleDbConnection con;
            // The return in this catch is required: if no connection is built, con stays
            // unassigned and the blank colors and size 0 apply.
            try
            {
                con = GetDBConnection(ExamArgs.dbconbuilder.ConnectionString);
            }
            catch (Exception)
            {
                ExamArgs.txt_ForeColor = "";
                ExamArgs.txt_BackColor = "";
                ExamArgs.txt_FontSize = 0;
                return;
            }
            // An empty systemset table makes Rows[0] throw, and a NULL CAITextSize makes
            // Convert.ToInt16 throw. Both land in the catch below and leave blank colors and size
            // 0.
            try
            {
                OleDbCommand cmd = new OleDbCommand("select CAITextForceColor,CAITextBackColor,CAITextSize from systemset", con);
                OleDbDataAdapter da = new OleDbDataAdapter(cmd);
                DataTable dt = new DataTable();
                da.Fill(dt);
                ExamArgs.txt_ForeColor = dt.Rows[0]["CAITextForceColor"].ToString();
                ExamArgs.txt_BackColor = dt.Rows[0]["CAITextBackColor"].ToString();
                ExamArgs.txt_FontSize = Convert.ToInt16(dt.Rows[0]["CAITextSize"]);
            }
            catch (Exception)
            {
                ExamArgs.txt_ForeColor = "";
                ExamArgs.txt_BackColor = "";
                ExamArgs.txt_FontSize = 0;
            }
            finally
            {
                con.Close();
            }
        }

        public static string GetIPaddress()
        {
            string ipAddress = "";
            try
            {
                // Resolves this machine's own name and keeps the first IPv4 entry in the order DNS
                // returns it, skipping IPv6. With no IPv4 entry, or when resolution throws, the
                // empty string is returned.
                IPHostEntry host = Dns.GetHostEntry(Environment.MachineName);
                IPAddress[] iplist = host.AddressList;
                foreach (IPAddress item in iplist)
                {
                    if (item.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork)
                    {
                        ipAddress = item.ToString();
                        break;
                    }
                }
            }
            catch (Exception)
            {
            }
            return ipAddress;
        }

        public static void StartScore(string filename)
        {
            Process pro = new Process();
            try
            {
                string SaveExamFilePath = string.Empty;
                // Modes 0 to 2 use SaveExamFilePath and also force ExamIndex to "01". That changes
                // every later ExamIndex+SeatNo key, such as TestNum in SetScoreResultArgs. Every
                // other mode keeps ExamIndex and uses the backup path.
                switch (ExamArgs.WindowMode)
                {
                    case "0":
                    case "1":
                    case "2":
                        ExamArgs.ExamIndex = "01";
                        SaveExamFilePath = ExamArgs.SaveExamFilePath;
                        break;
                    case "3":
                    case "4":
                        SaveExamFilePath = ExamArgs.BackupSaveExamFilePath;
                        break;
                    case "5":
                        SaveExamFilePath = ExamArgs.BackupSaveExamFilePath;
                        break;
                    default:
                        SaveExamFilePath = ExamArgs.BackupSaveExamFilePath;
                        break;
                }
                // Sixteen fields are joined in this fixed order with commas and no quoting; the
                // scorer gets them as one argument string.
                string allArgs = ExamArgs.ExamPlaceNo + "," + ExamArgs.ExamNo + "," + ExamArgs.ExamPaperNo + "," + ExamArgs.SoftVersion + "," + ExamArgs.WindowMode + "," + ExamArgs.UserID + "," + ExamArgs.UserName + "," + ExamArgs.ExamIndex + "," + ExamArgs.SeatNo + "," + ExamArgs.TestNo + "," + ExamArgs.ExamTime + "," + ExamArgs.ExamUseTime + "," + ExamArgs.Deduction + "," + ExamArgs.ExamPaperLibPath + "," + SaveExamFilePath + "," + ExamArgs.Department;
                pro.StartInfo.WindowStyle = ProcessWindowStyle.Normal;
                pro.StartInfo.FileName = filename;
                // Round-trips the argument string through Big5, so characters Big5 cannot
                // represent reach the scorer as substitutes.
                pro.StartInfo.Arguments = Encoding.GetEncoding("big5").GetString(Encoding.GetEncoding("big5").GetBytes(allArgs));
                pro.Start();
                // Blocks the calling thread until the scorer exits. Nothing about its result comes
                // back here, so scores are read from the database afterwards.
                pro.WaitForExit();
                pro.Close();
            }
            catch (Exception ex)
            {
                // A scorer that never started has no process to kill; the original error is thrown.
                try { pro.Kill(); } catch (InvalidOperationException) { }
                throw ex;
            }
        }

        /// <summary>
        /// Makes up to three attempts to construct the connection, sleeping 500, 1000 and 1500 ms
        /// after failures one to three (three seconds in all) before throwing with the last
        /// message. The connection is returned unopened; callers rely on OleDbDataAdapter.Fill to
        /// open and close it.
        /// </summary>
        public static OleDbConnection GetDBConnection(string sConnectionString)
        {
            OleDbConnection conn;
            int i = 1;
            string ex = "";
            while (i <= 3)
            {
                try
                {
                    conn = new OleDbConnection(sConnectionString);
                    return conn;
                }
                catch (Exception e)
                {
                    ex = e.Message;
                    Thread.Sleep(i * 500);
                    i++;
                    continue;
                }
            }
            throw new Exception("無法連線資料庫：" + ex);
        }

        /// <summary>
        /// Builds the message for the latest practice attempt of this user, seat and paper/test. It
        /// returns empty when no row exists, the average is under 30, the mode is unknown, or the
        /// NUM thresholds fail. Example: CHN with Average 45 and ErrPercen 12 passes the 30 gate
        /// but not the under-10 check, so the message gains the error-rate warning.
        /// </summary>
        public static string CheckTrainScore()
        {
            string ret = string.Empty;
            OleDbConnection con;
            try
            {
                con = GetDBConnection(ExamArgs.dbconbuilder.ConnectionString);
            }
            catch (Exception exErr)
            {
                throw new Exception("取得練習成績：" + exErr.Message);
            }
            try
            {
                // OLE DB binds ? by position, so the three Add calls must stay in WHERE order.
                // Ordering by No descending puts the newest attempt in Rows[0].
                OleDbCommand cmd = new OleDbCommand("SELECT Average,ErrPercen FROM TempScore WHERE ID=? AND ClassNum=? AND Tno=? order by No desc", con);
                cmd.Parameters.Add("@ID", OleDbType.VarChar, 20).Value = ExamArgs.UserID;
                cmd.Parameters.Add("@ClassNum", OleDbType.VarChar, 3).Value = ExamArgs.SeatNo;
                // Tno is the paper number and test number joined by a hyphen; for example, paper
                // P1 with test 2 gives P1-2.
                cmd.Parameters.Add("@Tno", OleDbType.VarChar, 20).Value = ExamArgs.ExamPaperNo + "-" + ExamArgs.TestNo;
                DataTable dt = new DataTable();
                OleDbDataAdapter da = new OleDbDataAdapter(cmd);
                da.Fill(dt);
                // Average and ErrPercen go through Convert.ToInt32 on their text, so a value such
                // as 45.5 throws and surfaces as the wrapped exception below.
                if (dt.Rows.Count > 0 && Convert.ToInt32(dt.Rows[0]["Average"].ToString()) >= 30)
                {
                    switch (ExamArgs.ExamMode.ToUpper())
                    {
                        case "CHN":
                            if (Convert.ToInt32(dt.Rows[0]["ErrPercen"].ToString()) < 10)
                            {
                                ret = "恭喜您！您已可以參加範例檢定中心中文輸入測驗";
                            }
                            else
                                ret = "恭喜您！您已可以參加範例檢定中心中文輸入測驗\n但是錯誤率太高，請再接再勵";
                            break;
                        case "JPN":
                            if (Convert.ToInt32(dt.Rows[0]["ErrPercen"].ToString()) < 10)
                            {
                                ret = "恭喜您！您已可以參加範例檢定中心日文輸入測驗";
                            }
                            else
                                ret = "恭喜您！您已可以參加範例檢定中心日文輸入測驗\n但是錯誤率太高，請再接再勵";
                            break;
                        // English passes on the average gate alone; its error rate is not checked.
                        case "ENG":
                            ret = "恭喜您！您已可以參加範例檢定中心英文輸入測驗";
                            break;
                        // Numbers need Average of at least 90 and ErrPercen under 5 for the plain
                        // message. Averages from 30 to 89 leave the result empty.
                        case "NUM":
                            if (Convert.ToInt32(dt.Rows[0]["Average"].ToString()) >= 90)
                            {
                                if (Convert.ToInt32(dt.Rows[0]["ErrPercen"].ToString()) < 5)
                                {
                                    ret = "恭喜您！您已可以參加範例檢定中心數字輸入測驗";
                                }
                                else
                                    ret = "恭喜您！您已可以參加範例檢定中心數字輸入測驗\n但是錯誤率太高，請再接再勵";
                            }
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception("取得練習成績：" + ex.Message);
            }
            finally
            {
                con.Close();
            }
            return ret;
        }

        /// <summary>
        /// Loads today's exam row for this user, paper and ExamIndex+SeatNo key into the static
        /// score fields and logs the values when a row is found.
        /// </summary>
        public static void SetScoreResultArgs()
        {
            OleDbConnection con;
            try
            {
                con = GetDBConnection(ExamArgs.dbconbuilder.ConnectionString);
            }
            catch (Exception exErr)
            {
                throw new Exception("取得測驗成績：" + exErr.Message);
            }
            try
            {
                // Today's date is written into the SQL text in invariant yyyy/MM/dd form and
                // matched against Format(TestDay), so only rows from the current local date
                // qualify. The latest TestDay comes first.
                OleDbCommand cmd = new OleDbCommand("SELECT Tno,Score1,Err1,Score2,Err2,Score,Err FROM TestScore_Student WHERE ID=? AND Tno=? AND TestNum=? " + "AND Format(TestDay,'yyyy/MM/dd')='" + DateTime.Now.ToString("yyyy/MM/dd", DateTimeFormatInfo.InvariantInfo) + "' order by TestDay desc", con);
                cmd.Parameters.Add("@ID", OleDbType.VarChar, 20).Value = ExamArgs.UserID;
                cmd.Parameters.Add("@Tno", OleDbType.VarChar, 10).Value = ExamArgs.ExamPaperNo;
                // TestNum is ExamIndex followed by SeatNo, declared with size 8; for example, 01
                // and 023 give 01023.
                cmd.Parameters.Add("@TestNum", OleDbType.VarChar, 8).Value = ExamArgs.ExamIndex + ExamArgs.SeatNo;
                DataTable dt = new DataTable();
                OleDbDataAdapter da = new OleDbDataAdapter(cmd);
                da.Fill(dt);
                // When no row matches, the static score fields are left empty, so no earlier
                // examinee's scores are reported or uploaded.
                CommonFunction.Score1 = CommonFunction.Err1 = CommonFunction.Score2 = CommonFunction.Err2 = CommonFunction.Score = CommonFunction.Err = "";
                if (dt.Rows.Count > 0)
                {
                    CommonFunction.Score1 = dt.Rows[0]["Score1"].ToString();
                    CommonFunction.Err1 = dt.Rows[0]["Err1"].ToString();
                    CommonFunction.Score2 = dt.Rows[0]["Score2"].ToString();
                    CommonFunction.Err2 = dt.Rows[0]["Err2"].ToString();
                    CommonFunction.Score = dt.Rows[0]["Score"].ToString();
                    CommonFunction.Err = dt.Rows[0]["Err"].ToString();
                    CommonFunction.WriteLogFile("---取得測驗成績：Score1=" + CommonFunction.Score1 + " ,Err1=" + CommonFunction.Err1 + " ,Score2=" + CommonFunction.Score2 + " ,Err2=" + CommonFunction.Err2 + " ,Score=" + CommonFunction.Score + " ,Err=" + CommonFunction.Err);
                }
            }
            catch (Exception ex)
            {
                throw new Exception("取得測驗成績：" + ex.Message);
            }
            finally
            {
                con.Close();
            }
        }

        /// <summary>
        /// Runs UploadScore on a BackgroundWorker and returns at once, before the upload finishes.
        /// The score fields must already be filled, because the worker reads them when it runs.
        /// </summary>
        public static void ExecuteUploadScore()
        {
            BackgroundWorker bgwUploadScore = new BackgroundWorker();
            bgwUploadScore.DoWork += new DoWorkEventHandler(bgwUploadScore_DoWork);
            bgwUploadScore.RunWorkerCompleted += new RunWorkerCompletedEventHandler(bgwUploadScore_RunWorkerCompleted);
            bgwUploadScore.RunWorkerAsync();
        }

        private static void bgwUploadScore_DoWork(object sender, DoWorkEventArgs e)
        {
            try
            {
                UploadScore();
            }
            catch (Exception ex)
            {
                // BackgroundWorker catches what is thrown here and hands it to RunWorkerCompleted
                // as e.Error, not to the caller of ExecuteUploadScore.
                throw ex;
            }
        }

        private static void bgwUploadScore_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // When the worker was started from a WinForms UI thread, this handler runs back on
            // that thread, so the message box is shown there.
            if (e.Error != null)
                MessageBox.Show("上傳測驗成績失敗！" + e.Error.Message, "error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
        }

        /// <summary>
        /// Does nothing when UploadScore.exe is missing from the application folder. It also skips
        /// the launch for the fixed ID below, which the log text calls the default login.
        /// </summary>
        private static void UploadScore()
        {
            if (File.Exists(AppDomain.CurrentDomain.BaseDirectory + "UploadScore.exe"))
            {
                if (ExamArgs.UserID != "A234567890")
                {
                    Process pro = new Process();
                    // Fields in order: ID, name, ExamIndex+SeatNo, paper, the six score values and
                    // mode. Then come today's yyyy/MM/dd date, the COMPUTERNAME variable and
                    // Deduction. The trailing comma here joins the two halves.
                    pro.StartInfo.Arguments = ExamArgs.UserID + "," + ExamArgs.UserName + "," + ExamArgs.ExamIndex + ExamArgs.SeatNo + "," + ExamArgs.ExamPaperNo + "," + CommonFunction.Score1 + "," + CommonFunction.Err1 + "," + CommonFunction.Score2 + "," + CommonFunction.Err2 + "," + CommonFunction.Score + "," + CommonFunction.Err + "," + ExamArgs.ExamMode + ",";
                    pro.StartInfo.Arguments += DateTime.Now.ToString("yyyy/MM/dd", DateTimeFormatInfo.InvariantInfo) + "," + Environment.GetEnvironmentVariable("COMPUTERNAME") + "," + ExamArgs.Deduction;
                    CommonFunction.WriteLogFile("---即將執行上傳測驗成績(UploadScore)");
                    pro.StartInfo.FileName = AppDomain.CurrentDomain.BaseDirectory + "UploadScore.exe";
                    pro.StartInfo.WindowStyle = ProcessWindowStyle.Normal;
                    
                    pro.Start();
                    // Waits on the worker thread, so a failure message only follows the program's
                    // exit or a launch error.
                    pro.WaitForExit();
                    pro.Close();
                    CommonFunction.WriteLogFile("---上傳測驗成績完成");
                }
                else
                {
                    CommonFunction.WriteLogFile("---因登入為預設身分，不上傳測驗成績(UploadScore)");
                }
            }
        }

        /// <summary>
        /// Shows the confirmation form modelessly, topmost and owned by owner, using the current
        /// static fields. Score maps to score3 and Err to err3, and English hides the error-rate
        /// columns.
        /// </summary>
        public static void ShowConfirmScoreResult(bool showrpt, Form owner)
        {
            ConfirmScoreResult confirm = new ConfirmScoreResult();
            if (ExamArgs.ExamMode == "ENG")
            {
                confirm.showErrRates = false;
            }
            confirm.indexSeatNo = ExamArgs.ExamIndex + ExamArgs.SeatNo;
            confirm.examPaperNo = ExamArgs.ExamPaperNo;
            confirm.score1 = CommonFunction.Score1;
            confirm.score2 = CommonFunction.Score2;
            confirm.score3 = CommonFunction.Score;
            confirm.err1 = CommonFunction.Err1;
            confirm.err2 = CommonFunction.Err2;
            confirm.err3 = CommonFunction.Err;
            confirm.showRptBtn = showrpt;
            confirm.TopMost = true;
            confirm.Owner = owner;
            confirm.Show();
        }

        /// <summary>
        /// 拷貝截圖檔案
        /// </summary>
        /// <param name="sourcePath">檔案來源路徑</param>
        /// <param name="targetPath">檔案目的路徑</param>
        public static void CopyScrFiles(string sourcePath, string targetPath)
        {
            // Lists only names starting with the paper number's first character; for example,
            // paper E12 gives the pattern E*.*. An empty ExamPaperNo makes Substring throw.
            string[] Files = Directory.GetFiles(sourcePath, ExamArgs.ExamPaperNo.Substring(0, 1) + "*.*");
            foreach (string file in Files)
            {
                // Files with the letter plus SCR in their path are copied only for test 2, and
                // only when the file name exactly equals the letter, SCR and ExamIndex+SeatNo.
                if (file.Contains(ExamArgs.ExamPaperNo.Substring(0, 1) + "SCR"))
                {
                    if (ExamArgs.TestNo == "2" && Path.GetFileName(file) == ExamArgs.ExamPaperNo.Substring(0, 1) + "SCR" + ExamArgs.ExamIndex + ExamArgs.SeatNo)
                    {
                        // targetPath is concatenated directly, so it must end with a path
                        // separator.
                        File.Copy(file, targetPath + file.Substring(file.LastIndexOf(@"\") + 1), true);
                    }
                }
                else if (ExamArgs.TestNo == "1")
                {
                    // Other files are chosen by the character right after the last hyphen in the
                    // name; for example, E-01023-1.bmp has 1 and goes with test 1. A name with no
                    // hyphen checks its first character instead, and a name ending in a hyphen
                    // makes Substring throw.
                    string subFile = file.Substring(file.LastIndexOf(@"\") + 1);
                    if (subFile.Substring(subFile.LastIndexOf("-") + 1, 1) == "1")
                    {
                        // Copies overwrite a same-named file in targetPath. Any TestNo other than
                        // "1" or "2" copies nothing.
                        File.Copy(file, targetPath + file.Substring(file.LastIndexOf(@"\") + 1), true);
                    }
                }
                else if (ExamArgs.TestNo == "2")
                {
                    string subFile2 = file.Substring(file.LastIndexOf(@"\") + 1);
                    if (subFile2.Substring(subFile2.LastIndexOf("-") + 1, 1) == "2")
                    {
                        File.Copy(file, targetPath + file.Substring(file.LastIndexOf(@"\") + 1), true);
                    }
                }
            }
        }

        /// <summary>
        /// Follows the SetScoreResultArgs pattern against OfflineScore, keyed by ExamIndex+SeatNo
        /// and paper with no date filter. Score3/Err3 fill Score and Err.
        /// </summary>
        public static void GetOfflineScore()
        {
            OleDbConnection con;
            try
            {
                con = GetDBConnection(ExamArgs.dbconbuilder.ConnectionString);
            }
            catch (Exception exErr)
            {
                throw new Exception("取得離線評分成績：" + exErr.Message);
            }
            try
            {
                OleDbCommand cmd = new OleDbCommand("SELECT Tno,Score1,Err1,Score2,Err2,Score3,Err3 FROM OfflineScore WHERE SessionSeatNo=? AND Tno=?", con);
                cmd.Parameters.Add("@SessionSeatNo", OleDbType.VarChar, 8).Value = ExamArgs.ExamIndex + ExamArgs.SeatNo;
                cmd.Parameters.Add("@Tno", OleDbType.VarChar, 10).Value = ExamArgs.ExamPaperNo;
                DataTable dt = new DataTable();
                OleDbDataAdapter da = new OleDbDataAdapter(cmd);
                da.Fill(dt);
                CommonFunction.Score1 = CommonFunction.Err1 = CommonFunction.Score2 = CommonFunction.Err2 = CommonFunction.Score = CommonFunction.Err = "";
                if (dt.Rows.Count > 0)
                {
                    CommonFunction.Score1 = dt.Rows[0]["Score1"].ToString();
                    CommonFunction.Err1 = dt.Rows[0]["Err1"].ToString();
                    CommonFunction.Score2 = dt.Rows[0]["Score2"].ToString();
                    CommonFunction.Err2 = dt.Rows[0]["Err2"].ToString();
                    CommonFunction.Score = dt.Rows[0]["Score3"].ToString();
                    CommonFunction.Err = dt.Rows[0]["Err3"].ToString();
                }
            }
            catch (Exception exErr)
            {
                throw new Exception("取得離線評分成績發生意外錯誤：" + exErr.Message);
            }
            finally
            {
                con.Close();
            }
        }

        /// <summary>
        /// Refreshes the score fields first: mode "4" reads the offline table and every other mode
        /// reads today's exam row. A lookup failure is logged and rethrown before anything is
        /// written.
        /// </summary>
        public static void WriteRptFile(string filepath)
        {
            StreamWriter writer;
            try
            {
                switch (ExamArgs.WindowMode)
                {
                    case "4":
                        GetOfflineScore();
                        break;
                    default:
                        SetScoreResultArgs();
                        break;
                }
            }
            catch (Exception ex)
            {
                CommonFunction.WriteLogFile(ex.Message);
                throw ex;
            }
            // A new report gets the header row first, and StreamWriter writes it as UTF-8. With no
            // score row, the added line holds the session-seat key followed by six empty
            // tab-separated columns.
            if (File.Exists(filepath))
            {
                writer = new StreamWriter(filepath, true);
                writer.WriteLine(ExamArgs.ExamIndex + ExamArgs.SeatNo + "\t" + CommonFunction.Score1 + "\t" + CommonFunction.Err1 + "\t" + CommonFunction.Score2 + "\t" + CommonFunction.Err2 + "\t" + CommonFunction.Score + "\t" + CommonFunction.Err);
                writer.Close();
            }
            else
            {
                writer = new StreamWriter(filepath);
                writer.WriteLine("場次座號\t測驗一成績\t錯誤一\t測驗二成績\t錯誤二\t覆核成績\t錯誤率");
                writer.WriteLine(ExamArgs.ExamIndex + ExamArgs.SeatNo + "\t" + CommonFunction.Score1 + "\t" + CommonFunction.Err1 + "\t" + CommonFunction.Score2 + "\t" + CommonFunction.Err2 + "\t" + CommonFunction.Score + "\t" + CommonFunction.Err);
                writer.Close();
            }
        }
    }
}
