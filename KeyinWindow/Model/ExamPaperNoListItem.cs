namespace KeyinWindow.Model
{
    /// <summary>
    /// One paper number of the practice paper list, e.g. "CHN-0001-1".
    /// </summary>
    public class ExamPaperNoListItem
    {
        public ExamPaperNoListItem(string examPaperNoItem)
        {
            this.examPaperNoItem = examPaperNoItem;
        }

        public string examPaperNoItem { get; set; }
    }
}
