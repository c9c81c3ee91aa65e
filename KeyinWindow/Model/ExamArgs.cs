/*
 * Holds the state of one exam session in a struct whose members are all static, so every caller
 * reads and writes the same values. At type initialization, static initializers build the Access
 * connection builder from the password and the Csfkeyin.mdb path in the application folder. Each
 * property setter assigns only when the new value differs and does nothing else, so setting one
 * behaves like a plain field write. Values are kept as strings and compared as text, such as
 * WindowMode "4" or TestNo "2".
 */
using System;
using System.Data.Common;
using DbConBuilder;

namespace KeyinWindow.Model
{
    internal struct ExamArgs
    {
        private static string _ExamPlaceNo;
        private static string _ExamNo;
        private static string _UserID;
        private static string _SoftVersion;
        private static string _WindowMode;
        private static string _ExamPaperNo;
        private static string _UserName;
        private static string _Department;
        private static string _ExamMode;
        private static string _ExamIndex;
        private static string _SeatNo;
        private static string _ExamTime;
        private static string _ExamUseTime;
        private static string _ExamPaperLibPath;
        private static string _SaveExamFilePath;
        private static string _BackupSaveExamFilePath;
        private static string _TestNo;
        private static string _Deduction;
        private static bool _IsDiszhuyin = false;
        /// <summary>
        /// Defaults to 其他 ("other") until a keying method is set.
        /// </summary>
        private static string _keyinMethod = "其他";
        private static bool _IsLogin=false;
        /// <summary>
        /// mdbpw and mdbpath must stay above dbconbuilder. Static initializers run in textual
        /// order, and moving them below would pass null to GetBuilderWithPassword.
        /// </summary>
        public static string mdbpw = "<mdb-password>";
        public static string mdbpath = AppDomain.CurrentDomain.BaseDirectory + @"Csfkeyin.mdb";
        /// <summary>
        /// Built once with the Jet 4.0 OLE DB provider; CommonFunction passes its ConnectionString
        /// to GetDBConnection for each query.
        /// </summary>
        public static DbConnectionStringBuilder dbconbuilder = AccessDbConBuilder.GetBuilderWithPassword("Microsoft.Jet.Oledb.4.0", mdbpw, mdbpath);
        /// <summary>
        /// Text style read from the systemset table by CommonFunction.GetSystemSet. Empty colors
        /// and size 0 mean the lookup failed or has not run.
        /// </summary>
        public static string txt_BackColor = "";
        public static string txt_ForeColor = "";
        public static int txt_FontSize = 0;
        /// <summary>
        /// First field of the scorer's argument list.
        /// </summary>
        public static string ExamPlaceNo
        {
            get { return _ExamPlaceNo; }
            set
            {
                if (_ExamPlaceNo != value)
                {
                    _ExamPlaceNo = value;
                }
            }
        }
        public static string ExamNo
        {
            get { return _ExamNo; }
            set
            {
                if (_ExamNo != value)
                {
                    _ExamNo = value;
                }
            }
        }
        /// <summary>
        /// Key for score queries. UploadScore compares it with a fixed default ID and skips the
        /// upload on a match.
        /// </summary>
        public static string UserID
        {
            get { return _UserID; }
            set
            {
                if (_UserID != value)
                {
                    _UserID = value;
                }
            }
        }
        public static string SoftVersion
        {
            get
            {
                return _SoftVersion;
            }
            set
            {
                if (_SoftVersion != value)
                {
                    _SoftVersion = value;
                }
            }
        }
        /// <summary>
        /// StartScore sends modes "0" to "2" to SaveExamFilePath and sets ExamIndex to "01" for
        /// them, and sends other modes to the backup path. WriteRptFile reads the offline table for
        /// "4".
        /// </summary>
        public static string WindowMode
        {
            get { return _WindowMode; }
            set
            {
                if (_WindowMode != value)
                {
                    _WindowMode = value;
                }
            }
        }
        /// <summary>
        /// Its first character prefixes screenshot names in CopyScrFiles. Practice lookups join it
        /// with TestNo as paper-test.
        /// </summary>
        public static string ExamPaperNo
        {
            get { return _ExamPaperNo; }
            set
            {
                if (_ExamPaperNo != value)
                {
                    _ExamPaperNo = value;
                }
            }
        }
        public static string UserName
        {
            get { return _UserName; }
            set
            {
                if (_UserName != value)
                {
                    _UserName = value;
                }
            }
        }
        /// <summary>
        /// Last field of the scorer's argument list.
        /// </summary>
        public static string Department
        {
            get { return _Department; }
            set
            {
                if (_Department != value)
                {
                    _Department = value;
                }
            }
        }
        /// <summary>
        /// Expected as CHN, JPN, ENG or NUM. CheckTrainScore upper-cases it before matching, while
        /// ShowConfirmScoreResult compares "ENG" as stored.
        /// </summary>
        public static string ExamMode
        {
            get { return _ExamMode; }
            set
            {
                if (_ExamMode != value)
                {
                    _ExamMode = value;
                }
            }
        }
        /// <summary>
        /// Joined with SeatNo into the key used as TestNum, as SessionSeatNo and as the first
        /// report column. StartScore overwrites it with "01" in modes 0 to 2.
        /// </summary>
        public static string ExamIndex
        {
            get { return _ExamIndex; }
            set
            {
                if (_ExamIndex != value)
                {
                    _ExamIndex = value;
                }
            }
        }
        public static string SeatNo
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
                }
            }
        }
        public static string ExamTime
        {
            get { return _ExamTime; }
            set
            {
                if (_ExamTime != value)
                {
                    _ExamTime = value;
                }
            }
        }
        public static string ExamUseTime
        {
            get { return _ExamUseTime; }
            set
            {
                if (_ExamUseTime != value)
                {
                    _ExamUseTime = value;
                }
            }
        }
        public static string ExamPaperLibPath
        {
            get { return _ExamPaperLibPath; }
            set
            {
                if (_ExamPaperLibPath != value)
                {
                    _ExamPaperLibPath = value;
                }
            }
        }
        public static string SaveExamFilePath
        {
            get { return _SaveExamFilePath; }
            set
            {
                if (_SaveExamFilePath != value)
                {
                    _SaveExamFilePath = value;
                }
            }
        }
        /// <summary>
        /// Save path given to the scorer in every mode except "0" to "2".
        /// </summary>
        public static string BackupSaveExamFilePath
        {
            get { return _BackupSaveExamFilePath; }
            set
            {
                if (_BackupSaveExamFilePath != value)
                {
                    _BackupSaveExamFilePath = value;
                }
            }
        }
        /// <summary>
        /// Compared with "1" and "2" as strings; any other value makes CopyScrFiles copy nothing.
        /// </summary>
        public static string TestNo
        {
            get { return _TestNo; }
            set
            {
                if (_TestNo != value)
                {
                    _TestNo = value;
                }
            }
        }
        /// <summary>
        /// Passed as text to the scorer and as the last field to UploadScore.exe.
        /// </summary>
        public static string Deduction
        {
            get { return _Deduction; }
            set
            {
                if (_Deduction != value)
                {
                    _Deduction = value;
                }
            }
        }
        public static bool IsDiszhuyin
        {
            get { return _IsDiszhuyin; }
            set
            {
                if (_IsDiszhuyin != value)
                {
                    _IsDiszhuyin = value;
                }
            }
        }

        public static string KeyinMethod
        {
            get { return _keyinMethod; }
            set
            {
                if (_keyinMethod != value)
                {
                    _keyinMethod = value;
                }
            }
        }

        /// <summary>
        /// Starts false and is set to true by CommonFunction.ChangeLoginStatus.
        /// </summary>
        public static bool IsLogin
        {
            get { return _IsLogin; }
            set
            {
                if (_IsLogin != value)
                {
                    _IsLogin = value;
                }
            }
        }
    }
}
