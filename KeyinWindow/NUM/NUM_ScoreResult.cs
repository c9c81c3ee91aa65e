namespace KeyinWindow.NUM
{
    /// <summary>
    /// NumToScore's report, NTest-&lt;TestNo&gt;.scr, shown as ENG_ScoreResult shows
    /// EngToScore's.
    /// </summary>
    public class NUM_ScoreResult : ENG.ENG_ScoreResult
    {
        public NUM_ScoreResult()
        {
            this.scrFileName = "NTest-";
            this.Text = "數字評分結果";
        }
    }
}
