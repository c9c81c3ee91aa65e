/*
 * Starts the keying exam program. A static constructor sets up the MvvmLight dispatcher helper and
 * exits when another process with the same name is running. The startup handler then splits one
 * comma-separated argument into the shared Model.ExamArgs settings and adjusts the answer-save
 * path by window mode. When the offline Access database file is present, it makes sure that file
 * holds the OfflineScore table. It then opens one modal screen chosen by exam mode, software
 * version and window mode. When that screen closes, or when any step throws, the application is
 * shut down, so the process lives only as long as the chosen screen.
 */
using System;
using System.IO;
using System.Windows;
using System.Threading;
using System.Data.OleDb;
using GalaSoft.MvvmLight.Threading;
using NLog;

namespace KeyinWindow
{
    /// <summary>
    /// App.xaml 的互動邏輯
    /// </summary>
    public partial class App
    {
        /// <summary>
        /// NLog logger named after this class; the startup handler writes each caught exception to
        /// it at Debug level.
        /// </summary>
        Logger logger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Runs once, before the first App instance is created or any of its members is used, so
        /// the dispatcher capture and the duplicate-instance check both happen before the startup
        /// handler.
        /// </summary>
        static App()
        {
            // Captures the dispatcher of the current thread, which at this point is the UI thread,
            // so MvvmLight code can later marshal work back onto it.
            GalaSoft.MvvmLight.Threading.DispatcherHelper.Initialize();
            
            //檢查系統是否已執行此程式
            if (PrevInstance())
            {
                // Only an OK button is offered, and the process is ended only when the box returns
                // OK, so in that case a second copy never reaches App_Startup.
                MessageBoxResult mresult = MessageBox.Show("技能認證及練習模式程式無法重複執行！", "error", MessageBoxButton.OK);
                if (mresult == MessageBoxResult.OK)
                {
                    // Environment.Exit ends the process at once, even from inside this static
                    // constructor, so no window is created and the startup handler does not run.
                    Environment.Exit(0);
                }
            }
        }


        /// <summary>
        /// Handles application startup. The first command-line argument must hold at least 13
        /// comma-separated fields in the order listed below. For example, 'P,E,U,N,S,CHN,1,2,...'
        /// sets ExamMode to CHN, SoftVersion to 1 and WindowMode to 2, which opens Cht_Double. With
        /// no argument, or with fewer than 13 fields, the indexing throws, and the catch shows the
        /// error and shuts down without opening a screen. Fields past the thirteenth are ignored.
        /// </summary>
        private void App_Startup(object sender, StartupEventArgs e)
        {
            // Every failure below is caught by the handler at the end, including errors from the
            // offline database check and from constructing or showing a screen.
            try
            {
                //取得參數
                string[] Parameter = e.Args[0].Split(',');


                // 考場代號ExamPlaceNo, 試場號碼ExamNo, 考生身分證號碼UserID, 考生姓名UserName, 考生座位座號SeatNo, 
                // 考試類別ExamMode, 考試模式SoftVersion, 作答畫面類型WindowMode, 試題編號ExamPaperNo, 考試時間ExamTime,
                // 試卷檔路徑ExamPaperLibPath, 存檔路徑SaveExamFilePath, 是否扣分Deduction

                //考場代號
                Model.ExamArgs.ExamPlaceNo = Parameter[0];

                //試場號碼
                Model.ExamArgs.ExamNo = Parameter[1];

                //考生身分證號碼
                Model.ExamArgs.UserID = Parameter[2];

                //考生姓名
                Model.ExamArgs.UserName = Parameter[3];

                //考生章號
                Model.ExamArgs.SeatNo = Parameter[4];

                //考試類別
                Model.ExamArgs.ExamMode = Parameter[5];

                //考試模式
                Model.ExamArgs.SoftVersion = Parameter[6];

                //作答畫面類型
                Model.ExamArgs.WindowMode = Parameter[7];

                //試題編號
                Model.ExamArgs.ExamPaperNo = Parameter[8];

                //考試時間
                Model.ExamArgs.ExamTime = Parameter[9];

                //試卷檔路徑
                Model.ExamArgs.ExamPaperLibPath = Parameter[10];

                //存檔路徑
                Model.ExamArgs.SaveExamFilePath = Parameter[11];

                //是否扣分
                Model.ExamArgs.Deduction = Parameter[12];

                //Offline 沒有此參數, 預設為 1
                Model.ExamArgs.TestNo = "1";

                //Offline 沒有此參數, 預設為 01 
                Model.ExamArgs.ExamIndex = "01";

                //offline use
                if (Model.ExamArgs.WindowMode == "5")
                {
                    // Window mode 5 replaces both paths passed in the argument with fixed folders
                    // on drive C. The window-mode switch below has no case for 5, so these values
                    // stay.
                    Model.ExamArgs.SaveExamFilePath = @"C:\ANS.CSF\";
                    Model.ExamArgs.ExamPaperLibPath = @"C:\ANS.CSF\LIB\";
                }

                //作答畫面類型
                switch (Model.ExamArgs.WindowMode)
                {
                    //當作答畫面類型為0, 1, 2時，固定存在 ApplicationPath 子目錄 CaiScr 下
                    //當作答畫面類型為3，固定存在 ApplicationPath 子目錄 ExamScr 下

                    case "0":
                    // Modes 0, 1 and 2 override the passed save path with the CaiScr folder under
                    // the program's base directory. Window mode 4, and any mode not listed here,
                    // keeps the path from the argument.
                    case "1":
                    case "2":
                        // The path is built by plain concatenation, so a base directory of C:\App\
                        // gives C:\App\CaiScr\.
                        Model.ExamArgs.SaveExamFilePath = AppDomain.CurrentDomain.BaseDirectory + @"CaiScr\";
                        break;
                    // Mode 3 saves under the ExamScr folder of the base directory instead.
                    case "3":
                        Model.ExamArgs.SaveExamFilePath = AppDomain.CurrentDomain.BaseDirectory + @"ExamScr\";
                        break;
                }

                //檢查並建立 Offline 暫存資料庫
                Model.ExamArgs.BackupSaveExamFilePath = @"C:\";
                // Runs before any screen is opened, so a missing OfflineScore table is created
                // first. A database error here lands in the catch below, and no screen opens.
                CheckExistOfflineScoreTable();

                //取考試種類(Ex:CHN, ENG, JPN, NUM)
                switch (Model.ExamArgs.ExamMode.ToUpper())
                {
                    // ExamMode is upper-cased first, so 'chn' or 'Chn' also match. An exam mode
                    // outside CHN, JPN, ENG and NUM opens nothing and falls through to shutdown.
                    case "CHN":
                        // Software versions 1 and 3 pick screens in exactly the same way, and
                        // version 5 ignores the window mode. Any other version opens no screen.
                        switch (Model.ExamArgs.SoftVersion)
                        {
                            case "1":
                                {
                                    // Window mode picks the screen layout. A mode with no case
                                    // here, such as 5, opens nothing and goes straight to
                                    // shutdown.
                                    switch (Model.ExamArgs.WindowMode)
                                    {
                                        case "1":
                                            {
                                                Views.Cht.Cht_Single single = new Views.Cht.Cht_Single();
                                                // ShowDialog blocks until the form is closed, so the
                                                // break and the shutdown after the outer switch run
                                                // only once the candidate has finished.
                                                single.ShowDialog();
                                            }
                                            break;

                                        // Only the CHN branch maps mode 0 to the two-screen form;
                                        // the JPN and ENG branches have no case for 0.
                                        case "0"://默認為兩畫面取決端末機數量模式
                                        case "2":
                                            {
                                                Views.Cht.Cht_Double dualCHN = new Views.Cht.Cht_Double();
                                                dualCHN.ShowDialog();
                                            }
                                            break;

                                        case "3":
                                            {
                                                // Mode 3 opens KeyinMainLV for every exam mode under
                                                // versions 1 and 3.
                                                Views.KeyinMainLV single = new Views.KeyinMainLV();
                                                single.ShowDialog();
                                            }
                                            break;

                                        case "4":
                                            {
                                                // Mode 4 opens OffLineScore. Its save path is still
                                                // the one from the argument, because the path switch
                                                // above skips mode 4.
                                                CommonForm.OffLineScore SingleScore = new CommonForm.OffLineScore();
                                                SingleScore.ShowDialog();
                                            }
                                            break;
                                    }
                                }
                                break;

                            // Same screen mapping as version 1.
                            case "3":
                                {
                                    switch (Model.ExamArgs.WindowMode)
                                    {
                                        case "1":
                                            {
                                                Views.Cht.Cht_Single single = new Views.Cht.Cht_Single();
                                                single.ShowDialog();
                                            }
                                            break;

                                        case "0":
                                        case "2":
                                            {
                                                Views.Cht.Cht_Double dualCHN = new Views.Cht.Cht_Double();
                                                dualCHN.ShowDialog();
                                            }
                                            break;

                                        case "3":
                                            {
                                                Views.KeyinMainLV single = new Views.KeyinMainLV();
                                                single.ShowDialog();
                                            }
                                            break;

                                        case "4":
                                            {
                                                CommonForm.OffLineScore SingleScore = new CommonForm.OffLineScore();
                                                SingleScore.ShowDialog();
                                            }
                                            break;
                                    }
                                }
                                break;

                            // Soft version 5 opens BasicDataInput whatever the window mode is.
                            case "5":
                                {
                                    CommonForm.BasicDataInput Main = new CommonForm.BasicDataInput();
                                    // This branch is also reached with window mode 5, whose fixed
                                    // drive C paths were set above.
                                    Main.ShowDialog();
                                }
                                break;

                        }
                        break;


                    // JPN uses the same JPN_ExamForm class for both window mode 1 and window mode
                    // 2. Mode 0 has no case here and opens nothing.
                    case "JPN":
                        {
                            switch (Model.ExamArgs.SoftVersion)
                            {
                                case "1":
                                    {
                                        switch (Model.ExamArgs.WindowMode)
                                        {
                                            case "1":
                                                {
                                                    JPN.JPN_ExamForm single = new JPN.JPN_ExamForm();
                                                    single.ShowDialog();
                                                }
                                                break;

                                            case "2":
                                                {
                                                    // Constructed exactly as in mode 1, so modes 1 and 2
                                                    // get the same form type reading the same ExamArgs
                                                    // values.
                                                    JPN.JPN_ExamForm dualJPN = new JPN.JPN_ExamForm();
                                                    dualJPN.ShowDialog();
                                                }
                                                break;

                                            case "3":
                                                {
                                                    Views.KeyinMainLV single = new Views.KeyinMainLV();
                                                    single.ShowDialog();
                                                }
                                                break;

                                            case "4":
                                                {
                                                    CommonForm.OffLineScore SingleScore = new CommonForm.OffLineScore();
                                                    SingleScore.ShowDialog();
                                                }
                                                break;
                                        }
                                    }
                                    break;

                                case "3":
                                    {
                                        switch (Model.ExamArgs.WindowMode)
                                        {
                                            case "1":
                                                {
                                                    JPN.JPN_ExamForm single = new JPN.JPN_ExamForm();
                                                    single.ShowDialog();
                                                }
                                                break;

                                            case "2":
                                                {
                                                    JPN.JPN_ExamForm dualJPN = new JPN.JPN_ExamForm();
                                                    dualJPN.ShowDialog();
                                                }
                                                break;

                                            case "3":
                                                {
                                                    Views.KeyinMainLV single = new Views.KeyinMainLV();
                                                    single.ShowDialog();
                                                }
                                                break;

                                            case "4":
                                                {
                                                    CommonForm.OffLineScore SingleScore = new CommonForm.OffLineScore();
                                                    SingleScore.ShowDialog();
                                                }
                                                break;
                                        }
                                    }
                                    break;

                                case "5":
                                    {
                                        CommonForm.BasicDataInput Main = new CommonForm.BasicDataInput();
                                        Main.ShowDialog();
                                    }
                                    break;
                            }
                        }
                        break;


                    // ENG follows the JPN layout, with ENG_ExamForm serving both modes 1 and 2.
                    case "ENG":
                        {
                            switch (Model.ExamArgs.SoftVersion)
                            {
                                case "1":
                                    {
                                        switch (Model.ExamArgs.WindowMode)
                                        {
                                            case "1":
                                                {
                                                    ENG.ENG_ExamForm single = new ENG.ENG_ExamForm();
                                                    single.ShowDialog();
                                                }
                                                break;

                                            case "2":
                                                {
                                                    ENG.ENG_ExamForm dualENG = new ENG.ENG_ExamForm();
                                                    dualENG.ShowDialog();
                                                }
                                                break;

                                            case "3":
                                                {
                                                    Views.KeyinMainLV single = new Views.KeyinMainLV();
                                                    single.ShowDialog();
                                                }
                                                break;

                                            case "4":
                                                {
                                                    CommonForm.OffLineScore SingleScore = new CommonForm.OffLineScore();
                                                    SingleScore.ShowDialog();
                                                }
                                                break;
                                        }
                                    }
                                    break;

                                case "3":
                                    {
                                        switch (Model.ExamArgs.WindowMode)
                                        {
                                            case "1":
                                                {
                                                    ENG.ENG_ExamForm single = new ENG.ENG_ExamForm();
                                                    single.ShowDialog();
                                                }
                                                break;

                                            case "2":
                                                {
                                                    ENG.ENG_ExamForm dualENG = new ENG.ENG_ExamForm();
                                                    dualENG.ShowDialog();
                                                }
                                                break;

                                            case "3":
                                                {
                                                    Views.KeyinMainLV single = new Views.KeyinMainLV();
                                                    single.ShowDialog();
                                                }
                                                break;

                                            case "4":
                                                {
                                                    CommonForm.OffLineScore SingleScore = new CommonForm.OffLineScore();
                                                    SingleScore.ShowDialog();
                                                }
                                                break;
                                        }
                                    }
                                    break;

                                case "5":
                                    {
                                        CommonForm.BasicDataInput Main = new CommonForm.BasicDataInput();
                                        Main.ShowDialog();
                                    }
                                    break;
                            }
                        }
                        break;


                    // NUM has no form of its own. Modes 1, 2 and 3 all open KeyinMainLV, and mode
                    // 4 opens OffLineScore.
                    case "NUM":
                        {
                            switch (Model.ExamArgs.SoftVersion)
                            {
                                case "1":
                                    {
                                        switch (Model.ExamArgs.WindowMode)
                                        {
                                            case "1":
                                            case "2":
                                            case "3":
                                                {
                                                    Views.KeyinMainLV single = new Views.KeyinMainLV();
                                                    single.ShowDialog();
                                                }
                                                break;

                                            case "4":
                                                {
                                                    CommonForm.OffLineScore SingleScore = new CommonForm.OffLineScore();
                                                    SingleScore.ShowDialog();
                                                }
                                                break;
                                        }
                                    }
                                    break;

                                case "3":
                                    {
                                        switch (Model.ExamArgs.WindowMode)
                                        {
                                            case "1":
                                            case "2":
                                            case "3":
                                                {
                                                    Views.KeyinMainLV single = new Views.KeyinMainLV();
                                                    single.ShowDialog();
                                                }
                                                break;

                                            case "4":
                                                {
                                                    CommonForm.OffLineScore SingleScore = new CommonForm.OffLineScore();
                                                    SingleScore.ShowDialog();
                                                }
                                                break;
                                        }
                                    }
                                    break;

                                case "5":
                                    {
                                        CommonForm.BasicDataInput Main = new CommonForm.BasicDataInput();
                                        Main.ShowDialog();
                                    }
                                    break;
                            }
                        }
                        break;
                }
                // A Windows Forms screen opens no WPF window, so nothing else ends the application.
                Application.Current.Shutdown();
            }
            catch (Exception ex)
            {
                // MessageBox.Show blocks, so the exception is logged only after the user dismisses
                // the box. The full exception text, including the stack trace, is both shown and
                // logged.
                MessageBox.Show(ex.ToString());
                logger.Debug(ex.ToString());
                // Ends the application after a failure, just as the normal path ends it after the
                // chosen screen closes.
                Application.Current.Shutdown();
            }
        }

        #region PrevInstance

        /// <summary>
        /// Counts running processes that share this process's name. The current process is counted
        /// too, so a result above one means another copy is running. Processes with the same name
        /// started from other folders also count.
        /// </summary>
        private static Boolean PrevInstance()
        {
            // Example: with one copy already open, two processes share the name, Length is 2, and
            // true is returned.
            if (System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess().ProcessName).Length > 1)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        #endregion

        #region  IsMutex

        /// <summary>
        /// Creates or opens a named mutex called KeyinWindow while requesting initial ownership.
        /// The out flag reports whether this call created it.
        /// </summary>
        private bool IsMutex()
        {
            bool flag;
            // A newly created mutex means no other holder exists, so false is returned; if the
            // mutex already existed, true is returned.
            Mutex MyMutex = new Mutex(true, "KeyinWindow", out flag);
            if (flag)
            {
                return false;
            }
            else
            {
                return true;
            }
        }

        #endregion

        /// <summary>
        /// Makes sure the offline database holds an OfflineScore table. When the file at
        /// Model.ExamArgs.mdbpath exists, the method looks the table up in the MsysObjects system
        /// table and creates it only when no row matches. When the file is missing, nothing is
        /// done. Errors propagate to App_Startup's catch.
        /// </summary>
        private void CheckExistOfflineScoreTable()
        {

            //檢查 Offline DB 是否存在
            if (File.Exists(Model.ExamArgs.mdbpath))
            {
                OleDbConnection conn = new OleDbConnection(Model.ExamArgs.dbconbuilder.ConnectionString);

                // Filters the catalog by type 1 and the exact name OfflineScore; zero returned
                // rows means the table is absent.
                OleDbCommand myCommand = new OleDbCommand("SELECT * FROM MsysObjects WHERE type = 1 AND name='OfflineScore'", conn);
                System.Data.DataTable objSchema = new System.Data.DataTable();
                OleDbDataAdapter myDataAdapt = new OleDbDataAdapter(myCommand);
                // Fill opens the closed connection for the query and closes it again, so the
                // explicit Open below is still needed before ExecuteNonQuery.
                myDataAdapt.Fill(objSchema);

                //沒有此張表單, 表示不存在
                if (objSchema.Rows.Count == 0)
                {
                    //Create Table
                    //Table 格式
                    //座位+座號(XX-01), 
                    //參考畫面第一題的編號(樣本題組Tno)
                    //第1組和第2組數值（螢幕點和隔線點的X,Y,W,H參數）
                    //第1組和第2組的誤差比例（計算成績用）
                    //第3組數值（鍵盤Tabkey位置與數量參數）
                    //第3組的誤差比例（計算成績用）
                    myCommand.CommandText = @"CREATE TABLE OfflineScore(
                                                    SessionSeatNo varchar(5), 
                                                    Tno varchar(10),
                                                    Score1 Double,
                                                    Err1 Double,
                                                    Score2 Double,
                                                    Err2 Double,
                                                    Score3 Double,
                                                    Err3 Double,
                                                    PRIMARY KEY(SessionSeatNo,Tno))";

                    // The same command object is reused with the CREATE TABLE text. The composite
                    // primary key on SessionSeatNo and Tno rejects a second row for the same seat
                    // and Tno pair.
                    conn.Open();
                    myCommand.ExecuteNonQuery();
                    conn.Close();
                }
            }
        }


        /// <summary>
        /// Maps the upper-cased exam mode to a background image file name. CHN and JPN have their
        /// own images, and ENG and NUM share EngBG_1024.jpg.
        /// </summary>
        private string GetBackgroundImage()
        {
            string bgimagestr = string.Empty;

            switch (Model.ExamArgs.ExamMode.ToUpper())
            {
                case "CHN":
                    bgimagestr = "ChnBG_1024.jpg";
                    break;

                case "JPN":
                    bgimagestr = "JpnBG_1024.jpg";
                    break;

                case "ENG":
                case "NUM":
                    bgimagestr = "EngBG_1024.jpg";
                    break;
            }

            // For any other exam mode the string.Empty set above is returned, never null.
            return bgimagestr;
        }



    }
}
