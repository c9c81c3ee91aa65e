namespace KeyinWindow.JPN
{
    /// <summary>
    /// JpnToScore's report, JTEST-&lt;TestNo&gt;.SCR (named as ChnToScore's CTEST-n.SCR),
    /// shown as ENG_ScoreResult shows EngToScore's.
    /// </summary>
    public class JPN_ScoreResult : ENG.ENG_ScoreResult
    {
        public JPN_ScoreResult()
        {
            this.scrFileName = "JTEST-";
            this.scrFileExt = ".SCR";
            this.Text = "日文評分結果";
        }
    }
}
