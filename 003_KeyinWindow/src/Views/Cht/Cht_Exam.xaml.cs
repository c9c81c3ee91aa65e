namespace KeyinWindow.Views.Cht
{
    /// <summary>
    /// 中文輸入技能認證 (window mode 3): the certification test, started at once with the
    /// given paper and time. ChtViewModel runs it.
    /// </summary>
    public partial class Cht_Exam : System.Windows.Window
    {
        public Cht_Exam()
        {
            InitializeComponent();
        }
    }
}
