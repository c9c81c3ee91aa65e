using KeyinWindow.CommonForm;

namespace KeyinWindow.JPN
{
    /// <summary>
    /// BaseExamForm for the JPN mode.
    /// </summary>
    public class JPN_ExamForm : BaseExamForm
    {
    }
}
