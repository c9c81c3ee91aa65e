using KeyinWindow.CommonForm;

namespace KeyinWindow.JPN
{
    /// <summary>
    /// 日文輸入測驗視窗：BaseExamForm for the JPN mode.
    /// </summary>
    public class JPN_ExamForm : BaseExamForm
    {
    }
}
