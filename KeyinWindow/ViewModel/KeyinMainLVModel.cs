/*
 * Runs the screen shown before a typing skill test. On window load it records the candidate in the
 * OleDb database, fills the drive lists and the paper list, and restores the session part of the
 * seat code from a saved registration file. The drive and paper handlers write paths and the exam
 * time into the static ExamArgs. The first exam button is enabled only once both a usable backup
 * drive (BackupDiskIndex not -1) and a paper (ExamTime not empty) are set. FirstExamStart checks
 * the four-digit seat code and stores the seat. It then either resumes a run whose first test is
 * already on disk by scoring it, or writes a Test.reg file and opens test one; SecondExamStart
 * then opens test two.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.IO;
using System.Net.NetworkInformation;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using EncryptDecrypt;
using GalaSoft.MvvmLight.Command;
using KeyinWindow.Model;
using KeyinWindow.ENG;
using KeyinWindow.JPN;
using KeyinWindow.NUM;
using KeyinWindow.JPN.Model;

namespace KeyinWindow.ViewModel
{
    /// <summary>
    /// Holds the bound fields, enable flags and command handlers for the candidate information
    /// window, and reports problems through ShowInfoMessage or message boxes.
    /// </summary>
    public class KeyinMainLVModel : CommonViewModel
    {
        #region Field(欄位)
        /// <summary>
        /// Read once when the view model is built; both database steps make their connections from
        /// it. If ExamArgs.dbconbuilder is later replaced by another builder, this field still
        /// points to the old one.
        /// </summary>
        System.Data.Common.DbConnectionStringBuilder dbconbuilder = ExamArgs.dbconbuilder;
        //選擇磁碟機裝置
        ObservableCollection<string> _DiskDevice = new ObservableCollection<string>();
        //選擇備份磁碟機裝置
        ObservableCollection<string> _BackupDiskDevice = new ObservableCollection<string>();
        //試卷編號欄位
        ObservableCollection<string> _ExamPaperNoList = new ObservableCollection<string>();
        //win
        Window win;
        //軟體目錄
        string softDirectory = string.Empty;
        //場次座號
        string _IndexSeatNo = "0101";

        /// <summary>
        /// Position, within the drive lists, of the drive holding the program. OnLoadedEvent finds
        /// it, and DiskIndex falls back to it when given a negative index.
        /// </summary>
        int Cdiskindex;
        //考試時間
        string _ExamTime = string.Empty;

        //測驗類科(依據*.ini決定)
        string _ExamTitle;
        //姓名
        string _UserName;
        //座號
        string _SeatNo;
        //身分證
        string _UserID;
        //磁碟機裝置
        List<DiskDevice> _DiskDeviceList;
        List<DiskDevice> _BackupDiskDeviceList;
        //測驗項目
        string _ExamMode;
        //試卷編號
        string _SelectExamPaperNo;
        //是否啟用測驗一
        bool _IsEnableFirstExamButton;
        //是否啟用測驗二
        bool _IsEnableSecondExamButton;
        // 訊息欄
        string _ShowInfoMessage = "輸入基本資料後點按下列按鈕進行測驗";
        //座號
        bool _IsEnableIndexSeatNo = true;
        //選取試卷編號
        bool _IsEnableExamPaperNoText = true;
        //是否啟用選擇儲存測驗成果磁碟清單
        bool _IsEnableDiskList = true;
        //是否啟用存檔磁碟機
        bool _IsEnableSaveDisk = true;
        #endregion End Field

        #region Constructor(建構子)
        /// <summary>
        /// Empty on purpose: all setup happens in OnLoadedEvent when OnFormLoadedCommand runs.
        /// </summary>
        public KeyinMainLVModel()
        {

        }
        #endregion End Constructor

        #region Property(屬性)
        /// <summary>
        /// 測驗類科
        /// </summary>
        public string ExamTitle
        {
            get
            {
                return _ExamTitle;
            }
            set
            {
                _ExamTitle = value;
                // Unlike most setters below, this one notifies even when the same value is
                // assigned again.
                RaisePropertyChanged(() => ExamTitle);
            }
        }

        /// <summary>
        /// 身分證id
        /// </summary>
        public string UserID
        {
            get
            {
                return _UserID;
            }
            set
            {
                // The equality check skips the change notification when the value assigned is the
                // one already held.
                if (_UserID != value)
                {
                    _UserID = value;
                    RaisePropertyChanged(() => UserID);
                }
            }
        }

        /// <summary>
        /// 姓名
        /// </summary>
        public string UserName
        {
            get
            {
                return _UserName;
            }
            set
            {
                if (_UserName != value)
                {
                    _UserName = value;
                    RaisePropertyChanged(() => UserName);
                }
            }
        }

        /// <summary>
        /// 座號
        /// </summary>
        public string SeatNo
        {
            get
            {
                return _SeatNo;
            }
            set
            {
                if (_SeatNo != value)
                {
                    _SeatNo = value;
                    RaisePropertyChanged(() => SeatNo);
                }
            }
        }

        /// <summary>
        /// 場次座號
        /// </summary>
        public string IndexSeatNo
        {
            get
            {
                return _IndexSeatNo;
            }
            set
            {
                if (_IndexSeatNo != value)
                {
                    _IndexSeatNo = value;
                    RaisePropertyChanged(() => IndexSeatNo);
                }
            }
        }

        /// <summary>
        /// 考試時間
        /// </summary>
        public string ExamTime
        {
            get
            {
                return _ExamTime;
            }
            set
            {
                if (_ExamTime != value)
                {
                    _ExamTime = value;
                    RaisePropertyChanged(() => ExamTime);
                }
            }
        }

        /// <summary>
        /// 磁碟機裝置清單
        /// </summary>
        public List<DiskDevice> DiskDeviceList
        {
            get
            {
                return _DiskDeviceList;
            }
            set
            {
                _DiskDeviceList = value;
                RaisePropertyChanged(() => DiskDeviceList);
            }
        }

        /// <summary>
        /// 備份磁碟機裝置清單
        /// </summary>
        public List<DiskDevice> BackupDiskDeviceList
        {
            get
            {
                return _BackupDiskDeviceList;
            }
            set
            {
                _BackupDiskDeviceList = value;
                RaisePropertyChanged(() => BackupDiskDeviceList);
            }
        }

        int _DiskIndex;

        /// <summary>
        /// 準備儲存的磁碟機Index值
        /// </summary>
        public int DiskIndex
        {
            get
            {
                return _DiskIndex;
            }
            set
            {
                // A negative index such as -1 is replaced by Cdiskindex, so the disk selection
                // goes back to the program's own drive instead of staying empty.
                if (value < 0)
                {
                    _DiskIndex = Cdiskindex;
                }
                else _DiskIndex = value;

                RaisePropertyChanged(() => DiskIndex);
            }
        }


        string _diskselectedItem;

        /// <summary>
        /// 準備儲存的磁碟機單一值
        /// </summary>
        public string DiskSelectedItem
        {
            get
            {
                return _diskselectedItem;
            }
            set
            {
                _diskselectedItem = value;

                RaisePropertyChanged(() => DiskSelectedItem);
            }
        }
        string _DiskNewItem;

        public string DiskNewItem
        {
            get
            {
                return _DiskNewItem;
            }
            set
            {
                _DiskNewItem = value;

                RaisePropertyChanged(() => DiskNewItem);
            }
        }
        string _backupdiskselectedItem;

        /// <summary>
        /// 準備儲存的磁碟機單一值
        /// </summary>
        public string BackupDiskSelectedItem
        {
            get
            {
                return _backupdiskselectedItem;
            }
            set
            {
                _backupdiskselectedItem = value;

                RaisePropertyChanged(() => BackupDiskSelectedItem);
            }
        }

        string _BackupDiskNewItem;

        /// <summary>
        /// 準備儲存的磁碟機單一值
        /// </summary>
        public string BackupDiskNewItem
        {
            get
            {
                return _BackupDiskNewItem;
            }
            set
            {
                _BackupDiskNewItem = value;

                RaisePropertyChanged(() => BackupDiskNewItem);
            }
        }

        /// <summary>
        /// 試卷編號清單
        /// </summary>
        public System.Collections.IEnumerable ExamPaperNoItems
        {
            // Returns the live collection, so the Clear and Add calls in SetExamPaperNoList and
            // the drive handlers show up directly in the bound list.
            get { return _ExamPaperNoList; }
        }

        /// <summary>
        /// 備份磁碟機集合
        /// </summary>
        public System.Collections.IEnumerable BackupDiskItems
        {
            get
            {
                // Filled in the same loop as DiskItems, so the same index points to the same drive
                // in both lists.
                return _BackupDiskDevice;
            }
        }

        /// <summary>
        /// 磁碟機集合
        /// </summary>
        public System.Collections.IEnumerable DiskItems
        {
            get
            {
                return _DiskDevice;
            }
        }

        int _BackupDiskIndex;
        /// <summary>
        /// 準備儲存的備份磁碟機Index值
        /// </summary>
        public int BackupDiskIndex
        {
            get
            {
                return _BackupDiskIndex;
            }
            set
            {
                // The backup drive handlers use -1 as a flag for "no usable backup drive", and
                // ExamPaperNo_Selected checks it before enabling the first exam button. Unlike
                // DiskIndex, negative values are stored as given.
                _BackupDiskIndex = value;
                RaisePropertyChanged(() => BackupDiskIndex);
            }
        }

        /// <summary>
        /// 測驗項目
        /// </summary>
        public string ExamMode
        {
            get
            {
                return _ExamMode;
            }
            set
            {
                if (_ExamMode != value)
                {
                    _ExamMode = value;
                    RaisePropertyChanged(() => ExamMode);
                }
            }
        }

        /// <summary>
        /// 試卷編號
        /// </summary>
        public string SelectExamPaperNo
        {
            get
            {
                return _SelectExamPaperNo;
            }
            set
            {
                _SelectExamPaperNo = value;
                RaisePropertyChanged(() => SelectExamPaperNo);
            }
        }

        /// <summary>
        /// 是否啟用測驗一按鈕
        /// </summary>
        public bool IsEnableFirstExamButton
        {
            get
            {
                return _IsEnableFirstExamButton;
            }
            set
            {
                _IsEnableFirstExamButton = value;
                RaisePropertyChanged(() => IsEnableFirstExamButton);
            }
        }

        /// <summary>
        /// 是否啟用測驗二按鈕
        /// </summary>
        public bool IsEnableSecondExamButton
        {
            get
            {
                return _IsEnableSecondExamButton;
            }
            set
            {
                _IsEnableSecondExamButton = value;
                RaisePropertyChanged(() => IsEnableSecondExamButton);
            }
        }

        /// <summary>
        /// 訊息欄
        /// </summary>
        public string ShowInfoMessage
        {
            get
            {
                return _ShowInfoMessage;
            }
            set
            {
                _ShowInfoMessage = value;
                RaisePropertyChanged(() => ShowInfoMessage);
            }
        }

        /// <summary>
        /// 啟用場次座號
        /// </summary>
        public bool IsEnableIndexSeatNo
        {
            get
            {
                return _IsEnableIndexSeatNo;
            }
            set
            {
                if (_IsEnableIndexSeatNo != value)
                {
                    _IsEnableIndexSeatNo = value;
                    RaisePropertyChanged(() => IsEnableIndexSeatNo);
                }
            }
        }

        /// <summary>
        /// 啟用選取試卷編號
        /// </summary>
        public bool IsEnableExamPaperNoText
        {
            get
            {
                return _IsEnableExamPaperNoText;
            }
            set
            {
                if (_IsEnableExamPaperNoText != value)
                {
                    _IsEnableExamPaperNoText = value;
                    RaisePropertyChanged(() => IsEnableExamPaperNoText);
                }
            }
        }

        /// <summary>
        /// 啟用選擇儲存測驗成果磁碟清單
        /// </summary>
        public bool IsEnableDiskList
        {
            get
            {
                return _IsEnableDiskList;
            }
            set
            {
                if (_IsEnableDiskList != value)
                {
                    _IsEnableDiskList = value;
                    RaisePropertyChanged(() => IsEnableDiskList);
                }
            }
        }

        /// <summary>
        /// 啟用存檔磁碟機
        /// </summary>
        public bool IsEnableSaveDisk
        {
            get
            {
                return _IsEnableSaveDisk;
            }
            set
            {
                if (_IsEnableSaveDisk != value)
                {
                    _IsEnableSaveDisk = value;
                    RaisePropertyChanged(() => IsEnableSaveDisk);
                }
            }
        }

        public ICommand OnFormLoadedCommand
        {
            get
            {
                // Each read wraps the handler in a new RelayCommand with no CanExecute, so whether
                // a button can act is governed only by the IsEnable* properties.
                return new RelayCommand<RoutedEventArgs>(OnLoadedEvent);
            }
        }
        public ICommand SelectExamPaperNoCommand
        {
            get
            {
                return new RelayCommand<SelectionChangedEventArgs>(ExamPaperNo_Selected);
            }
        }

        public ICommand ExamPaperNoTextChangedCommand
        {
            get
            {
                return new RelayCommand<TextChangedEventArgs>(ExamPaperNoTextChanged);
            }
        }


        public ICommand FirstExamCommand
        {
            get
            {
                return new RelayCommand(FirstExamStart);
            }
        }

        public ICommand SecondExamCommand
        {
            get
            {
                return new RelayCommand(SecondExamStart);
            }
        }

        /// <summary>
        /// 磁碟機
        /// </summary>
        public ICommand SelectDiskDeviceCommand
        {
            get
            {
                return new RelayCommand<SelectionChangedEventArgs>(SelectDiskDevice_Selected);
            }
        }


        public ICommand SelectBackupDiskChangedCommand
        {
            get
            {
                // The backup drive box can also be typed into: typed text goes to
                // SelectBackupDiskChanged, while picking from the list goes to
                // SelectBackupDiskDevice_Selected.
                return new RelayCommand<TextChangedEventArgs>(SelectBackupDiskChanged);
            }
        }


        /// <summary>
        /// 磁碟機
        /// </summary>
        public ICommand SelectBackupDiskDeviceCommand
        {
            get
            {
                return new RelayCommand<SelectionChangedEventArgs>(SelectBackupDiskDevice_Selected);
            }
        }

        public ICommand ExitExamCommand
        {
            get
            {
                // Exit ends the whole application, not just this window.
                return new RelayCommand(CloseBasicInfoWindow);
            }
        }


        /// <summary>
        /// Checks a typed backup drive. Empty text, a drive that is not ready, or any exception
        /// sets BackupDiskIndex to -1 and disables the first exam button. A source that is not a
        /// TextBox leaves tb null, and the Trim call then throws into the catch.
        /// </summary>
        private void SelectBackupDiskChanged(TextChangedEventArgs obj)
        {

            TextBox tb = obj.OriginalSource as TextBox;
            try
            {
                if (string.IsNullOrEmpty(tb.Text.Trim()))
                {
                    BackupDiskIndex = -1;
                    IsEnableFirstExamButton = false;
                    ShowInfoMessage = "磁碟機不可輸入空值！";
                    return;
                }
                // DriveInfo accepts a letter or a root such as E or E:\, and its Name is the root,
                // for example E:\, which is stored as the backup path.
                DriveInfo d = new DriveInfo(tb.Text.Trim());

                if (!(d.IsReady))
                {
                    ShowInfoMessage = "此磁碟機尚未準備就緒！";
                    BackupDiskIndex = -1;
                    IsEnableFirstExamButton = false;
                }
                else
                {
                    ExamArgs.BackupSaveExamFilePath = d.Name;
                    // ExamTime is filled only after a paper has been chosen, so the button stays
                    // off until both the drive and the paper are valid.
                    if (ExamTime != string.Empty)
                    {
                        IsEnableFirstExamButton = true;
                        ShowInfoMessage = "點按下列按鈕進行測驗！";
                    }

                }

            }
            catch (Exception ex)
            {
                BackupDiskIndex = -1;
                IsEnableFirstExamButton = false;
                ShowInfoMessage = "無法使用此磁碟機！";
            }
        }
        /// <summary>
        /// Returns true as soon as one character lies between 0x4E00 inclusive and 0x9FFF
        /// exclusive, and false only if no character does. An empty string skips the loop and
        /// returns true; a null argument throws on Length.
        /// </summary>
        public static bool isChinese(string strChinese)
        {
            bool IsChinese = true;
            int length = strChinese.Length;
            int k = 0;

            int strValueHigh = Convert.ToInt32("9fff", 16);
            int strValueLow = Convert.ToInt32("4e00", 16);
            for (int i = 0; i < length; i++)
            {
                // Converting the one-character substring to char and then to int gives the UTF-16
                // code unit at position i.
                k = Convert.ToInt32(Convert.ToChar(strChinese.Substring(i, 1)));
                if (k >= strValueLow && k < strValueHigh)
                {
                    IsChinese = true;
                    break;
                }
                IsChinese = false;
            }
            return IsChinese;
        }

        /// <summary>
        /// Runs the same checks as the typed path, but a null SelectedValue does nothing, and a
        /// source that is not a ComboBox counts as no drive chosen. A ready drive leaves
        /// ShowInfoMessage as it is.
        /// </summary>
        private void SelectBackupDiskDevice_Selected(SelectionChangedEventArgs e)
        {
            try
            {
                ComboBox cmb = e.OriginalSource as ComboBox;
                if (cmb != null)
                {
                    if (cmb.SelectedValue != null)
                    {
                        DriveInfo d = new System.IO.DriveInfo(cmb.SelectedValue.ToString());

                        if (d.IsReady)
                        {
                            ExamArgs.BackupSaveExamFilePath = d.Name;
                            if (ExamTime != string.Empty)
                                IsEnableFirstExamButton = true;
                        }
                        else
                        {
                            BackupDiskIndex = -1;
                            IsEnableFirstExamButton = false;
                            ShowInfoMessage = "此磁碟機尚未準備就緒！";
                        }
                    }
                }
                else
                {
                    BackupDiskIndex = -1;
                    IsEnableFirstExamButton = false;
                    ShowInfoMessage = "請選擇您要存放備份檔案的磁碟機！";
                }
            }
            catch (Exception ex)
            {
                BackupDiskIndex = -1;
                IsEnableFirstExamButton = false;
                ShowInfoMessage = "無法使用此磁碟機！";
            }
        }

        /// <summary>
        /// Chooses where the paper library is read from. On the program's own drive it is the LIB
        /// folder beside the executable; on any other drive it is the mode name plus GRP.CSF\LIB\,
        /// so E:\ with mode CHN gives E:\CHNGRP.CSF\LIB\. Every failure empties the paper list; a
        /// source that is not a ComboBox does nothing.
        /// </summary>
        private void SelectDiskDevice_Selected(SelectionChangedEventArgs e)
        {
            ComboBox cmb = e.OriginalSource as ComboBox;
            try
            {
                if (cmb != null)
                {
                    if (cmb.SelectedValue != null)
                    {
                        // BaseDirectory begins with the drive letter, so its first character
                        // identifies the program's drive. It is compared as a plain case-sensitive
                        // string with the first character of the chosen drive's name.
                        string d = AppDomain.CurrentDomain.BaseDirectory.Substring(0, 1);
                        DriveInfo dr = new DriveInfo(cmb.SelectedValue.ToString());
                        
                        if (dr.IsReady)
                        {
                            if (dr.Name.Substring(0, 1) != d)
                            {
                                if (Directory.Exists(cmb.SelectedValue.ToString() + ExamArgs.ExamMode + "GRP.CSF\\LIB\\"))
                                {
                                    ExamArgs.ExamPaperLibPath = cmb.SelectedValue.ToString() + ExamArgs.ExamMode + "GRP.CSF\\LIB\\";
                                    // SetExamPaperNoList closes the window if the folder holds no
                                    // paper files for the current mode.
                                    SetExamPaperNoList();
                                    ShowInfoMessage = "請選擇試卷！";
                                }
                                else
                                {
                                    _ExamPaperNoList.Clear();
                                    ShowInfoMessage = "找不到試題目錄！請確認lib存放目錄在所選磁碟機的「" + ExamArgs.ExamMode + "GRP.CSF\\LIB\\」目錄下";
                                }
                            }
                            else if (dr.Name.Substring(0, 1) == d)
                            {
                                // Here the folder is not checked first. A missing LIB folder makes
                                // Directory.GetFiles in SetExamPaperNoList throw into the catch
                                // below.
                                ExamArgs.ExamPaperLibPath = AppDomain.CurrentDomain.BaseDirectory + "LIB\\";
                                SetExamPaperNoList();
                                ShowInfoMessage = "請選擇試卷！";
                            }
                        }
                        else
                        {
                            _ExamPaperNoList.Clear();
                            ShowInfoMessage = "此磁碟機尚未準備就緒！";
                        }
                    }
                    else
                    {
                        _ExamPaperNoList.Clear();
                        ShowInfoMessage = "請選擇lib檔存放所在目錄的磁碟機！";
                    }
                }
            }
            catch (Exception ex)
            {
                _ExamPaperNoList.Clear();
                ShowInfoMessage = "無法使用此磁碟機！";
            }
        }

        /// <summary>
        /// 測驗一開始
        /// </summary>
        private void FirstExamStart()
        {
            // The seat code must be exactly four characters that parse as an int: "0312" passes,
            // while "312" and "03a2" fail. The first two characters become ExamIndex and the last
            // two SeatNo, so "0312" gives "03" and "12".
            if (IndexSeatNo == null || IndexSeatNo == string.Empty)
            {
                MessageBox.Show("請輸入場次座號！", "error", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                return;
            }
            else
            {
                int a;
                if (!int.TryParse(IndexSeatNo, out a))
                {
                    MessageBox.Show("場次座號請輸入數字(正整數)！", "error", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                    return;
                }
                else
                {
                    if (IndexSeatNo.Length != 4)
                    {
                        MessageBox.Show("請輸入4個數字(正整數)！", "error", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                        return;
                    }
                }
            }
            ExamArgs.ExamIndex = IndexSeatNo.Substring(0, 2);
            ExamArgs.SeatNo = IndexSeatNo.Substring(2, 2);

            // Stores the seat part as the student's ClassNum. OleDb binds parameters by position,
            // so the three Add calls must stay in the order of the placeholders in the text:
            // ClassNum, Id, StuName.
            OleDbConnection con = new OleDbConnection(dbconbuilder.ConnectionString);

            OleDbCommand cmd = new OleDbCommand();
            cmd.Connection = con;
            con.Open();

            ///存入新的座號
            cmd.CommandText = "update personal_Student set ClassNum=? WHERE Id=@Id AND StuName=@StuName";
            cmd.Parameters.Add("@ClassNum", OleDbType.Integer).Value = ExamArgs.SeatNo;
            cmd.Parameters.Add("@Id", OleDbType.VarChar, 18).Value = ExamArgs.UserID;
            cmd.Parameters.Add("@StuName", OleDbType.VarChar, 20).Value = ExamArgs.UserName;
            cmd.ExecuteNonQuery();
            con.Close();

            // Going through int drops a leading zero, so "05" is shown as "5".
            SeatNo = Convert.ToInt32(ExamArgs.SeatNo).ToString();

            if (SelectExamPaperNo != null && SelectExamPaperNo != string.Empty)
            {

                // Converts minutes to seconds, so "20" becomes "1200".
                ExamArgs.ExamTime = (Convert.ToInt32(ExamTime) * 60).ToString();
                // A Test.reg file in the backup path, named by the mode's first letter (CHN gives
                // CTest.reg), marks a run already started. Its first line was written with
                // WriteLine and ends in \r, so it needs Trim. The second was written with Write
                // and has no line end, so it can be compared directly with SelectExamPaperNo.
                if (File.Exists(ExamArgs.BackupSaveExamFilePath + ExamArgs.ExamMode.Substring(0, 1) + "Test.reg"))
                {
                    StreamReader regReader = new StreamReader(ExamArgs.BackupSaveExamFilePath + ExamArgs.ExamMode.Substring(0, 1) + "Test.reg");
                    string[] regStr = regReader.ReadToEnd().Split('\n');
                    regReader.Close();
                    if (IndexSeatNo == regStr[0].Trim() && regStr[1] == SelectExamPaperNo)
                    {
                        bool test1File = File.Exists(ExamArgs.BackupSaveExamFilePath + ExamArgs.ExamMode.Substring(0, 1) + "TEST-1");
                        bool test2File = File.Exists(ExamArgs.BackupSaveExamFilePath + ExamArgs.ExamMode.Substring(0, 1) + "TEST-2");

                        // Resume case: the test one file exists but the test two file does not.
                        // Score files go from backup to the save path, the mode's scoring program
                        // runs with TestNo 1 and the full exam time as time used, and the results
                        // are copied back to backup. The form then goes straight to test two with
                        // every input locked.
                        if (test1File && !test2File)
                        {
                            CommonFunction.CopyScrFiles(ExamArgs.BackupSaveExamFilePath, ExamArgs.SaveExamFilePath);
                            string scoreExeName = string.Empty;
                            switch (ExamArgs.ExamMode.ToUpper())
                            {
                                case "CHN":
                                    scoreExeName = "ChnToScore.exe";
                                    break;
                                case "JPN":
                                    scoreExeName = "JpnToScore.exe";
                                    break;
                                case "ENG":
                                    scoreExeName = "EngToScore.exe";
                                    break;
                                case "NUM":
                                    scoreExeName = "NumToScore.exe";
                                    break;
                            }
                            ExamArgs.TestNo = "1";
                            ExamArgs.ExamUseTime = ExamArgs.ExamTime;
                            CommonFunction.StartScore(AppDomain.CurrentDomain.BaseDirectory + scoreExeName);
                            CommonFunction.CopyScrFiles(ExamArgs.SaveExamFilePath, ExamArgs.BackupSaveExamFilePath);
                            IsEnableFirstExamButton = false;
                            IsEnableSecondExamButton = true;
                            IsEnableIndexSeatNo = false;
                            IsEnableExamPaperNoText = false;
                            IsEnableDiskList = false;
                            IsEnableSaveDisk = false;
                            MessageBox.Show("您測驗一已完成，請進行測驗二！", "info", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                            return;
                        }
                    }
                }
            }
            else
            {
                MessageBox.Show("請選取或輸入正確的試卷編號！", "error", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                return;
            }
            // Reached for a new run, and also when Test.reg is missing, does not match, or the
            // test files are not in the resume state. The rules text is read from a file beside
            // the executable named by the mode plus examrule, for example CHNexamrule.
            StreamReader sr = new StreamReader(AppDomain.CurrentDomain.BaseDirectory + ExamArgs.ExamMode + "examrule");
            string examRule = sr.ReadToEnd();
            sr.Close();

            MessageBoxResult result = MessageBox.Show(examRule, "注意事項", MessageBoxButton.OKCancel, MessageBoxImage.Asterisk);
            if (result == MessageBoxResult.OK)
            {
                // Overwrites the registration with the seat code and paper number, then copies it
                // to the save path too. The resume check above can then find it on the backup
                // drive on a later attempt.
                StreamWriter sw = new StreamWriter(ExamArgs.BackupSaveExamFilePath + ExamArgs.ExamMode.Substring(0, 1) + "Test.reg", false);
                sw.WriteLine(IndexSeatNo);
                sw.Write(SelectExamPaperNo);
                sw.Close();
                File.Copy(ExamArgs.BackupSaveExamFilePath + ExamArgs.ExamMode.Substring(0, 1) + "Test.reg", ExamArgs.SaveExamFilePath + ExamArgs.ExamMode.Substring(0, 1) + "Test.reg", true);
                IsEnableFirstExamButton = false;
                IsEnableIndexSeatNo = false;
                IsEnableExamPaperNoText = false;
                IsEnableDiskList = false;
                IsEnableSaveDisk = false;
                ExamArgs.TestNo = "1";
                // Repeats the split done before the database update, with the same result.
                ExamArgs.ExamIndex = IndexSeatNo.Substring(0, 2);
                ExamArgs.SeatNo = IndexSeatNo.Substring(2, 2);

                MessageBoxResult result1 = MessageBox.Show("請按[Enter]鍵開始測驗一\r\n\r\n測驗時間為 " + ExamTime + " 分鐘", "測驗開始準備試卷", MessageBoxButton.OKCancel, MessageBoxImage.Asterisk);
                if (result1 == MessageBoxResult.OK)
                {
                    // ShowDialog blocks, so the second exam button is enabled only after the test
                    // one window has closed.
                    StartExam(1);
                    IsEnableSecondExamButton = true;
                }
                else
                {
                    // Cancelling here unlocks the inputs again, but the Test.reg just written
                    // stays on disk.
                    IsEnableFirstExamButton = true;
                    IsEnableIndexSeatNo = true;
                    IsEnableExamPaperNoText = true;
                    IsEnableDiskList = true;
                    IsEnableSaveDisk = true;
                }
            }

        }

        /// <summary>
        /// 測驗二開始
        /// </summary>
        private void SecondExamStart()
        {
            // Only the paper number is checked here. The button is disabled before the exam opens,
            // so test two cannot be started twice from this window.
            if (SelectExamPaperNo != null && SelectExamPaperNo != string.Empty)
            {
                MessageBoxResult result1 = MessageBox.Show("請按[Enter]鍵開始測驗二\r\n\r\n測驗時間為 " + ExamTime + " 分鐘", "測驗開始準備試卷", MessageBoxButton.OKCancel, MessageBoxImage.Asterisk);
                if (result1 == MessageBoxResult.OK)
                {
                    IsEnableSecondExamButton = false;
                    ExamArgs.TestNo = "2";
                    StartExam(2);
                }
            }
            else
            {
                MessageBox.Show("請選取或輸入正確的試卷編號！", "error", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                return;
            }
        }

        private void StartExam(int index)
        {
            // In WindowMode 1 or 2, TrainSeatNo and TrainUserName must be filled and the seat must
            // parse as an int. Each failed check shows its own message, and any failure means no
            // exam window opens. Other modes skip these checks.
            int errorCount = 0;

            if (ExamArgs.WindowMode == "1" || ExamArgs.WindowMode == "2")
            {
                if (TrainSeatNo.Trim().Length == 0)
                {
                    errorCount++;
                    MessageBox.Show("請填寫座號！");
                }
                else
                {
                    try
                    {
                        Convert.ToInt32(TrainSeatNo.Trim());
                    }
                    catch (Exception ex)
                    {
                        errorCount++;
                        MessageBox.Show("座號請填寫數字！");
                    }
                }
                if (TrainUserName.Trim().Length == 0)
                {
                    errorCount++;
                    MessageBox.Show("請填寫姓名！");
                }

            }
            if (errorCount == 0)
            {
                // Each exam form opens modally, and only the CHN form gets this window as its
                // owner. A mode outside the four cases opens nothing.
                switch (ExamArgs.ExamMode.ToUpper())
                {
                    case "CHN":
                        new Views.Cht.Cht_Exam() { Owner = win }.ShowDialog();
                        break;
                    case "JPN":
                        new JPN_ExamForm().ShowDialog();
                        break;
                    case "NUM":
                        new NUM_ExamForm().ShowDialog();
                        break;
                    case "ENG":
                        new ENG_ExamForm().ShowDialog();
                        break;
                }
            }
        }

        /// <summary>
        /// 試卷編號文字方塊改變事件
        /// 用來驗證輸入的試卷編號是否合法
        /// </summary>
        /// <param name="obj"></param>
        private void ExamPaperNoTextChanged(TextChangedEventArgs obj)
        {
            // This handler only clears state and never sets a paper. Empty text clears the time
            // and paper and disables the first exam button. Text shorter than four characters or
            // not an int, such as "123" or "12ab", clears the time and paper but leaves the button
            // as it was.
            try
            {
                TextBox tb = obj.OriginalSource as TextBox;
                if (string.IsNullOrEmpty(tb.Text.Trim()))
                {
                    ExamTime = string.Empty;
                    SelectExamPaperNo = string.Empty;
                    IsEnableFirstExamButton = false;
                }
                else
                {
                    int c;
                    if (tb.Text.Trim().Length < 4 || !int.TryParse(tb.Text.Trim(), out c))
                    {

                        ExamTime = string.Empty;
                        SelectExamPaperNo = string.Empty;
                    }
                }
            }
            catch (Exception ex)
            {
                ExamTime = string.Empty;
                SelectExamPaperNo = string.Empty;
                IsEnableFirstExamButton = false;
            }
        }

        /// <summary>
        /// 試卷編號選取事項
        /// </summary>
        /// <param name="e"></param>
        private void ExamPaperNo_Selected(SelectionChangedEventArgs e)
        {
            // Turns the chosen four-digit number into a paper code and reads its time limit from
            // the matching .ini file.
            ComboBox cmb = e.OriginalSource as ComboBox;
            if (cmb != null)
            {
                if (cmb.SelectedValue != null)
                {
                    int a;
                    if (!int.TryParse(cmb.SelectedValue.ToString(), out a))
                    {
                        ExamTime = string.Empty;
                        SelectExamPaperNo = string.Empty;
                        MessageBox.Show("試卷請輸入數字(正整數)！", "error", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                        return;
                    }
                    // Adds the mode as a prefix: mode CHN with selection 1234 gives CHN-1234. That
                    // code names both the .ini read below and the value kept in
                    // ExamArgs.ExamPaperNo.
                    SelectExamPaperNo = ExamArgs.ExamMode + "-" + cmb.SelectedValue.ToString();
                    ExamArgs.ExamPaperNo = SelectExamPaperNo;

                    if (File.Exists(ExamArgs.ExamPaperLibPath + SelectExamPaperNo + ".ini"))
                    {
                        StreamReader sr = null;
                        string strLine = string.Empty;
                        // The limit in minutes sits in two fixed characters whose place differs by
                        // mode. For CHN they start at index 10 of the first line; for JPN, at
                        // index 11 of the helper's result; for NUM and ENG, at index 2 after
                        // decryption. Going through int drops a leading zero.
                        switch (ExamArgs.ExamMode.ToUpper())
                        {
                            case "CHN":
                                sr = new StreamReader(ExamArgs.ExamPaperLibPath + SelectExamPaperNo + ".ini", Encoding.GetEncoding("big5"));
                                strLine = sr.ReadLine();
                                sr.Close();
                                ExamTime = Convert.ToInt32(strLine.Substring(10, 2)).ToString();
                                break;
                            case "JPN":
                                strLine = JpnIniLibDecrypt.GetIniData(ExamArgs.ExamPaperLibPath + SelectExamPaperNo + ".ini");
                                ExamTime = Convert.ToInt32(strLine.Substring(11, 2)).ToString();
                                break;
                            case "NUM":
                            case "ENG":
                                sr = new StreamReader(ExamArgs.ExamPaperLibPath + SelectExamPaperNo + ".ini", Encoding.GetEncoding("big5"));
                                strLine = sr.ReadLine();
                                sr.Close();
                                strLine = EnDecrypt.Decrypt(strLine);
                                ExamTime = Convert.ToInt32(strLine.Substring(2, 2)).ToString();
                                break;
                        }
                        // Converts minutes to seconds for ExamArgs, so 20 gives 1200. The first
                        // exam button is enabled only if no backup drive handler has set
                        // BackupDiskIndex to -1.
                        ExamArgs.ExamTime = (Convert.ToInt32(ExamTime) * 60).ToString();
                        if (BackupDiskIndex != -1)
                            IsEnableFirstExamButton = true;
                    }
                    else
                    {
                        // Without the .ini no time limit is known, so the first exam button stays
                        // off, though SelectExamPaperNo keeps the new code.
                        MessageBox.Show("找不到試卷所需的ini檔！");
                        IsEnableFirstExamButton = false;
                    }
                }
                else
                {
                    // Clearing the time also stops the backup drive handlers from enabling the
                    // first exam button.
                    ExamTime = string.Empty;
                    SelectExamPaperNo = string.Empty;
                    IsEnableFirstExamButton = false;
                }
            }
            else
            {
                ExamTime = string.Empty;
                SelectExamPaperNo = string.Empty;
                IsEnableFirstExamButton = false;
            }
        }

        /// <summary>
        /// 當視窗建立載入時 負責初始化資料
        /// </summary>
        /// <param name="e"></param>
        private void OnLoadedEvent(RoutedEventArgs e)
        {
            OleDbConnection con = null;
            try
            {
                // The window is kept as the owner for the CHN exam and so SetExamPaperNoList can
                // close it. It is taken from the event source, so it is null if the event came
                // from another element.
                win = e.OriginalSource as Window;
                con = new OleDbConnection(dbconbuilder.ConnectionString);

                OleDbCommand cmd = new OleDbCommand();
                cmd.Connection = con;
                con.Open();

                ///如身分證或姓名找不到任一則新增
                cmd.CommandText = "SELECT * FROM Personal_Student WHERE Id=@Id AND StuName=@StuName AND ClassNum=@ClassNum";
                // Looks up the candidate by the Id, name and seat number held in ExamArgs.
                cmd.Parameters.Add("@Id", OleDbType.VarChar, 18).Value = ExamArgs.UserID;
                cmd.Parameters.Add("@StuName", OleDbType.VarChar, 20).Value = ExamArgs.UserName;
                cmd.Parameters.Add("@ClassNum", OleDbType.Integer).Value = ExamArgs.SeatNo;

                OleDbDataAdapter oda = new OleDbDataAdapter(cmd);
                DataTable dt = new DataTable();
                oda.Fill(dt);
                // If no row matches, one is inserted and the select is run again, so dt holds the
                // candidate's row for the display step below. If a row exists, it is only flagged
                // as the current user. OleDb binds by position, so the three select parameters
                // fill the insert's three ?; those added below lie past the last one.
                if (dt.Rows.Count == 0)
                {
                    cmd.CommandText = "Insert Into Personal_Student(Id,StuName,ClassNum,CurrentUser)values(?,?,?,true)";
                    cmd.Parameters.Add("@ClassNum", OleDbType.VarChar, 3).Value = ExamArgs.SeatNo;
                    cmd.Parameters.Add("@CurrentUser", OleDbType.Boolean).Value = true;

                    cmd.ExecuteNonQuery();
                    // Clearing before refilling leaves dt holding only the rows of the new select.
                    dt.Clear();

                    cmd.CommandText = "SELECT * FROM Personal_Student WHERE Id=@Id AND StuName=@StuName AND ClassNum=@ClassNum";
                    oda = new OleDbDataAdapter(cmd);
                    oda.Fill(dt);
                }
                else
                {
                    ///更新CurrentUser為現在狀態
                    cmd.CommandText = "update personal_Student set CurrentUser=true WHERE Id=@Id AND StuName=@StuName AND ClassNum=@ClassNum";
                    cmd.ExecuteNonQuery();
                }
                con.Close();

                #region 讀取軟體目錄
                // The second line of Version.ini is read as key=value, and the four characters
                // after the first '=' are kept: "Dir=1234" gives softDirectory "Keyin1234.csf".
                // Lines are split on \r\n only.
                StreamReader sr1 = new StreamReader(AppDomain.CurrentDomain.BaseDirectory + "Version.ini");
                string[] strAry1 = sr1.ReadToEnd().Split(new string[] { "\r\n" }, StringSplitOptions.None);
                sr1.Close();
                strAry1[1] = strAry1[1].Substring(strAry1[1].IndexOf("=") + 1, 4);

                softDirectory = "Keyin" + strAry1[1] + ".csf";
                #endregion End 讀取軟體目錄

                // For this one UserID the shown fields come straight from ExamArgs. For any other
                // ID they come from the database row, and stay unset if no row was read.
                if (ExamArgs.UserID != "A234567890")
                {
                    if (dt.Rows.Count > 0)
                    {
                        UserName = dt.Rows[0]["StuName"].ToString();
                        SeatNo = dt.Rows[0]["ClassNum"].ToString();
                        UserID = dt.Rows[0]["Id"].ToString();
                    }
                }
                else
                {
                    UserID = ExamArgs.UserID;
                    UserName = ExamArgs.UserName;
                    SeatNo = ExamArgs.SeatNo;
                }
                // Must be set before SetExamPaperNoList, whose file pattern reads the ExamMode
                // property rather than ExamArgs.
                ExamMode = ExamArgs.ExamMode;
                SetExamTitle();

                // Keeps the session digits from a saved registration and replaces the seat digits
                // with the current seat padded to two digits: a saved "0312" with SeatNo "7" gives
                // "0307". Without a registration the default "0101" gives "0107". A SeatNo that is
                // not an int throws into the catch below.
                if (File.Exists(ExamArgs.BackupSaveExamFilePath + ExamArgs.ExamMode.Substring(0, 1) + "Test.reg"))
                {
                    StreamReader regReader = new StreamReader(ExamArgs.BackupSaveExamFilePath + ExamArgs.ExamMode.Substring(0, 1) + "Test.reg");
                    string[] regStr = regReader.ReadToEnd().Split('\n');
                    regReader.Close();
                    IndexSeatNo = regStr[0].Substring(0, 2) + string.Format("{0:D2}", Convert.ToInt32(SeatNo));
                }
                else
                {
                    IndexSeatNo = this.IndexSeatNo.Substring(0, 2) + string.Format("{0:D2}", Convert.ToInt32(SeatNo));
                }
                // Lists papers from ExamArgs.ExamPaperLibPath as it stands when the window loads.
                SetExamPaperNoList();

                #region 載入磁碟
                DriveInfo[] dr = DriveInfo.GetDrives();
                string exeLocation = AppDomain.CurrentDomain.BaseDirectory.Substring(0, 1);
                int diskIndex = 0;
                // Only fixed, network and removable drives are offered, and each is added to both
                // lists. diskIndex counts only those drives, so it matches the item's position:
                // with C:\, D:\ and E:\ listed and the program on D:, both indexes start at 1. If
                // no listed drive holds the program, both stay 0.
                for (int i = 0; i < dr.Length; i++)
                {
                    ///判斷是否為磁碟機類型才加入
                    if (dr[i].DriveType == DriveType.Fixed || dr[i].DriveType == DriveType.Network || dr[i].DriveType == DriveType.Removable)
                    {
                        _DiskDevice.Add(dr[i].Name);
                        _BackupDiskDevice.Add(dr[i].Name);

                        if (dr[i].Name.Substring(0, 1) == exeLocation)
                        {
                            DiskIndex = diskIndex;
                            BackupDiskIndex = diskIndex;
                            Cdiskindex = diskIndex;
                        }
                        diskIndex++;
                    }
                }
                DisableCloseButton(e);
                #endregion
                // The backup path starts as the drive selected above. With an empty list the
                // indexer throws, and the catch shows the error.
                ExamArgs.BackupSaveExamFilePath = _BackupDiskDevice[BackupDiskIndex];

            }
            catch (Exception ex)
            {
                // Any failure during loading shows and logs the full exception text, and the steps
                // after the failing one are skipped.
                if (con != null) con.Close();
                MessageBox.Show(ex.ToString());
                logger.Debug(ex.ToString());
            }

        }

        private void SetExamPaperNoList()
        {
            _ExamPaperNoList.Clear();
            // The paper number is the four characters after the first four of the file name, so
            // CHN-1234.LIB yields 1234.
            string[] eList = Directory.GetFiles(ExamArgs.ExamPaperLibPath, ExamMode + "-*.LIB");
            if (eList.Length > 0)
            {
                foreach (string a in eList)
                {
                    _ExamPaperNoList.Add(a.Substring(a.LastIndexOf("\\") + 1).Substring(4, 4));
                }
            }
            else//當lib目錄下找不到試卷檔而關閉程式
            {
                MessageBox.Show("系統發生錯誤，找不到試卷檔！", "Error", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                // Closes the window when no paper files exist; win is set in OnLoadedEvent.
                win.Close();
            }
        }

        private void SetExamTitle()
        {
            // A mode outside these four leaves ExamTitle unchanged.
            switch (ExamArgs.ExamMode.ToUpper())
            {
                case "CHN":
                    ExamTitle = "中文輸入技能認證";
                    break;
                case "JPN":
                    ExamTitle = "日文輸入技能認證";
                    break;
                case "ENG":
                    ExamTitle = "英文輸入技能認證";
                    break;
                case "NUM":
                    ExamTitle = "數字輸入技能認證";
                    break;
            }
        }

        private void CloseBasicInfoWindow()
        {
            // Ends the application with exit code 0, closing every window, not only this one.
            System.Windows.Application.Current.Shutdown(0);
        }
        #endregion End Property(屬性)
    }
}
