/*
 * Keeps the upload's values in static string fields, shared across the process with no initial
 * values, so each field is null until assigned and readers see the latest value.
 */
namespace UploadScore
{
    /// <summary>
    /// 上傳參數：Program.Main 由命令列參數與 TeacherSet 填入，ShowUploadProcess 讀取
    /// </summary>
    static class ExamArgs
    {
        public static string UserID;
        public static string UserName;
        public static string ExamIndexSeatNo;
        public static string ExamPaperNo;
        /// <summary>
        /// Scores and error counts are held as text, like every other field here.
        /// </summary>
        public static string Score1;
        public static string Err1;
        public static string Score2;
        public static string Err2;
        public static string Score3;
        public static string Err3;
        public static string keyinMode;
        public static string ExamDateTime;
        public static string ComputerName;
        public static string TestRates;
        public static string ServerIP;
    }
}
