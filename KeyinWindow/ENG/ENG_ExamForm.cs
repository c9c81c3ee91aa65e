using KeyinWindow.CommonForm;

namespace KeyinWindow.ENG
{
    /// <summary>
    /// BaseExamForm for the ENG mode.
    /// </summary>
    public class ENG_ExamForm : BaseExamForm
    {
    }
}
