using KeyinWindow.CommonForm;

namespace KeyinWindow.ENG
{
    /// <summary>
    /// 英文輸入測驗視窗：BaseExamForm for the ENG mode.
    /// </summary>
    public class ENG_ExamForm : BaseExamForm
    {
    }
}
