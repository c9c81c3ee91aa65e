using KeyinWindow.CommonForm;

namespace KeyinWindow.NUM
{
    /// <summary>
    /// 數字輸入測驗視窗：BaseExamForm for the NUM mode.
    /// </summary>
    public class NUM_ExamForm : BaseExamForm
    {
    }
}
