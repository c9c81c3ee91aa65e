/*
 * Drives a WPF window for Chinese typing practice and certification. On load it reads
 * ExamArgs.SoftVersion and ExamArgs.WindowMode to set the title, fill the time and paper lists,
 * and arm a countdown held in base members such as timescountdown and dispatcherTimer. Picking a
 * paper loads its lines, either from fixed 64-byte records of a .LIB file run through CVL, or from
 * a .cus text file run through CusFileDecrypt. Key and focus commands track the caret line to
 * scroll the reference document and, in mode "2", to end the session. EndExamEvent writes the
 * typed text to a CTEST file, and StartScore runs the external scorer, shows or uploads results
 * and closes the window.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Input;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using KeyinWindow.Model;
using System.Windows;
using System.Windows.Controls;
using System.IO;

namespace KeyinWindow.ViewModel {
    public class ChtViewModel : CommonViewModel {

        /// <summary>
        /// The window that raised the Loaded event, captured in OnLoadedEvent. BindExamPaperNoList,
        /// EndExamEvent and StartScore hide or close it, so those paths rely on the load having run
        /// first.
        /// </summary>
        Window win;
        private string _ExamTitle;
        private string _ExamAreaText;
        private string _KeyinMethod;
        private List<SelectTotalExamTimeDataItem> _SelectTotalExamTime;
        private List<ExamPaperNoListItem> _ExamPaperNoList;
        private string _ExamPaperNo;
        private string _ExamTime;
        private List<ExamPaperLineContent> _ExamPaperContent;
        /// <summary>
        /// Work-area size is sampled once, when the view model is built, and is not updated if the
        /// screen changes later.
        /// </summary>
        private double _ScreenHeight = SystemParameters.WorkArea.Height;
        private double _ScreenWidth = SystemParameters.WorkArea.Width;
        /// <summary>
        /// Height of each pane when two panes share the screen. For example, a work area 1040 high
        /// gives (1040 - 145) / 2 = 447.5.
        /// </summary>
        private double _Double_ExamAreaHeight = (SystemParameters.WorkArea.Height - 145) / 2;
        /// <summary>
        /// Height of the single pane. With the same 1040-high work area this gives 1040 - 150 =
        /// 890.
        /// </summary>
        private double _Single_ExamAreaHeight = SystemParameters.WorkArea.Height - 150;
        /// <summary>
        /// Fixed lower bound on the exam area's height, exposed read-only through
        /// MinExamAreaHeight.
        /// </summary>
        private double _MinExamAreaHeight = 311;
        private bool _UserShouldEditValueNow;
        private Visibility _IsShowMessage = Visibility.Hidden;

        public ChtViewModel() {
        }

        /// <summary>
        /// This setter and the other string and double setters raise PropertyChanged only when the
        /// value really changes. The list, Visibility and bool setters below raise it on every
        /// assignment.
        /// </summary>
        public string ExamTitle {
            get { return _ExamTitle; }
            set {
                if (_ExamTitle != value) {
                    _ExamTitle = value;
                    RaisePropertyChanged(() => this.ExamTitle);
                }
            }
        }

        public double ScreenHeight {
            get {
                return _ScreenHeight;
            }
            set {
                if (_ScreenHeight != value) {
                    _ScreenHeight = value;
                    RaisePropertyChanged(() => this.ScreenHeight);
                }
            }
        }

        public double ScreenWidth {
            get {
                return _ScreenWidth;
            }
            set {
                if (_ScreenWidth != value) {
                    _ScreenWidth = value;
                    RaisePropertyChanged(() => this.ScreenWidth);
                }
            }
        }

        public double Double_ExamAreaHeight {
            get {
                return _Double_ExamAreaHeight;
            }
            set {
                if (_Double_ExamAreaHeight != value) {
                    _Double_ExamAreaHeight = value;
                    RaisePropertyChanged(() => this.Double_ExamAreaHeight);
                }
            }
        }

        public double Single_ExamAreaHeight {
            get {
                return _Single_ExamAreaHeight;
            }
            set {
                if (_Single_ExamAreaHeight != value) {
                    _Single_ExamAreaHeight = value;
                    RaisePropertyChanged(() => this.Single_ExamAreaHeight);
                }
            }
        }

        public double MinExamAreaHeight {
            get { return _MinExamAreaHeight; }
        }

        public string ExamAreaText {
            get {
                return _ExamAreaText;
            }
            set {
                if (_ExamAreaText != value) {
                    _ExamAreaText = value;
                    RaisePropertyChanged(() => this.ExamAreaText);
                }
            }
        }

        public string KeyinMethod {
            get {
                return _KeyinMethod;
            }
            set {
                if (_KeyinMethod != value) {
                    _KeyinMethod = value;
                    RaisePropertyChanged(() => this.KeyinMethod);
                }
            }
        }

        /// <summary>
        /// Replaced as a whole list by InitialExamTimeList. OnLoadedEvent reads index 2 of it as
        /// the default time.
        /// </summary>
        public List<SelectTotalExamTimeDataItem> SelectTotalExamTime {
            get {
                return _SelectTotalExamTime;
            }
            set {
                _SelectTotalExamTime = value;
                RaisePropertyChanged(() => this.SelectTotalExamTime);
            }
        }

        public List<ExamPaperNoListItem> ExamPaperNoList {
            get {
                return _ExamPaperNoList;
            }
            set {
                _ExamPaperNoList = value;
                RaisePropertyChanged(() => this.ExamPaperNoList);
            }
        }

        public Visibility IsShowMessage {
            get {
                return _IsShowMessage;
            }
            set {
                _IsShowMessage = value;
                RaisePropertyChanged(() => this.IsShowMessage);
            }
        }

        public string ExamPaperNo {
            get {
                return _ExamPaperNo;
            }
            set {
                _ExamPaperNo = value;
                RaisePropertyChanged(() => this.ExamPaperNo);
            }
        }

        public string ExamTime {
            get {
                return _ExamTime;
            }
            set {
                _ExamTime = value;
                RaisePropertyChanged(() => this.ExamTime);
            }
        }

        /// <summary>
        /// Holds one item per paper line. A null value means no paper has been picked yet, and
        /// StartExamEvent checks for that before starting.
        /// </summary>
        public List<ExamPaperLineContent> ExamPaperContent {
            get {
                return _ExamPaperContent;
            }
            set {
                _ExamPaperContent = value;
                RaisePropertyChanged(() => this.ExamPaperContent);
            }
        }

        /// <summary>
        /// Set to true at the moment the countdown starts, in StartExamEvent and in the
        /// certification branches of OnLoadedEvent.
        /// </summary>
        public bool UserShouldEditValueNow {
            get { return _UserShouldEditValueNow; }
            set {
                _UserShouldEditValueNow = value;
                RaisePropertyChanged(() => this.UserShouldEditValueNow);
            }
        }

        /// <summary>
        /// Each read of a command property builds a new RelayCommand, so bindings that read it
        /// twice get two separate instances.
        /// </summary>
        public ICommand OnKeyUpCommand {
            get { return new RelayCommand<KeyEventArgs>(OnKeyUpEvent); }
        }

        public ICommand OnKeyDownCommand {
            get { return new RelayCommand<KeyEventArgs>(OnKeyDownEvent); }
        }

        public ICommand OnKeyPressCommand {
            get {
                return new RelayCommand<KeyEventArgs>(OnKeyPressEvent);
            }
        }

        private void OnKeyPressEvent(KeyEventArgs obj) {
        }

        public ICommand OnExamAreaGotFocusCommand {
            get {
                return new RelayCommand<RoutedEventArgs>(OnExamAreaGotFocus);
            }
        }

        public ICommand OnFormLoadedCommand {
            get {
                return new RelayCommand<RoutedEventArgs>(OnLoadedEvent);
            }
        }

        public ICommand StartExamCommand {
            get {
                return new RelayCommand(StartExamEvent);
            }
        }

        public ICommand SelectExamTimeCommand {
            get {
                return new RelayCommand<SelectionChangedEventArgs>(SelectExamTimeEvent);
            }
        }

        public ICommand EndExamCommand {
            get {
                return new RelayCommand(EndExamEvent);
            }
        }

        public ICommand SelectExamPaperNoCommand {
            get {
                return new RelayCommand<SelectionChangedEventArgs>(SelectExamPaperNoEvent);
            }
        }

        public ICommand OnTextChangedCommand {
            get {
                return new RelayCommand<TextChangedEventArgs>(ExamAreaTextChanged);
            }
        }

        /// <summary>
        /// Uses only the first entry of AddedItems. The chosen minutes become seconds in both
        /// timescountdown and ExamArgs.ExamTime. For example, picking 15 gives 900, shown as "15 分
        /// 0 秒".
        /// </summary>
        private void SelectExamTimeEvent(SelectionChangedEventArgs e) {
            SelectTotalExamTimeDataItem selectItem = (SelectTotalExamTimeDataItem)e.AddedItems[0];
            timescountdown = selectItem.min;
            timescountdown = timescountdown * 60;
            ExamArgs.ExamTime = timescountdown.ToString();
            TimesCountdown = string.Format("{0} 分 {1} 秒", (timescountdown / 60), (timescountdown % 60));
            TotalExamTime = TimesCountdown;
        }

        /// <summary>
        /// The selected item's text is the paper key that ExamPaperDecrypt splits. In LIB modes it
        /// looks like "CHN-0123-1"; in mode "0" it is the .cus file name without its extension.
        /// </summary>
        private void SelectExamPaperNoEvent(SelectionChangedEventArgs e) {
            ExamPaperNoListItem paperNoItem = (ExamPaperNoListItem)e.AddedItems[0];
            ExamPaperDecrypt(paperNoItem.examPaperNoItem);
        }

        /// <summary>
        /// Builds ExamPaperContent for the chosen paper and records its number in ExamArgs.
        /// lineBlankLen is the index of the last extra record, so SoftVersion "1" yields 10 lines
        /// and "3" yields 20. Any other version leaves it at 0 and yields a single line.
        /// </summary>
        private void ExamPaperDecrypt(string exampaperno) {
            List<ExamPaperLineContent> paperContent = new List<ExamPaperLineContent>();
            int lineBlankLen = 0;
            if (ExamArgs.SoftVersion == "1") {
                lineBlankLen = 9;
            }
            else if (ExamArgs.SoftVersion == "3") {
                lineBlankLen = 19;
            }
            string libStr = string.Empty;
            // For LIB modes the key splits on '-'. For example, "CHN-0123-2" gives the parts
            // "CHN", "0123" and "2", which read CHN-0123.LIB and set ExamArgs.TestNo to "2". Fewer
            // than three parts would throw when indexing arr_str.
            if (ExamArgs.WindowMode != "0") {
                string[] arr_str = exampaperno.Split('-');
                libStr = ExamArgs.ExamPaperLibPath + arr_str[0] + "-" + arr_str[1] + ".LIB";
                StreamReader sr = new StreamReader(libStr, System.Text.Encoding.GetEncoding("big5"));
                // The file text is turned back into Big5 bytes so that records can be sliced by
                // byte offset rather than by character.
                byte[] bytebuffs = System.Text.Encoding.GetEncoding("big5").GetBytes(sr.ReadToEnd());
                sr.Close();
                ExamArgs.ExamPaperNo = arr_str[0] + "-" + arr_str[1];
                ExamPaperNo = ExamArgs.ExamPaperNo + "-" + arr_str[2];
                ExamArgs.TestNo = arr_str[2];
                int trialNo = System.Convert.ToInt32(arr_str[2]);
                StringBuilder sb = new StringBuilder();
                // Trial 1 reads 64-byte records starting at offset 64. With lineBlankLen 9 the
                // loop runs i = 64, 128, … 640, which is 10 records. With 19 it runs up to 1280,
                // which is 20 records.
                if (trialNo == 1) {
                    for (int i = 64; i <= (lineBlankLen + 1) * 64; i += 64) {
                        paperContent.Add(new ExamPaperLineContent(this.CVL(System.Text.Encoding.GetEncoding("big5").GetString(bytebuffs, i, 64))));
                    }
                }
                else if (trialNo == 2) {
                    // Trial 2 starts at byte 2944 and reads lineBlankLen + 1 records. With 9 that
                    // is up to offset 3520; with 19 it is up to 4160. A file shorter than the last
                    // offset plus 64 makes GetString throw.
                    for (int i = 2944; i <= 2944 + (lineBlankLen) * 64; i += 64) {
                        paperContent.Add(new ExamPaperLineContent(this.CVL(System.Text.Encoding.GetEncoding("big5").GetString(bytebuffs, i, 64))));
                    }
                }

            }
            else {
                // Mode "0" uses the key unchanged as both the paper number and the .cus file name.
                // Every text line of that file becomes one paper line.
                ExamArgs.ExamPaperNo = exampaperno;
                ExamPaperNo = exampaperno;
                libStr = ExamArgs.ExamPaperLibPath + exampaperno + ".cus";
                StreamReader sr = new StreamReader(libStr, System.Text.Encoding.GetEncoding("big5"));
                // The finally block closes the reader even if decoding a line throws. The
                // exception itself still propagates to the selection handler.
                try {
                    while (sr.Peek() >= 0) {
                        paperContent.Add(new ExamPaperLineContent(CusFileDecrypt(sr.ReadLine())));
                    }
                }
                finally {
                    sr.Close();
                }
            }

            ExamPaperContent = paperContent;

        }

        /// <summary>
        /// Reads the line in 20-character fields, parses each as a double, and scales it by the
        /// fixed constants. It then divides by the field's 1-based position, so the second field is
        /// divided by 2 and the third by 3. The rounded result goes through Chr to give one
        /// character. A line whose length is not a multiple of 20 makes Substring throw on the last
        /// field.
        /// </summary>
        private string CusFileDecrypt(string str) {
            int position = 1;
            char[] field = new char[20];
            double code = 0;
            string result = string.Empty;
            for (int i = 0; i < str.Length; i += 20) {
                field = str.Substring(i, 20).ToCharArray();
                code = System.Convert.ToDouble(new string(field));
                code = code / 0.15831564879 * 18.1897345715 / 0.894487964315768 / position;
                result += Chr(System.Convert.ToInt32(code));
                position++;
            }

            return result;
        }
        #region VB Function

        /// <summary>
        /// Codes 0–127 convert straight to a char. Larger codes decode through Big5: values up to
        /// 255 as a single byte, and anything else as high byte then low byte. For example, 0xB0C1
        /// becomes the bytes 0xB0 and 0xC1. Only the first decoded char is returned.
        /// </summary>
        public static char Chr(int CharCode) {
            if (CharCode >= 0 && CharCode <= 127) {
                return Convert.ToChar(CharCode);
            }
            else {
                try {
                    System.Text.Encoding msgEncode = System.Text.Encoding.GetEncoding("big5");
                    char[] chars = new char[2];
                    byte[] bytes = new byte[2];
                    System.Text.Decoder decoder = msgEncode.GetDecoder();
                    if (CharCode >= 0 && CharCode <= 255) {
                        bytes[0] = (byte)(CharCode & 255);
                        decoder.GetChars(bytes, 0, 1, chars, 0);
                    }
                    else {
                        bytes[0] = (byte)((CharCode & 65280) >> 8);
                        bytes[1] = (byte)(CharCode & 255);
                        decoder.GetChars(bytes, 0, 2, chars, 0);
                    }
                    return chars[0];
                }
                catch (Exception ex) {
                    throw ex;
                }
            }
        }
        #endregion


        /// <summary>
        /// Key down, key up and focus all funnel into getTextLineNumber, so the caret's line is
        /// recomputed after every key and on entry to the area.
        /// </summary>
        private void OnKeyDownEvent(KeyEventArgs e) {
            getTextLineNumber(e);
        }

        private void OnKeyUpEvent(KeyEventArgs e) {
            getTextLineNumber(e);
        }

        private void OnExamAreaGotFocus(RoutedEventArgs e) {
            getTextLineNumber(e);
        }

        /// <summary>
        /// Finds the TextBox by the event argument's runtime type name. If the source is not a
        /// TextBox, b stays null and is passed to CaretBehavior as is. ExamAreaLineIndex is
        /// 1-based, while ListBoxIndex is the 0-based index of the same line.
        /// </summary>
        private void getTextLineNumber(object e) {
            //在輸入及查看原文中都要記算出當行是屬於多少行，只需要知道目前是第幾行即可
            //將取出當行的行數後，使用switch來區分位置，根據位置加重的需要進行相關的操作
            TextBox b = null;
            switch (e.GetType().Name) {
                case "KeyEventArgs":
                    b = ((KeyEventArgs)e).OriginalSource as TextBox;
                    break;
                case "RoutedEventArgs":
                    b = ((RoutedEventArgs)e).OriginalSource as TextBox;
                    break;
                case "TextChangedEventArgs":
                    b = ((TextChangedEventArgs)e).OriginalSource as TextBox;
                    break;
            }

            ExamAreaLineIndex = KeyinWindow.Model.CaretBehavior.GetLineIndex(b) + 1;
            ListBoxIndex = KeyinWindow.Model.CaretBehavior.GetLineIndex(b);
            ExamAreaLineIndex = KeyinWindow.Model.CaretBehavior.GetLineIndex(b) + 1;
            if (ExamArgs.WindowMode == "2" && ExamArgs.SoftVersion == "1") {
                if (ExamAreaLineIndex > 10) {
                    ExamAreaText = b.Text;
                    EndExamEvent();
                }
            }
            else if (ExamArgs.WindowMode == "2" && ExamArgs.SoftVersion == "3") {
                if (ExamAreaLineIndex > 20) {
                    ExamAreaText = b.Text;
                    EndExamEvent();
                }
            }

            if (htmldoc != null) {
                switch (ExamAreaLineIndex) {
                    case 1:
                        htmldoc.parentWindow.scrollTo(0, 0);
                        break;
                    case 7:
                        htmldoc.parentWindow.scrollTo(0, 250);
                        break;
                    case 15:
                        htmldoc.parentWindow.scrollTo(0, 530);
                        break;
                    case 19:
                        htmldoc.parentWindow.scrollTo(0, 600);
                        break;
                    default:
                        break;
                }
            }
        }

        private void ExamAreaTextChanged(TextChangedEventArgs e) {
        }

        /// <summary>
        /// Sets up the window once it has loaded. Any exception is shown in a message box and
        /// logged, which leaves the window in whatever state it had reached.
        /// </summary>
        private void OnLoadedEvent(RoutedEventArgs e) {

            try {
                // win must be set before the branches below, because BindExamPaperNoList, reached
                // through InitialExamTimeList, closes it when no paper files exist.
                win = e.OriginalSource as Window;

                SetExamWindowPositionAndSize(win);
                IsEnableExamArea = false;
                ExamAreaText = string.Empty;

                // ExamArgs.ExamTime is in seconds. For example, "1800" is shown as "30 分 0 秒"; a
                // non-numeric value throws and lands in the catch.
                ExamTime = Convert.ToInt32(ExamArgs.ExamTime) / 60 + " 分 " + Convert.ToInt32(ExamArgs.ExamTime) % 60 + " 秒";
                ExamPaperNo = ExamArgs.ExamPaperNo + "-" + ExamArgs.TestNo;
                //CSF真人練習，以CSF姓名呈現
                TrainUserName = ExamArgs.UserName;
                if (ExamArgs.UserName != "BELVIFEN") {
                    TrainUserName = ExamArgs.UserName;
                }
                else {
                    TrainUserName = "BELVIFEN";
                }
                if (ExamArgs.SeatNo != "1") {
                    TrainSeatNo = ExamArgs.SeatNo;
                }
                else {
                    TrainSeatNo = "1";
                }
                // Pads a one-character seat number with a leading zero, so "5" becomes "05".
                // TrainSeatNo was already assigned above, so the box shows the unpadded value.
                if (ExamArgs.SeatNo.Trim().Length < 2) {
                    ExamArgs.SeatNo = "0" + ExamArgs.SeatNo;
                }

                switch (ExamArgs.SoftVersion) {
                    case "1":
                        switch (ExamArgs.WindowMode) {
                            case "0":
                            case "2":
                                if (ExamArgs.WindowMode == "0") {
                                    ExamTitle = "中文輸入單機版(雙視窗自訂題庫練習)";
                                }
                                else {
                                    ExamTitle = "中文輸入單機版(雙視窗)";
                                }
                                // InitialExamTimeList must run before the indexing on the next
                                // line. Index 2 of its list is 10 minutes, so practice modes
                                // default to 600 seconds.
                                InitialExamTimeList();
                                timescountdown = SelectTotalExamTime[2].min * 60;
                                InitTimer(e);
                                break;
                            // Certification mode starts the countdown immediately, without the
                            // Start button. The IsEnabled check keeps a running timer from being
                            // started twice.
                            case "3":
                                ExamTitle = "中文輸入技能認證";
                                IsEnableExamArea = true;
                                timescountdown = Convert.ToInt32(ExamArgs.ExamTime);
                                InitTimer(e);
                                if (!dispatcherTimer.IsEnabled) {
                                    TrainUIControl();
                                    dispatcherTimer.Start();
                                    UserShouldEditValueNow = true;
                                }
                                break;
                            case "1":
                                ExamTitle = "中文輸入單機版(單視窗)";
                                InitialExamTimeList();
                                timescountdown = SelectTotalExamTime[2].min * 60;
                                InitTimer(e);
                                break;
                            default:
                                break;
                        }
                        break;
                    case "3":
                        switch (ExamArgs.WindowMode) {
                            case "0":
                            case "2":
                                if (ExamArgs.WindowMode == "0") {
                                    ExamTitle = "中文輸入學習版(雙視窗自訂題庫練習)";
                                }
                                else {
                                    ExamTitle = "中文輸入學習版(雙視窗)";
                                }
                                InitialExamTimeList();
                                timescountdown = SelectTotalExamTime[2].min * 60;
                                InitTimer(e);
                                break;
                            case "3":
                                ExamAreaText = "";
                                IsEnableExamArea = true;
                                ExamTitle = "中文輸入技能認證";
                                timescountdown = Convert.ToInt32(ExamArgs.ExamTime);
                                InitTimer(e);
                                if (!dispatcherTimer.IsEnabled) {
                                    TrainUIControl();
                                    dispatcherTimer.Start();
                                    UserShouldEditValueNow = true;
                                }
                                break;
                            case "1":
                                ExamTitle = "中文輸入學習版(單視窗)";
                                InitialExamTimeList();
                                timescountdown = SelectTotalExamTime[2].min * 60;
                                InitTimer(e);
                                break;
                            default:
                                break;
                        }
                        break;
                    // SoftVersion "5" starts the timer at once and disables the End button. Unlike
                    // the mode "3" branches, it does not call TrainUIControl or set
                    // UserShouldEditValueNow.
                    case "5":
                        ExamTitle = "中文輸入技能認證";
                        IsEnableEndExamBtn = false;
                        timescountdown = Convert.ToInt32(ExamArgs.ExamTime);
                        InitTimer(e);
                        IsEnableExamArea = true;
                        if (!dispatcherTimer.IsEnabled) {
                            dispatcherTimer.Start();
                        }
                        break;


                }
            }
            catch (Exception ex) {
                MessageBox.Show("中文輸入發生錯誤！\r\n" + ex.ToString());
                logger.Debug(ex.ToString());
            }
        }

        /// <summary>
        /// timescountdown must already hold the seconds, because both displayed strings are
        /// formatted from it. For example, 600 gives "10 分 0 秒".
        /// </summary>
        private void InitTimer(RoutedEventArgs e) {
            TimesCountdown = string.Format("{0} 分 {1} 秒", (timescountdown / 60), (timescountdown % 60));
            TotalExamTime = TimesCountdown;
            DisableCloseButton(e);
            InitWpfTimer(1);
        }

        /// <summary>
        /// 點擊題庫練習時的介面設置
        /// </summary>
        private void TrainUIControl() {
            // Locks the name, seat, time and paper inputs and unlocks the typing area, so the
            // settings cannot change once the countdown runs.
            IsEnableTrainUserName = false;
            IsEnableTrainSeatNo = false;
            IsEnableExamArea = true;
            IsEnableStartExam = false;
            IsEnableTotalExamTime = false;
            IsEnableExamPaperNo = false;
        }

        /// <summary>
        /// In modes "1" and "2" the seat and name are checked first, and each failed check shows
        /// its own message. The exam then starts only if a time has been chosen (timescountdown
        /// &gt; 0) and a paper has been loaded.
        /// </summary>
        private void StartExamEvent() {
            int errorCount = 0;
            if (ExamArgs.WindowMode == "1" || ExamArgs.WindowMode == "2") {
                if (TrainSeatNo.Trim().Length == 0) {
                    errorCount += 1;
                    MessageBox.Show("請填寫座號！");
                }
                else {
                    try {
                        // The parsed value is discarded; Convert.ToInt32 is used only to reject a
                        // seat number that is not numeric.
                        int seatTest = Convert.ToInt32(TrainSeatNo.Trim());
                    }
                    catch (Exception) {

                        errorCount += 1;
                        MessageBox.Show("座號請填寫數字！");
                    }
                }
                if (TrainUserName.Trim().Length == 0) {
                    errorCount += 1;
                    MessageBox.Show("請填寫姓名！");
                }
            }
            if (errorCount == 0) {
                if (timescountdown > 0) {
                    if (ExamPaperContent != null) {
                        //真人練習中的座號以及姓名的配置輸入，這裡配置正確輸入後則進入點開始練習的判斷，表達一系列的功能
                        ExamArgs.UserName = TrainUserName;
                        ExamArgs.SeatNo = TrainSeatNo;
                        CommonFunction.ChangeLoginStatus();
                        if (ExamArgs.WindowMode == "1") {
                            // Works out the companion trial of the same paper by swapping a last
                            // character of "1" and "2". For example, "CHN-0123-1" gives
                            // "CHN-0123-2". Any other last character leaves tempstr1 empty.
                            string tempstr = ExamPaperNo.Substring(ExamPaperNo.Length - 1, 1);
                            string tempstr1 = string.Empty;
                            if (tempstr == "2") {
                                tempstr1 = ExamPaperNo.Remove(ExamPaperNo.Length - 1, 1) + "1";
                            }
                            else if (tempstr == "1") {
                                tempstr1 = ExamPaperNo.Remove(ExamPaperNo.Length - 1, 1) + "2";
                            }
                            string promptStr = "一、進入輸入視窗立即倒數計時，若要提前結束可點按提前結束按鈕。\r\n\r\n"
                                        + "二、本練習須按試卷 " + ExamPaperNo + "內容輸入，若計時結束前即輸\r\n        入完畢，則按試卷 " + tempstr1 + " 內容繼續輸入。\r\n\r\n"
                                        + "三、輸入時每段段首請按空格(全形2格)，每行末尾皆需按[Enter]鍵換行。\r\n\r\n"
                                        + "四、輸入正確每字計一字數，輸入錯誤每字倒扣0.5字。\r\n\r\n"
                                        + "五、練習結束可查看評分結果。\r\n"
                                        ;
                            // The countdown starts only when the user presses OK. Cancel leaves
                            // the inputs editable and the timer stopped.
                            MessageBoxResult result = MessageBox.Show(promptStr, "注意事項", MessageBoxButton.OKCancel, MessageBoxImage.Asterisk);
                            if (result == MessageBoxResult.OK) {
                                TrainUIControl();
                                dispatcherTimer.Start();
                                UserShouldEditValueNow = true;
                            }
                        }
                        else if (ExamArgs.WindowMode == "2") {
                            // The line count in the prompt matches the limits in
                            // getTextLineNumber: ten lines for SoftVersion "1" and twenty for "3".
                            string linesStr = "十";
                            if (ExamArgs.SoftVersion == "3") {
                                linesStr = "二十";
                            }
                            string promptStr = "一、進入輸入視窗立即倒數計時，若要提前結束可點按提前結束按鈕。\r\n\r\n"
                                        + "二、每回試卷提供" + linesStr + "行練習，若計時結束前即輸入完畢，按[Enter]鍵\r\n        換行至第" + linesStr + "一行後將自動結束評分。\r\n\r\n"
                                        + "三、輸入時每段段首按空格(全形2格)，每行末尾皆需按[Enter]鍵換行。\r\n\r\n"
                                        + "四、輸入正確每字計一字數，輸入錯誤每字倒扣0.5字。\r\n\r\n"
                                        + "五、練習結束可查看評分結果。\r\n"
                                        ;
                            MessageBoxResult result = System.Windows.MessageBox.Show(promptStr, "注意事項", MessageBoxButton.OKCancel, MessageBoxImage.Asterisk);
                            if (result == MessageBoxResult.OK) {
                                TrainUIControl();
                                dispatcherTimer.Start();
                                UserShouldEditValueNow = true;
                            }
                        }
                        else if (ExamArgs.WindowMode == "0") {
                            TrainUIControl();
                            dispatcherTimer.Start();
                            UserShouldEditValueNow = true;
                        }
                    }
                    else {
                        MessageBox.Show("您尚未選擇練習試卷！");
                    }
                }
                else {
                    MessageBox.Show("您尚未選擇練習時間！");
                }
            }
        }

        /// <summary>
        /// 練習時間選項列表
        /// </summary>
        private void InitialExamTimeList() {
            // The ten minute options. Index 2 (10 minutes) is the default picked in OnLoadedEvent.
            List<SelectTotalExamTimeDataItem> totalTimeList = new List<SelectTotalExamTimeDataItem>();
            totalTimeList.Add(new SelectTotalExamTimeDataItem(1));
            totalTimeList.Add(new SelectTotalExamTimeDataItem(5));
            totalTimeList.Add(new SelectTotalExamTimeDataItem(10));
            totalTimeList.Add(new SelectTotalExamTimeDataItem(15));
            totalTimeList.Add(new SelectTotalExamTimeDataItem(20));
            totalTimeList.Add(new SelectTotalExamTimeDataItem(25));
            totalTimeList.Add(new SelectTotalExamTimeDataItem(30));
            totalTimeList.Add(new SelectTotalExamTimeDataItem(40));
            totalTimeList.Add(new SelectTotalExamTimeDataItem(50));
            totalTimeList.Add(new SelectTotalExamTimeDataItem(60));
            SelectTotalExamTime = totalTimeList;
            string[] filelist;
            // LIB modes list only files matching CHN-0*.LIB, while mode "0" lists every .cus file
            // in the same folder.
            if (ExamArgs.WindowMode != "0") {
                filelist = Directory.GetFiles(ExamArgs.ExamPaperLibPath, "CHN-0*.LIB");
                BindExamPaperNoList(filelist);
            }
            else {
                filelist = Directory.GetFiles(ExamArgs.ExamPaperLibPath, "*.cus");
                BindExamPaperNoList(filelist);
            }
        }


        /// <summary>
        /// 練習試題列表
        /// </summary>
        /// <param name="list"></param>
        private void BindExamPaperNoList(string[] list) {
            // An empty file list shows an error and closes the window. This relies on win having
            // been set.
            if (list.Length > 0) {
                List<ExamPaperNoListItem> examPaperNoList = new List<ExamPaperNoListItem>();
                if (ExamArgs.WindowMode == "0") {
                    foreach (var item in list) {
                        // Strips the folder and the extension. For example, "…\abc.cus" becomes
                        // "abc", which ExamPaperDecrypt turns back into "abc.cus".
                        string ffilename = item.Substring(item.LastIndexOf("\\") + 1);
                        examPaperNoList.Add(new ExamPaperNoListItem(ffilename.Remove(ffilename.LastIndexOf('.'))));
                    }
                }
                else {
                    foreach (var item in list) {
                        // Each LIB file yields two entries built from the first 8 characters of
                        // its name. For example, "CHN-0123.LIB" yields "CHN-0123-1" and
                        // "CHN-0123-2", one per trial block in the file.
                        examPaperNoList.Add(new ExamPaperNoListItem(item.Substring(item.LastIndexOf("\\") + 1).Substring(0, 8) + "-" + 1));
                        examPaperNoList.Add(new ExamPaperNoListItem(item.Substring(item.LastIndexOf("\\") + 1).Substring(0, 8) + "-" + 2));
                    }
                }
                ExamPaperNoList = examPaperNoList;
            }
            else {
                MessageBox.Show("系統發生錯誤，找不到試卷檔！", "Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation);
                win.Close();
            }
        }

        /// <summary>
        /// End button函数实现
        /// </summary>
        protected override void EndExamEvent() {

            StreamWriter sw = null;

            // A non-blank answer stops the timer, shows the scoring message and locks input before
            // it is written out and scored. All answer files are UTF-16 and overwrite any earlier
            // file of the same name.
            if (ExamAreaText != string.Empty && ExamAreaText.Trim() != "") {
                dispatcherTimer.Stop();
                IsShowMessage = System.Windows.Visibility.Visible;
                IsEnableEndExamBtn = false;
                IsEnableExamArea = false;
                switch (ExamArgs.SoftVersion) {
                    case "1":
                    case "3":
                        switch (ExamArgs.WindowMode) {

                            case "3":
                                // The answer is written as UTF-16 to CTEST-<TestNo>, overwriting
                                // any earlier file. Certification writes under the backup folder,
                                // where StartScore points the scorer, and practice modes under CaiScr.
                                sw = new StreamWriter(ExamArgs.BackupSaveExamFilePath + "CTEST-" + ExamArgs.TestNo, false, Encoding.Unicode);
                                sw.Write(ExamAreaText);
                                sw.Close();
                                StartScore();
                                // Score files are copied to ExamScr only after StartScore returns.
                                CommonFunction.CopyScrFiles(ExamArgs.BackupSaveExamFilePath, ExamArgs.SaveExamFilePath);
                                break;
                            case "2":
                            case "1":
                            case "0":
                                // Practice modes write the answer under CaiScr in the program
                                // folder, then score it.
                                sw = new StreamWriter(AppDomain.CurrentDomain.BaseDirectory + @"CaiScr\CTEST-" + ExamArgs.TestNo, false, Encoding.Unicode);
                                sw.Write(ExamAreaText);
                                sw.Close();
                                StartScore();
                                break;
                            // Mode "4" writes no answer file here and opens the off-line scoring
                            // dialog instead.
                            case "4":
                                CommonForm.OffLineScore OffLineScoreWin = new CommonForm.OffLineScore();
                                OffLineScoreWin.ShowDialog();
                                break;
                            default:
                                break;
                        }
                        break;
                    // SoftVersion "5" writes to the save folder, then copies the file,
                    // overwriting, into ExamScr under the program folder before scoring.
                    case "5":
                        ExamTitle = "中文輸入認證測驗";
                        sw = new StreamWriter(ExamArgs.SaveExamFilePath + "CTEST-" + ExamArgs.TestNo, false, Encoding.Unicode);
                        sw.Write(ExamAreaText);
                        sw.Close();
                        File.Copy(ExamArgs.SaveExamFilePath + "CTEST-" + ExamArgs.TestNo, AppDomain.CurrentDomain.BaseDirectory + @"ExamScr\CTEST-" + ExamArgs.TestNo, true);
                        StartScore();
                        break;
                    default:
                        break;
                }

            }
            else {
                // With a blank answer, practice modes quit the whole application. Mode "3" still
                // writes and scores the empty answer, and any other mode just closes the window.
                if (ExamArgs.WindowMode == "1" || ExamArgs.WindowMode == "2" || ExamArgs.WindowMode == "0") {
                    Application.Current.Shutdown();
                }
                else if (ExamArgs.WindowMode == "3") {
                    sw = new StreamWriter(ExamArgs.BackupSaveExamFilePath + "CTEST-" + ExamArgs.TestNo, false, Encoding.Unicode);
                    sw.Write(ExamAreaText);
                    sw.Close();
                    StartScore();
                    CommonFunction.CopyScrFiles(ExamArgs.BackupSaveExamFilePath, ExamArgs.SaveExamFilePath);
                }
                else {
                    win.Close();
                }
            }
        }

        /// <summary>
        /// Hides the window, then runs ChnToScore.exe from the program folder through
        /// CommonFunction.StartScore. Afterwards it shows the result for the mode and closes the
        /// window. On an exception it shows and logs the error and skips the close.
        /// </summary>
        private void StartScore() {
            try {
                win.Hide();
                CommonFunction.StartScore(AppDomain.CurrentDomain.BaseDirectory + "ChnToScore.exe");

                IsShowMessage = System.Windows.Visibility.Hidden;
                switch (ExamArgs.WindowMode) {

                    case "0":
                    case "2":
                    case "1":
                        // Practice modes show the result dialog modally. The score-check prompt
                        // appears only after that dialog is closed, and only if CheckTrainScore
                        // returns text.
                        CHN.CHN_ScoreResult cht_Full_ScoreResult_Win = new CHN.CHN_ScoreResult();
                        cht_Full_ScoreResult_Win.ShowDialog();
                        string promptStr = CommonFunction.CheckTrainScore();
                        if (promptStr != string.Empty) {
                            MessageBox.Show(promptStr, "CSF中文輸入練習系統");
                        }
                        break;
                    case "3":
                        // In certification, results are handled only after trial "2"; after trial
                        // "1" the window just closes. Only SoftVersion "3" uploads the score,
                        // setting the owner window topmost first.
                        if (ExamArgs.TestNo == "2") {
                            CommonFunction.SetScoreResultArgs();
                            if (ExamArgs.SoftVersion == "3") {
                                win.Owner.Topmost = true;
                                CommonFunction.ExecuteUploadScore();
                            }
                            CommonFunction.ShowConfirmScoreResult(false, null);
                        }
                        break;
                    default:
                        break;
                }
                win.Close();
            }
            catch (Exception e) {
                MessageBox.Show("評分程式發生錯誤！" + e.ToString(), "Error");
                logger.Debug(e.ToString());
            }
        }

        /// <summary>
        /// Returns the single Big5 byte at index start, or 0 when start is past the end. The loop
        /// covers exactly one index whatever num is, and the whole string is re-encoded on every
        /// call.
        /// </summary>
        public byte MidB(string Tx, int start, int num) {
            byte[] sourceBytes = System.Text.Encoding.GetEncoding("big5").GetBytes(Tx);
            byte[] resultBytes = new byte[num];
            int index = 0;
            for (int i = start; i <= start; i++) {
                if (i < sourceBytes.Length) {
                    resultBytes[index] = sourceBytes[i];
                    index++;
                }
            }
            return resultBytes[0];
        }

        /// <summary>
        /// Length in Big5 bytes, not chars. A character that takes two bytes in Big5 counts as 2.
        /// </summary>
        public int LenB(string Tx) {
            byte[] sourceBytes = System.Text.Encoding.GetEncoding("big5").GetBytes(Tx);
            return sourceBytes.Length;
        }

        /// <summary>
        /// The cast keeps only the low 8 bits, so 300 becomes 44.
        /// </summary>
        public byte ChrB(int code) {
            return (byte)code;
        }

        /// <summary>
        /// Maps each Big5 byte of Tx through fixed range swaps, then decodes the output two bytes
        /// at a time as Big5. Pairing is by position, not by lead byte, so a trailing odd byte is
        /// dropped. A 64-byte record therefore gives 32 decoded pairs. An empty string returns "".
        /// </summary>
        public string CVL(string Tx) {
            string result = "";
            int code;
            int byteLen;
            StringBuilder sb = new StringBuilder();
            byte[] pair = new byte[2];
            int pairIndex = 0;
            byteLen = LenB(Tx);
            if (byteLen == 0) {
                return result;
            }
            for (int i = 0; i < byteLen; i++) {
                code = MidB(Tx, i, 1);
                // Bytes 161–205 and 209–253 swap by 48; for example, 170 becomes 218 and 218
                // becomes 170. High bytes outside these ranges pass through unchanged.
                if (code > 127) {
                    if (code > 160 && code < 206) {
                        code += 48;
                    }
                    else if (code > 208 && code < 254) {
                        code -= 48;
                    }
                }
                else if (code > 47 && code < 56) {
                    code += 8;
                }
                else if (code > 55 && code < 64) {
                    code -= 8;
                }
                else if (code > 64 && code < 79) {
                    code += 14;
                }
                else if (code > 78 && code < 93) {
                    code -= 14;
                }
                else if (code > 96 && code < 111) {
                    code += 14;
                }
                else if (code > 110 && code < 125) {
                    code -= 14;
                }
                // Once two bytes are collected they are decoded and the pair is reset. The same
                // two-element array is reused for every pair.
                if (pairIndex == 1) {
                    pair[1] = ChrB(code);
                    sb.Append(System.Text.Encoding.GetEncoding("big5").GetString(pair));
                    pairIndex = 0;
                }
                else {
                    pair[0] = ChrB(code);
                    pairIndex++;
                }
            }
            return sb.ToString();
        }
    }
}
