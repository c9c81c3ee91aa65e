using KeyinWindow.CommonForm;

namespace KeyinWindow.NUM
{
    /// <summary>
    /// BaseExamForm for the NUM mode.
    /// </summary>
    public class NUM_ExamForm : BaseExamForm
    {
    }
}
