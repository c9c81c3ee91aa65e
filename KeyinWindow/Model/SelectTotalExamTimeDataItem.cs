namespace KeyinWindow.Model
{
    /// <summary>
    /// One entry of the practice time list, in minutes.
    /// </summary>
    public class SelectTotalExamTimeDataItem
    {
        public SelectTotalExamTimeDataItem(int min)
        {
            this.min = min;
        }

        public int min { get; set; }
    }
}
