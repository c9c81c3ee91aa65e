using System;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Threading;
using GalaSoft.MvvmLight;
using KeyinWindow.Model;
using NLog;

namespace KeyinWindow.ViewModel
{
    /// <summary>
    /// Base of the WPF view models: the exam countdown, the practice candidate's name and seat, the
    /// caret line and the enable flags that the windows bind.
    /// </summary>
    public class CommonViewModel : ViewModelBase
    {
        protected Logger logger = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Seconds left; the timer counts it down.
        /// </summary>
        protected int timescountdown;
        protected DispatcherTimer dispatcherTimer;
        /// <summary>
        /// The paper when it is shown as an HTML document; null while it is shown as a list.
        /// </summary>
        protected dynamic htmldoc;

        private string _TimesCountdown;
        private string _TotalExamTime;
        // The practice fields start with the candidate passed on the command line.
        private string _TrainUserName = ExamArgs.UserName;
        private string _TrainSeatNo = ExamArgs.SeatNo;
        private int _ExamAreaLineIndex;
        private int _ListBoxIndex;
        private bool _IsEnableExamArea = true;
        private bool _IsEnableEndExamBtn = true;
        private bool _IsEnableTrainUserName = true;
        private bool _IsEnableTrainSeatNo = true;
        private bool _IsEnableStartExam = true;
        private bool _IsEnableTotalExamTime = true;
        private bool _IsEnableExamPaperNo = true;

        [DllImport("user32.dll")]
        private static extern IntPtr GetSystemMenu(IntPtr hWnd, bool bRevert);
        [DllImport("user32.dll")]
        private static extern bool EnableMenuItem(IntPtr hMenu, uint uIDEnableItem, uint uEnable);

        /// <summary>
        /// 剩餘時間, as "{m} 分 {s} 秒".
        /// </summary>
        public string TimesCountdown
        {
            get { return _TimesCountdown; }
            set { _TimesCountdown = value; RaisePropertyChanged(() => TimesCountdown); }
        }

        /// <summary>
        /// 測驗總時間, as "{m} 分 {s} 秒".
        /// </summary>
        public string TotalExamTime
        {
            get { return _TotalExamTime; }
            set { _TotalExamTime = value; RaisePropertyChanged(() => TotalExamTime); }
        }

        public string TrainUserName
        {
            get { return _TrainUserName; }
            set { _TrainUserName = value; RaisePropertyChanged(() => TrainUserName); }
        }

        public string TrainSeatNo
        {
            get { return _TrainSeatNo; }
            set { _TrainSeatNo = value; RaisePropertyChanged(() => TrainSeatNo); }
        }

        /// <summary>
        /// 1-based line of the caret in the typing area.
        /// </summary>
        public int ExamAreaLineIndex
        {
            get { return _ExamAreaLineIndex; }
            set { _ExamAreaLineIndex = value; RaisePropertyChanged(() => ExamAreaLineIndex); }
        }

        /// <summary>
        /// 0-based paper line selected beside the caret line.
        /// </summary>
        public int ListBoxIndex
        {
            get { return _ListBoxIndex; }
            set { _ListBoxIndex = value; RaisePropertyChanged(() => ListBoxIndex); }
        }

        public bool IsEnableExamArea
        {
            get { return _IsEnableExamArea; }
            set { _IsEnableExamArea = value; RaisePropertyChanged(() => IsEnableExamArea); }
        }

        public bool IsEnableEndExamBtn
        {
            get { return _IsEnableEndExamBtn; }
            set { _IsEnableEndExamBtn = value; RaisePropertyChanged(() => IsEnableEndExamBtn); }
        }

        public bool IsEnableTrainUserName
        {
            get { return _IsEnableTrainUserName; }
            set { _IsEnableTrainUserName = value; RaisePropertyChanged(() => IsEnableTrainUserName); }
        }

        public bool IsEnableTrainSeatNo
        {
            get { return _IsEnableTrainSeatNo; }
            set { _IsEnableTrainSeatNo = value; RaisePropertyChanged(() => IsEnableTrainSeatNo); }
        }

        public bool IsEnableStartExam
        {
            get { return _IsEnableStartExam; }
            set { _IsEnableStartExam = value; RaisePropertyChanged(() => IsEnableStartExam); }
        }

        public bool IsEnableTotalExamTime
        {
            get { return _IsEnableTotalExamTime; }
            set { _IsEnableTotalExamTime = value; RaisePropertyChanged(() => IsEnableTotalExamTime); }
        }

        public bool IsEnableExamPaperNo
        {
            get { return _IsEnableExamPaperNo; }
            set { _IsEnableExamPaperNo = value; RaisePropertyChanged(() => IsEnableExamPaperNo); }
        }

        /// <summary>
        /// Makes the countdown timer: each tick of the given seconds lowers timescountdown, shows it in
        /// TimesCountdown and adds it to ExamArgs.ExamUseTime (the time the scorer is told); at zero
        /// the timer stops and the test ends.
        /// </summary>
        protected void InitWpfTimer(int seconds)
        {
            ExamArgs.ExamUseTime = "0";
            dispatcherTimer = new DispatcherTimer();
            dispatcherTimer.Interval = TimeSpan.FromSeconds(seconds);
            dispatcherTimer.Tick += (sender, e) =>
            {
                timescountdown -= seconds;
                ExamArgs.ExamUseTime = (Convert.ToInt32(ExamArgs.ExamUseTime) + seconds).ToString();
                TimesCountdown = string.Format("{0} 分 {1} 秒", (timescountdown / 60), (timescountdown % 60));
                if (timescountdown <= 0)
                {
                    dispatcherTimer.Stop();
                    EndExamEvent();
                }
            };
        }

        /// <summary>
        /// Ends the test; the view model that runs a test overrides it.
        /// </summary>
        protected virtual void EndExamEvent()
        {
        }

        /// <summary>
        /// Greys out the close button (and Alt+F4) of the window that raised the Loaded event.
        /// </summary>
        protected void DisableCloseButton(RoutedEventArgs e)
        {
            IntPtr hwnd = new WindowInteropHelper((Window)e.OriginalSource).Handle;
            // SC_CLOSE, MF_GRAYED
            EnableMenuItem(GetSystemMenu(hwnd, false), 0xF060, 0x1);
        }

        /// <summary>
        /// The exam window fills the work area.
        /// </summary>
        protected void SetExamWindowPositionAndSize(Window win)
        {
            win.Left = SystemParameters.WorkArea.Left;
            win.Top = SystemParameters.WorkArea.Top;
            win.Width = SystemParameters.WorkArea.Width;
            win.Height = SystemParameters.WorkArea.Height;
        }
    }
}
