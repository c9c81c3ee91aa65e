namespace KeyinWindow.Model
{
    /// <summary>
    /// One decoded display line of the paper.
    /// </summary>
    public class ExamPaperLineContent
    {
        public ExamPaperLineContent(string text)
        {
            this.text = text;
        }

        public string text { get; set; }
    }
}
